' Stand-in for the parts of Limilabs Mail.dll that TelviMex.Mail calls; that library can't be had here
' and needs no licence file in this form. Mails are MimeKit messages, IMAP/POP3/SMTP go through
' MailKit, and Outlook .msg files are read with MsgReader.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MailKit.Security
Imports MimeKit

Namespace Global.Limilabs.Mail.Headers
    Public Class MailBox
        Public Sub New(address As String, Optional name As String = Nothing)
            Me.Address = address
            Me.Name = name
        End Sub

        Public ReadOnly Property Address As String
        Public ReadOnly Property Name As String

        ''' <summary>"Name &lt;address&gt;", or the address alone where there is no name.</summary>
        Public ReadOnly Property Render As String
            Get
                Return If(String.IsNullOrEmpty(Name), Address, New MailboxAddress(Name, Address).ToString())
            End Get
        End Property

        Friend Shared Function FromList(list As InternetAddressList) As List(Of MailBox)
            Return list.Mailboxes.Select(Function(m) New MailBox(m.Address, m.Name)).ToList()
        End Function
    End Class
End Namespace

Namespace Global.Limilabs.Mail.MIME
    ''' <summary>One attachment or inline part of a mail.</summary>
    Public Class MimeData
        Friend ReadOnly Entity As MimeEntity

        Friend Sub New(entity As MimeEntity)
            Me.Entity = entity
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return If(Entity.ContentDisposition?.FileName, Entity.ContentType.Name)
            End Get
        End Property

        Public Property ContentId As String
            Get
                Return Entity.ContentId
            End Get
            Set(value As String)
                Entity.ContentId = value
            End Set
        End Property

        ''' <summary>The decoded content; for an attached mail the whole message.</summary>
        Public ReadOnly Property Data As Byte()
            Get
                Using ms As New MemoryStream()
                    Save(ms)
                    Return ms.ToArray()
                End Using
            End Get
        End Property

        Public Sub Save(stream As Stream)
            If TypeOf Entity Is MessagePart Then
                CType(Entity, MessagePart).Message.WriteTo(stream)
            Else
                CType(Entity, MimePart).Content.DecodeTo(stream)
            End If
        End Sub
    End Class

    Public Interface IMailContainer
        ReadOnly Property Message As IMail
    End Interface

    ''' <summary>A mail attached to a mail.</summary>
    Public Class MimeRfc822
        Inherits MimeData
        Implements IMailContainer

        Friend Sub New(part As MessagePart)
            MyBase.New(part)
        End Sub

        Public ReadOnly Property Message As IMail Implements IMailContainer.Message
            Get
                Return New IMail(CType(Entity, MessagePart).Message)
            End Get
        End Property
    End Class
End Namespace

