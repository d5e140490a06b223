Partial Public Class cl_MailIMAPV2

    ''' <summary>
    ''' Wraps the MimeKit message in an IMail and passes it, with the uid, to MailtoSYRINEXMail.
    ''' </summary>
    Private Function ConvertMimeMessageToSYRINEXMail(message As MimeKit.MimeMessage, uid As String) As cl_SYRINEXMail_Inhalt
        Return MailtoSYRINEXMail(New Limilabs.Mail.IMail(message), uid)
    End Function
End Class
