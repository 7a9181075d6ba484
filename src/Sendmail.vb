'SMTP サーバー経由のメール送信
Public Class Sendmail

    Private server As String

    Public Sub New(ByVal server As String)
        Me.server = server
    End Sub

    'sendTo は "a@x;b@y;" の形式。宛先が無ければ送信しない
    Public Sub SendMail(ByVal sendTo As String, ByVal from As String, ByVal fromName As String, ByVal subject As String, ByVal body As String)
        ' Trimming semicolons from both ends turns "a@x;b@y;" into "a@x;b@y", and a string of only
        ' semicolons into "", which the next line treats as no recipients.
        sendTo = sendTo.Trim(";"c)
        If sendTo = "" Then Exit Sub

        Dim msg As New System.Net.Mail.MailMessage
        msg.From = New System.Net.Mail.MailAddress(from, fromName, System.Text.Encoding.UTF8)
        ' MailAddressCollection.Add accepts a comma-separated list, so "a@x;b@y" becomes two
        ' recipients.
        msg.To.Add(sendTo.Replace(";", ","))
        msg.Subject = subject
        msg.SubjectEncoding = System.Text.Encoding.UTF8
        msg.Body = body
        msg.BodyEncoding = System.Text.Encoding.UTF8

        Dim client As New System.Net.Mail.SmtpClient(server)
        client.Send(msg)
        msg.Dispose()
    End Sub

End Class