Namespace Global.Limilabs.Mail
    ''' <summary>A mail: a MimeKit message read through the members TelviMex.Mail calls.</summary>
    Public Class IMail
        Friend ReadOnly Message As MimeMessage

        Friend Sub New(message As MimeMessage)
            Me.Message = message
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return Message.Subject
            End Get
        End Property

        Public ReadOnly Property From As List(Of Headers.MailBox)
            Get
                Return Headers.MailBox.FromList(Message.From)
            End Get
        End Property

        Public ReadOnly Property [To] As List(Of Headers.MailBox)
            Get
                Return Headers.MailBox.FromList(Message.To)
            End Get
        End Property

        ''' <summary>The Sender header, or the first From address where there is none.</summary>
        Public ReadOnly Property Sender As Headers.MailBox
            Get
                Dim m As MailboxAddress = If(Message.Sender, Message.From.Mailboxes.FirstOrDefault())
                Return If(m Is Nothing, New Headers.MailBox(""), New Headers.MailBox(m.Address, m.Name))
            End Get
        End Property

        Public ReadOnly Property MessageID As String
            Get
                Return Message.MessageId
            End Get
        End Property

        Public ReadOnly Property [Date] As Date?
            Get
                If Message.Date = DateTimeOffset.MinValue Then Return Nothing
                Return Message.Date.LocalDateTime
            End Get
        End Property

        ''' <summary>Parts shown inside the body: inline parts with a content id.</summary>
        Public ReadOnly Property Visuals As List(Of MIME.MimeData)
            Get
                Return Message.BodyParts.OfType(Of MimePart)().Where(Function(p) Not p.IsAttachment AndAlso p.ContentId IsNot Nothing AndAlso Not p.ContentType.IsMimeType("text", "*")).Select(Function(p) New MIME.MimeData(p)).ToList()
            End Get
        End Property

        Public ReadOnly Property NonVisuals As List(Of MIME.MimeData)
            Get
                Return Message.Attachments.Select(Function(a) If(TypeOf a Is MessagePart, New MIME.MimeRfc822(CType(a, MessagePart)), New MIME.MimeData(a))).ToList()
            End Get
        End Property

        Public ReadOnly Property Attachments As List(Of MIME.MimeData)
            Get
                Return NonVisuals.Concat(Visuals).ToList()
            End Get
        End Property

        Public Function GetBodyAsHtml(Optional textAsHtml As Boolean = True) As String
            If Message.HtmlBody IsNot Nothing OrElse Not textAsHtml Then Return Message.HtmlBody
            Return New Text.TextToHtml().Convert(If(Message.TextBody, ""))
        End Function

        ''' <summary>The text body, or the HTML body without its tags where there is no text body.</summary>
        Public Function GetBodyAsText(Optional empty As Boolean = False) As String
            If Message.TextBody IsNot Nothing Then Return Message.TextBody
            Return New Global.DevExpress.XtraRichEdit.RichEditDocumentServer With {.HtmlText = If(Message.HtmlBody, "")}.Text
        End Function

        Public Sub Save(path As String)
            Message.WriteTo(path)
        End Sub

        Public Function Render() As Byte()
            Using ms As New MemoryStream()
                Message.WriteTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The attachments, with those of attached mails after each attached mail.</summary>
        Public Function ExtractAttachmentsFromInnerMessages() As ReadOnlyCollection(Of MIME.MimeData)
            Dim list As New List(Of MIME.MimeData)
            For Each a In NonVisuals
                list.Add(a)
                If TypeOf a Is MIME.IMailContainer Then list.AddRange(CType(a, MIME.IMailContainer).Message.ExtractAttachmentsFromInnerMessages())
            Next
            Return list.AsReadOnly()
        End Function

        Public ReadOnly Property Reply As ReplyBuilder
            Get
                Return New ReplyBuilder(Message)
            End Get
        End Property
    End Class

    Public Class ReplyBuilder
        Private ReadOnly original As MimeMessage

        Friend Sub New(original As MimeMessage)
            Me.original = original
        End Sub

        ''' <summary>A builder for the answer: from the given address to the original sender, "Re:" subject, threading headers set.</summary>
        Public Function Reply(from As String) As MailBuilder
            Dim builder As New MailBuilder()
            builder.From.Add(New Headers.MailBox(from))
            builder.To.AddRange(Headers.MailBox.FromList(If(original.ReplyTo.Count > 0, original.ReplyTo, original.From)))
            builder.Subject = If(If(original.Subject, "").StartsWith("Re:", StringComparison.OrdinalIgnoreCase), original.Subject, "Re: " & original.Subject)
            builder.InReplyTo = original.MessageId
            builder.References.AddRange(original.References)
            If original.MessageId IsNot Nothing Then builder.References.Add(original.MessageId)
            Return builder
        End Function
    End Class

    Public Class MailBuilder
        Public ReadOnly Property From As New List(Of Headers.MailBox)
        Public ReadOnly Property [To] As New List(Of Headers.MailBox)
        Public ReadOnly Property Cc As New List(Of Headers.MailBox)
        Public ReadOnly Property Bcc As New List(Of Headers.MailBox)
        Public Property Subject As String
        Public Property Html As String
        Friend Property InReplyTo As String
        Friend ReadOnly Property References As New List(Of String)
        Private ReadOnly body As New BodyBuilder()

        Public Function AddVisual(path As String) As MIME.MimeData
            Return New MIME.MimeData(body.LinkedResources.Add(path))
        End Function

        Public Function AddAttachment(path As String) As MIME.MimeData
            Return New MIME.MimeData(body.Attachments.Add(path))
        End Function

        Public Function Create() As IMail
            Dim m As New MimeMessage()
            For Each pair In {(From, m.From), ([To], m.To), (Cc, m.Cc), (Bcc, m.Bcc)}
                pair.Item2.AddRange(pair.Item1.Select(Function(b) New MailboxAddress(b.Name, b.Address)))
            Next
            m.Subject = If(Subject, "")
            m.InReplyTo = InReplyTo
            m.References.AddRange(References)
            body.HtmlBody = Html
            m.Body = body.ToMessageBody()
            Return New IMail(m)
        End Function

        Public Function CreateFromEmlFile(path As String) As IMail
            Return New IMail(MimeMessage.Load(path))
        End Function

        Public Function CreateFromEml(eml As Byte()) As IMail
            Using ms As New MemoryStream(eml)
                Return New IMail(MimeMessage.Load(ms))
            End Using
        End Function
    End Class
End Namespace

Namespace Global.Limilabs.Mail.MSG
    Public Enum MsgType
        Unknown
        Note
    End Enum

    ''' <summary>Reads an Outlook .msg file (MsgReader) and rebuilds it as a mail.</summary>
    Public Class MsgConverter
        Implements IDisposable
        Private ReadOnly msg As Global.MsgReader.Outlook.Storage.Message

        Public Sub New(path As String)
            msg = New Global.MsgReader.Outlook.Storage.Message(path)
        End Sub

        Public ReadOnly Property Type As MsgType
            Get
                Return If(msg.Type = Global.MsgReader.Outlook.MessageType.Email, MsgType.Note, MsgType.Unknown)
            End Get
        End Property

        Public Function CreateMessage() As IMail
            Return New IMail(ToMime(msg))
        End Function

        Private Shared Function ToMime(msg As Global.MsgReader.Outlook.Storage.Message) As MimeMessage
            Dim m As New MimeMessage()
            If msg.Sender IsNot Nothing Then m.From.Add(New MailboxAddress(msg.Sender.DisplayName, If(msg.Sender.Email, "")))
            For Each r In msg.Recipients
                Dim target = If(r.Type = Global.MsgReader.Outlook.RecipientType.Cc, m.Cc, If(r.Type = Global.MsgReader.Outlook.RecipientType.Bcc, m.Bcc, m.To))
                target.Add(New MailboxAddress(r.DisplayName, If(r.Email, "")))
            Next
            m.Subject = If(msg.Subject, "")
            If msg.SentOn.HasValue Then m.Date = msg.SentOn.Value
            Dim body As New BodyBuilder With {.HtmlBody = msg.BodyHtml, .TextBody = msg.BodyText}
            For Each a In msg.Attachments
                If TypeOf a Is Global.MsgReader.Outlook.Storage.Attachment Then
                    Dim att = CType(a, Global.MsgReader.Outlook.Storage.Attachment)
                    body.Attachments.Add(att.FileName, att.Data)
                ElseIf TypeOf a Is Global.MsgReader.Outlook.Storage.Message Then
                    Dim inner = CType(a, Global.MsgReader.Outlook.Storage.Message)
                    body.Attachments.Add(New MessagePart With {.Message = ToMime(inner), .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment) With {.FileName = inner.FileName}})
                End If
            Next
            m.Body = body.ToMessageBody()
            Return m
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            msg.Dispose()
        End Sub
    End Class
