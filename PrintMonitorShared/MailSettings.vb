''' <summary>
''' Mail settings; Active is False and Port zero when not given.
''' </summary>
Public Class MailSettings
    Public Property Active As Boolean
    Public Property Host As String
    Public Property Port As Integer
    Public Property User As String
    Public Property EncPassword As String
    Public Property FromAddress As String
    Public Property ToAddress As String
End Class
