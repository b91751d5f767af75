Imports PrintMonitorShared

''' <summary>
''' Prints the EncPassword value for MailSettings: the SMTP password given on the command line,
''' encrypted with CryptoHelper.
''' </summary>
Module Program

    Sub Main(args As String())

        If args.Length <> 1 Then
            Console.Error.WriteLine("Usage: dotnet run --project examples/EncryptPassword -- <smtp password>")
            Environment.Exit(1)
        End If

        Console.WriteLine(CryptoHelper.Encrypt(args(0)))

    End Sub

End Module
