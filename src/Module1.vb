Module Module1
    ''' <summary>The hour on a 12-hour clock (14 gives 2).</summary>
    Function Minus12(hour As Integer) As Integer
        If hour > 12 Then Return hour - 12
        Return hour
    End Function

    Function AddZero(n As Integer) As String
        Return n.ToString("00")
    End Function

    ''' <summary>The file's last write time as text, compared between two moments of a cycle.</summary>
    Function IntegrityCheck(file As String) As String
        Return System.IO.File.GetLastWriteTime(file).ToString()
    End Function

    ''' <summary>
    ''' Sends one mail to every address of recipients and cc (each split on ";") through the SMTP
    ''' server of App.config, with the file attachment under attachmentName when one is given.
    ''' </summary>
    Sub setEmailSend(subject As String, body As String, recipients As String, cc As String, attachment As String, attachmentName As String)
        Dim settings = System.Configuration.ConfigurationManager.AppSettings
        Using mail As New System.Net.Mail.MailMessage(settings("MailFrom"), recipients.Replace(";", ","), subject, body)
            If cc <> "" Then mail.CC.Add(cc.Replace(";", ","))
            If attachment <> "" Then mail.Attachments.Add(New System.Net.Mail.Attachment(attachment) With {.Name = attachmentName})
            Using client As New System.Net.Mail.SmtpClient(settings("SmtpServer"), settings("SmtpPort"))
                client.Send(mail)
            End Using
        End Using
    End Sub
End Module
