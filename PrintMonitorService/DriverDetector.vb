' Looks up a printer's driver name through WMI, escaping backslashes and quotes for the WQL string
' literal, and returns the first match's driver or "Unknown".
Imports System.Management

Public Class DriverDetector

    Public Shared Function GetDriver(printerName As String) As String

        Dim safeName = printerName.Replace("\", "\\").Replace("'", "\'")

        Dim query = $"SELECT * FROM Win32_Printer WHERE Name='{safeName}'"

        Dim searcher As New ManagementObjectSearcher(query)

        For Each printer As ManagementObject In searcher.Get()

            Return printer("DriverName").ToString()

        Next

        Return "Unknown"

    End Function

End Class
