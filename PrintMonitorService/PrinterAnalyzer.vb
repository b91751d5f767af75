' Groups every current print job by printer name into BlockedPrinterInfo entries with a job count,
' the printer's driver and its distinct owners. The worker uses the entry with the highest count
' to name a suspect printer and driver in alerts. Driver names come from a second WMI query on
' Win32_Printer, run once per printer.
Imports System.Management
Imports PrintMonitorShared

Public Class PrinterAnalyzer

    ' Accès au Logger (en passant par le constructeur -> dependency inject)
    Private ReadOnly _logger As Logger

    ' Constructeur pour injection
    Public Sub New(logger As Logger)
        _logger = logger
    End Sub


    ''' <summary>
    ''' Any printer with at least one queued job gets an entry. Nothing here measures whether the
    ''' printer is actually stuck.
    ''' </summary>
    Public Function GetBlockedPrinters() As List(Of BlockedPrinterInfo)

        Dim analysis As New Dictionary(Of String, BlockedPrinterInfo)

        Try

            ' Analyse des jobs d'impression
            Using searchAnalysis As New ManagementObjectSearcher("SELECT * FROM Win32_PrintJob"), jobs As ManagementObjectCollection = searchAnalysis.Get
                For Each job As ManagementObject In jobs

                    ' The job Name holds the printer name followed by a comma and the job id, so
                    ' "Office, 7" becomes "Office".
                    Dim printerName As String = job("Name").ToString().Split(","c)(0).Trim()

                    Dim owner As String = ""
                    If job("Owner") IsNot Nothing Then
                        owner = job("Owner").ToString()
                    End If

                    ' Créer l'entrée si elle n'existe pas
                    If Not analysis.ContainsKey(printerName) Then
                        ' The driver lookup runs only on a printer's first job. Later jobs just
                        ' increment the count.
                        analysis.Add(printerName,
                            New BlockedPrinterInfo With {
                                .PrinterName = printerName,
                                .DriverName = GetDriverName(printerName),
                                .JobCount = 1,
                                .Owners = New List(Of String)
                            })
                    Else
                        analysis(printerName).JobCount += 1
                    End If

                    ' Ajouter l'utilisateur (anti-doublons)
                    If owner <> "" _
               AndAlso Not analysis(printerName).Owners.Contains(owner) Then
                        analysis(printerName).Owners.Add(owner)
                    End If

                    job.Dispose()
                Next
            End Using

        Catch ex As Exception
            ' An exception during enumeration keeps the entries built so far, so the list can be
            ' partial.
            _logger.Write($"Erreur analyse imprimantes : {ex.Message}")
        End Try

        ' Retourner la liste
        Return analysis.Values.ToList()

    End Function

    ''' <summary>
    ''' Returns the driver of the first Win32_Printer whose name matches, or "Inconnu" when none
    ''' matches or the query fails. Failures are logged rather than thrown, unlike DriverDetector.
    ''' </summary>
    Private Function GetDriverName(printerName As String) As String

        Try

            ' Sécuriser le nom (quelques imprimantes ont des ' ou des \ dans le nom)
            Dim safeName = printerName.Replace("\", "\\").Replace("'", "\'")

            ' For example, a printer named Bob's becomes Bob\'s inside the WQL literal.
            Dim query As String =
            $"SELECT * FROM Win32_Printer WHERE Name='{safeName}'"

            Using search As New ManagementObjectSearcher(query), printers As ManagementObjectCollection = search.Get()
                For Each printer As ManagementObject In printers
                    Using printer
                        Return printer("DriverName").ToString()
                    End Using
                Next
            End Using

        Catch ex As Exception
            _logger.Write($"Erreur pilote {printerName} : {ex.Message}")
        End Try

        Return "Inconnu"

    End Function

End Class
