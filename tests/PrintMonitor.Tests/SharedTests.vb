Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Extensions.Options
Imports PrintMonitorShared
Imports PrintMonitorService
Imports Xunit

Public Class CryptoHelperTests

    <Fact>
    Public Sub EncryptedPasswordDecryptsBack()
        ' The encrypted text must differ from the plain one and decrypt back to it.
        Dim encPassword = CryptoHelper.Encrypt("S3cret!")
        Assert.NotEqual("S3cret!", encPassword)
        Assert.Equal("S3cret!", CryptoHelper.Decrypt(encPassword))
    End Sub

    <Fact>
    Public Sub DamagedTextThrows()
        ' Text that is not base64 fails in decoding with FormatException. New Byte(15) gives 16
        ' zero bytes, which decode fine but fail in decryption with CryptographicException.
        Assert.Throws(Of FormatException)(Function() CryptoHelper.Decrypt("not base64!"))
        Assert.Throws(Of CryptographicException)(Function() CryptoHelper.Decrypt(Convert.ToBase64String(New Byte(15) {})))
    End Sub

End Class

Public Class MailSenderTests

    <Fact>
    Public Sub InactiveSettingsOrBadAddressGiveFalse()
        ' With Active False, Send gives False. With Active True, a To address that cannot be
        ' parsed also gives False rather than throwing. No Host is set in either case.
        Dim settings As New MailSettings With {.Active = False, .FromAddress = "a@example.com", .ToAddress = "b@example.com"}
        Assert.False(MailSender.Send(settings, "Alerte Spouleur", "body"))

        settings.Active = True
        settings.ToAddress = "not an address"
        Assert.False(MailSender.Send(settings, "Alerte Spouleur", "body"))
    End Sub

End Class

Public Class LoggerTests

    <Fact>
    Public Sub WriteAppendsTimeStampedLineToTodaysFile()
        Dim logPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' LogPath names a folder that does not exist yet, so Logger must create it. Options.Create
        ' hands the settings over without a service provider.
        Dim logger As New Logger(Options.Create(New LoggerSettings With {.LogPath = logPath, .KeepDays = 30}))

        logger.Write("first")
        logger.Write("second")

        Dim lines = File.ReadAllLines(Path.Combine(logPath, $"Log_{Date.Now:yyyyMMdd}.txt"))
        Assert.Equal(2, lines.Length)
        ' Each line is the local time as yyyy-MM-dd HH:mm:ss, a space and the message. The second
        ' Write appends rather than overwrites, which gives two lines.
        Assert.Matches("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2} first$", lines(0))
        Assert.EndsWith(" second", lines(1))
        Directory.Delete(logPath, True)
    End Sub

End Class
