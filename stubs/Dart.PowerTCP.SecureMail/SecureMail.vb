' STAND-IN: replaces the commercial mail component (namespace Dart.PowerTCP.SecureMail), which
' cannot be had here. Only the members that EachSender calls are present; the work is handed on
' to MailKit (SMTP, POP3) and MimeKit (the message and its .eml form).
Imports System.IO
Imports System.Text
Imports MailKit.Net.Pop3
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Namespace Dart.PowerTCP.SecureMail

    ''' <summary>Header fields that MessageStream.Header.Add takes by label.</summary>
    Public Enum HeaderLabelType
        ReplyTo
        Priority
    End Enum

    ''' <summary>One mail address with an optional display name.</summary>
    Public Class MailAddress
        Friend Property Name As String
        Public Property User As String
        Public Property Domain As String

        Public Sub New(ByVal address As String)
            Dim parsed As MailboxAddress = MailboxAddress.Parse(address.Trim())
            Name = parsed.Name
            SetAddress(parsed.Address)
        End Sub

        Public Sub New(ByVal name As String, ByVal user As String, ByVal domain As String)
            Me.Name = name
            Me.User = user
            Me.Domain = domain
        End Sub

        Private Sub SetAddress(ByVal address As String)
            Dim at As Integer = address.LastIndexOf("@"c)
            If at < 0 Then
                User = address
                Domain = ""
            Else
                User = address.Substring(0, at)
                Domain = address.Substring(at + 1)
            End If
        End Sub

        Public ReadOnly Property Address As String
            Get
                Return If(Domain = "", User, User & "@" & Domain)
            End Get
        End Property

        Friend Function ToMailbox(ByVal charset As Encoding) As MailboxAddress
            Return New MailboxAddress(charset, If(Name, ""), Address)
        End Function

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Name), Address, """" & Name & """ <" & Address & ">")
        End Function
    End Class

    ''' <summary>Extra header lines of a message, kept in the order they were added.</summary>
    Public Class HeaderCollection
        Friend ReadOnly Lines As New List(Of KeyValuePair(Of String, String))

        Public Sub Add(ByVal label As HeaderLabelType, ByVal value As String)
            Select Case label
                Case HeaderLabelType.ReplyTo
                    Lines.Add(New KeyValuePair(Of String, String)("Reply-To", value))
                Case HeaderLabelType.Priority
                    Lines.Add(New KeyValuePair(Of String, String)("X-Priority", value))
            End Select
        End Sub

        ''' <summary>A raw line in the form "Name:value".</summary>
        Public Sub Add(ByVal line As String)
            Dim colon As Integer = line.IndexOf(":"c)
            Lines.Add(New KeyValuePair(Of String, String)(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()))
        End Sub
    End Class

    ''' <summary>Attachments of a message, by file path.</summary>
    Public Class AttachmentCollection
        Friend ReadOnly Paths As New List(Of String)

        Public Sub Add(ByVal path As String)
            Paths.Add(path)
        End Sub
    End Class

    ''' <summary>A mail message in the given charset.</summary>
    Public Class MessageStream
        Implements IDisposable

        Private _built As MimeMessage

        Public Property Charset As String = "UTF-8"
        Public Property From As MailAddress
        Public ReadOnly Property [To] As New List(Of MailAddress)
        Public ReadOnly Property Header As New HeaderCollection
        Public ReadOnly Property Attachments As New AttachmentCollection
        Public Property Subject As String = ""
        Public Property Text As String = ""

        ''' <summary>The MIME message; built once, so the stored copy is the one that was sent.</summary>
        Friend Function ToMime() As MimeMessage
            If _built IsNot Nothing Then Return _built
            Dim enc As Encoding = Encoding.GetEncoding(Charset)
            Dim message As New MimeMessage()
            message.From.Add(From.ToMailbox(enc))
            For Each address As MailAddress In [To]
                message.To.Add(address.ToMailbox(enc))
            Next
            message.Headers.Replace(HeaderId.Subject, enc, Subject)
            For Each line As KeyValuePair(Of String, String) In Header.Lines
                message.Headers.Add(line.Key, enc, line.Value)
            Next
            Dim body As New TextPart("plain")
            body.SetText(enc, Text)
            If Attachments.Paths.Count = 0 Then
                message.Body = body
            Else
                Dim mixed As New Multipart("mixed")
                mixed.Add(body)
                For Each path As String In Attachments.Paths
                    Dim part As New MimePart(MimeTypes.GetMimeType(path))
                    part.Content = New MimeContent(New MemoryStream(File.ReadAllBytes(path)))
                    part.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
                    part.ContentTransferEncoding = ContentEncoding.Base64
                    part.FileName = Global.System.IO.Path.GetFileName(path)
                    mixed.Add(part)
                Next
                message.Body = mixed
            End If
            _built = message
            Return message
        End Function

        ''' <summary>Writes the whole message, as an .eml file holds it.</summary>
        Public Sub Store(ByVal stream As Stream)
            ToMime().WriteTo(stream)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _built = Nothing
        End Sub
    End Class

    ''' <summary>SMTP client.</summary>
    Public Class Smtp
        Implements IDisposable

        Private ReadOnly _client As New SmtpClient()

        Public Property HelloName As String
        Public Property MailFrom As MailAddress
        Public Property Server As String
        Public Property ServerPort As Integer = 25
        Public Property Username As String = ""
        Public Property Password As String = ""

        Public ReadOnly Property Connected As Boolean
            Get
                Return _client.IsConnected
            End Get
        End Property

        ''' <summary>Delivers the message to every To address, with MailFrom as the envelope sender.</summary>
        Public Sub Send(ByVal message As MessageStream)
            Dim mime As MimeMessage = message.ToMime()
            If Not String.IsNullOrEmpty(HelloName) Then _client.LocalDomain = HelloName
            If Not _client.IsConnected Then
                _client.Connect(Server, ServerPort, SecureSocketOptions.Auto)
            End If
            If Not String.IsNullOrEmpty(Username) AndAlso Not _client.IsAuthenticated Then
                _client.Authenticate(Username, Password)
            End If
            Dim sender As MailboxAddress = If(MailFrom, message.From).ToMailbox(Encoding.UTF8)
            Dim recipients As New List(Of MailboxAddress)
            For Each address As InternetAddress In mime.To
                recipients.Add(CType(address, MailboxAddress))
            Next
            _client.Send(mime, sender, recipients)
        End Sub

        Public Sub Close()
            If _client.IsConnected Then _client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Dispose()
        End Sub
    End Class

    ''' <summary>POP3 client, used to log in before sending.</summary>
    Public Class Pop
        Implements IDisposable

        Private ReadOnly _client As New Pop3Client()

        Public ReadOnly Property Connected As Boolean
            Get
                Return _client.IsConnected
            End Get
        End Property

        ''' <summary>Connects and authenticates. EachSender passes "" and 0 for the third and fourth
        ''' arguments, and they are not used here.</summary>
        Public Sub Login(ByVal server As String, ByVal port As Integer, ByVal unusedText As String,
                         ByVal unusedNumber As Integer, ByVal user As String, ByVal password As String)
            _client.Connect(server, port, SecureSocketOptions.Auto)
            _client.Authenticate(user, password)
        End Sub

        Public Sub Logout()
            If _client.IsConnected Then _client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Dispose()
        End Sub
    End Class

End Namespace
