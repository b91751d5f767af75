''' <summary>
''' Holds the log location and how many days of logs to keep.
''' </summary>
Public Class LoggerSettings
    Public Property LogPath As String
    Public Property KeepDays As Integer
End Class