End Namespace

Namespace Global.Limilabs.Client
    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs
        Public Property Certificate As X509Certificate
        Public Property SslPolicyErrors As SslPolicyErrors
        Public Property IsValid As Boolean
    End Class

    ''' <summary>Connection, TLS and login of a MailKit client in the calling forms of the Limilabs clients.</summary>
    Public MustInherit Class ClientBase(Of T As MailKit.MailService)
        Implements IDisposable
        Protected ReadOnly Client As T
        Private ReadOnly plainPort As Integer
        Private ReadOnly sslPort As Integer
        Private host As String
        Private port As Integer
        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Protected Sub New(client As T, plainPort As Integer, sslPort As Integer)
            Me.Client = client
            Me.plainPort = plainPort
            Me.sslPort = sslPort
            client.CheckCertificateRevocation = False
            client.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors)
                                                             Dim e As New ServerCertificateValidateEventArgs With {.Certificate = certificate, .SslPolicyErrors = errors, .IsValid = errors = SslPolicyErrors.None}
                                                             RaiseEvent ServerCertificateValidate(Me, e)
                                                             Return e.IsValid
                                                         End Function
        End Sub

        Public Sub Connect(host As String, Optional port As Integer = 0)
            Me.host = host
            Me.port = If(port > 0, port, plainPort)
            Client.Connect(host, Me.port, SecureSocketOptions.None)
        End Sub

        Public Sub ConnectSSL(host As String, Optional port As Integer = 0)
            Client.Connect(host, If(port > 0, port, sslPort), SecureSocketOptions.SslOnConnect)
        End Sub

        ''' <summary>Upgrades a plain connection; MailKit does that while connecting, so it connects again with STARTTLS.</summary>
        Public Sub StartTLS()
            If host Is Nothing Then Return
            Client.Disconnect(True)
            Client.Connect(host, port, SecureSocketOptions.StartTls)
        End Sub

        Public Sub UseBestLogin(user As String, password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub LoginOAUTH2(user As String, accessToken As String)
            Client.Authenticate(New SaslMechanismOAuth2(user, accessToken))
        End Sub

        Public ReadOnly Property Connected As Boolean
            Get
                Return Client.IsConnected
            End Get
        End Property

        Public Sub Close()
            If Client.IsConnected Then Client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            Client.Dispose()
        End Sub
    End Class
End Namespace

Namespace Global.Limilabs.Client.SMTP
    Public Interface ISendMessageResult
        ReadOnly Property Response As String
    End Interface

    Public Class Smtp
        Inherits ClientBase(Of MailKit.Net.Smtp.SmtpClient)
        Implements ISendMessageResult

        Public Sub New()
            MyBase.New(New MailKit.Net.Smtp.SmtpClient(), 25, 465)
        End Sub

        Public Property Response As String Implements ISendMessageResult.Response

        Public Function SendMessage(mail As Mail.IMail) As ISendMessageResult
            Response = Client.Send(mail.Message)
            Return Me
        End Function
    End Class
End Namespace

Namespace Global.Limilabs.Client.IMAP
    Public Class Imap
        Inherits ClientBase(Of MailKit.Net.Imap.ImapClient)

        Public Sub New()
            MyBase.New(New MailKit.Net.Imap.ImapClient(), 143, 993)
        End Sub

        ''' <summary>
        ''' Opens the inbox read-only, so fetching a message here leaves its \Seen flag unchanged.
        ''' In Limilabs, SelectInbox selects the folder read-write, and a full fetch by UID then
        ''' marks the message as seen.
        ''' </summary>
        Public Sub SelectInbox()
            Client.Inbox.Open(MailKit.FolderAccess.ReadOnly)
        End Sub

        Public Function GetAll() As List(Of Long)
            Return Search().Where(MailKit.Search.SearchQuery.All)
        End Function

        Public Function Search() As Searcher
            Return New Searcher(Client.Inbox)
        End Function

        Public Function GetMessageByUID(uid As Long) As Byte()
            Return New Mail.IMail(Client.Inbox.GetMessage(New MailKit.UniqueId(CUInt(uid)))).Render()
        End Function

        Public Function GetBodyStructureByUID(uid As Long) As BodyStructure
            ' Downloads and parses the whole message and stores the HTML and text bodies
            ' themselves. Limilabs instead fetches only the body structure, whose parts describe
            ' the content without holding it.
            Dim m = Client.Inbox.GetMessage(New MailKit.UniqueId(CUInt(uid)))
            Return New BodyStructure With {.Html = m.HtmlBody, .Text = m.TextBody}
        End Function

        ''' <summary>The text of a body part found by GetBodyStructureByUID.</summary>
        Public Function GetTextByUID(part As String) As String
            ' Returns the string it is given and never contacts the server, because the
            ' BodyStructure built here already holds the body text. Limilabs instead downloads the
            ' text of the part that the structure describes.
            Return part
        End Function

        Public Function GetFolders() As List(Of FolderInfo)
            Return Client.GetFolders(Client.PersonalNamespaces(0)).Select(Function(f) New FolderInfo With {.Name = f.FullName}).ToList()
        End Function
    End Class

    Public Class Searcher
        Private ReadOnly folder As MailKit.IMailFolder

        Friend Sub New(folder As MailKit.IMailFolder)
            Me.folder = folder
        End Sub

        Public Function Where(query As MailKit.Search.SearchQuery) As List(Of Long)
            Return folder.Search(query).Select(Function(u) CLng(u.Id)).ToList()
        End Function
    End Class

    Public Class Expression
        Public Shared Function SentSince(day As Date) As MailKit.Search.SearchQuery
            Return MailKit.Search.SearchQuery.SentSince(day)
        End Function

        Public Shared Function UID(range As MailKit.UniqueIdRange) As MailKit.Search.SearchQuery
            Return MailKit.Search.SearchQuery.Uids(range)
        End Function
    End Class

    Public Class Range
        Public Shared Function From(uid As Long) As MailKit.UniqueIdRange
            Return New MailKit.UniqueIdRange(New MailKit.UniqueId(CUInt(uid)), MailKit.UniqueId.MaxValue)
        End Function
    End Class

    Public Class BodyStructure
        Public Property Html As String
        Public Property Text As String
    End Class

    Public Class FolderInfo
        Public Property Name As String
    End Class
End Namespace

Namespace Global.Limilabs.Client.POP3
    Public Class Pop3
        Inherits ClientBase(Of MailKit.Net.Pop3.Pop3Client)

        Public Sub New()
            MyBase.New(New MailKit.Net.Pop3.Pop3Client(), 110, 995)
        End Sub

        Public Function GetAll() As List(Of String)
            Return Client.GetMessageUids().ToList()
        End Function

        Public Function GetMessageByUID(uid As String) As Byte()
            Return New Mail.IMail(Client.GetMessage(Client.GetMessageUids().IndexOf(uid))).Render()
        End Function
    End Class
End Namespace
