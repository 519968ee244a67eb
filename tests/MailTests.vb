Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Mail, and the error mail of Logger, sent to an SMTP listener on 127.0.0.1.</summary>
Public Class MailTests

    ''' <summary>What the listener got, with Q-encoded words, quoted-printable and ISO-2022-JP decoded.</summary>
    Private Shared Function Decode(ByVal received As String) As String
        ' The subject arrives as Q-encoded words; this strips the wrapper and keeps only the
        ' encoded payload.
        Dim text As String = Regex.Replace(received, "=\?iso-2022-jp\?Q\?(.*?)\?=", "$1", RegexOptions.IgnoreCase)
        ' A "=" before a line feed is a soft line break and is removed. Each =XX is then turned
        ' into the character with that hex code.
        text = Regex.Replace(text.Replace("=" & vbLf, ""), "=([0-9A-F]{2})",
                             Function(hex) ChrW(Convert.ToInt32(hex.Groups(1).Value, 16)).ToString())
        ' After decoding, the text is the 7-bit ISO-2022-JP byte stream, one ASCII byte per
        ' character, so the Japanese encoding turns it back into readable text.
        Return Encoding.GetEncoding("ISO-2022-JP").GetString(Encoding.ASCII.GetBytes(text))
    End Function

    <Fact>
    Public Sub SendMailReachesTheServerWithSubjectRecipientAndBody()
        Dim smtp As New SmtpListener()
        ' No credentials are sent; the listener answers every command with 250 and would accept
        ' them anyway.
        Mail.SendMail("127.0.0.1", "to@example.com", "from@example.com", "更新のお知らせ", "本文です。",
                      useDefaultCredentials:=False, smtpPort:=smtp.Port)

        Dim received As String = smtp.Received()
        Assert.Contains("RCPT TO:<to@example.com>", received)
        ' Body and headers are encoded in iso-2022-jp, which is why the test decodes before
        ' comparing Japanese text.
        Assert.Contains("charset=iso-2022-jp", received)
        Dim decoded As String = Decode(received)
        Assert.Contains("Subject: 更新のお知らせ" & vbLf, decoded)
        Assert.Contains(vbLf & "本文です。" & vbLf, decoded)
    End Sub

    <Fact>
    Public Sub SendMailToListsWithAttachmentReleasesTheFile()
        Dim smtp As New SmtpListener()
        Dim attachment As String = IO.Path.GetTempFileName()
        Mail.SendMail("127.0.0.1", {"to@example.com"}, "from@example.com", "件名", "本文", useDefaultCredentials:=False,
                      ccAddressList:={"cc@example.com"}, bccAddressList:={"bcc@example.com"}, attachementFileNames:={attachment}, smtpPort:=smtp.Port)

        Dim received As String = smtp.Received()
        ' Cc and Bcc addresses both appear as envelope recipients, whatever the headers show.
        Assert.Contains("RCPT TO:<cc@example.com>", received)
        Assert.Contains("RCPT TO:<bcc@example.com>", received)
        Assert.Contains("filename=" & IO.Path.GetFileName(attachment), received)
        ' Opening with FileShare.None throws if SendMail still holds the attachment open, so this
        ' line proves the file was released.
        IO.File.Open(attachment, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub ErrorOutMailsTheExceptionText()
        Dim smtp As New SmtpListener()
        ' Logger settings are shared, so the test sets its own fresh log and mail settings before
        ' calling ErrorOut.
        Logger.LogFilePath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".log")
        Logger.LogOutLevel = Logger.LEVEL.WARN
        Logger.AllowLogOut = True
        Logger.ErrorMailSend = True
        Logger.ErrorMailsmtpHostName = "127.0.0.1"
        Logger.ErrorMailsmtpPort = smtp.Port
        Logger.ErrorMailtoAddressList = {"admin@example.com"}
        Logger.ErrorMailfromAddress = "updater@example.com"
        Dim ex As New InvalidOperationException("disk full")
        Try
            Logger.ErrorOut("copy failed", ex)
        Finally
            ' Mail stays on only for this call; later tests that log errors would otherwise try to
            ' reach a listener that takes just one session.
            Logger.ErrorMailSend = False
        End Try

        Dim decoded As String = Decode(smtp.Received())
        Assert.Contains("RCPT TO:<admin@example.com>", decoded)
        Assert.Contains("Subject: 障害通知" & vbLf, decoded)
        ' After the empty line that ends the headers, the body is the GetErrorInformation text
        ' followed by a period.
        Assert.Contains(vbLf & vbLf & Logger.GetErrorInformation(ex) & "." & vbLf, decoded)
    End Sub

End Class
