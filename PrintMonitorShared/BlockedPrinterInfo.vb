''' <summary>
''' Holds a printer's name, driver, job count and list of owners.
''' </summary>
Public Class BlockedPrinterInfo
    Public Property PrinterName As String
    Public Property DriverName As String
    Public Property JobCount As Integer
    Public Property Owners As List(Of String)
End Class
