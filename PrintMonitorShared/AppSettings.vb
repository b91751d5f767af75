''' <summary>
''' Groups the monitor, mail and logging settings into one configuration object.
''' </summary>
Public Class AppSettings
    Public Property MonitorSettings As MonitorSettings
    Public Property MailSettings As MailSettings
    Public Property Logging As LoggerSettings
End Class
