''' <summary>
''' Records one incident: time, server, printer, driver, reason, details and the action that was
''' taken.
''' </summary>
Public Class IncidentInfo
    Public Property EventDate As DateTime
    Public Property ServerName As String
    Public Property PrinterName As String
    Public Property DriverName As String
    Public Property Reason As String
    Public Property Details As String
    Public Property ActionPerformed As String
End Class
