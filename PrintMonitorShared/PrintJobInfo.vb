''' <summary>
''' Describes one print job by its id, submit time, printer, document and owner.
''' </summary>
Public Class PrintJobInfo
    Public Property JobId As Integer
    Public Property Submitted As DateTime
    Public Property PrinterName As String
    Public Property DocumentName As String
    Public Property Owner As String
End Class
