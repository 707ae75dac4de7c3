Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MimeKit

''' <summary>
''' An SMTP server on 127.0.0.1 that keeps every message it is given, with its envelope recipients.
''' Delay holds each message back before it is accepted, so that a run lasts long enough to watch.
''' </summary>
Public Class SmtpSink
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port, which Port reads back, so several sinks
    ''' can run side by side.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' _messages and _recipients are parallel lists: index i of each belongs to the same DATA
    ''' command, and both are changed together under the _messages lock.
    ''' </summary>
    Private ReadOnly _messages As New List(Of MimeMessage)
    Private ReadOnly _recipients As New List(Of String())
    ''' <summary>
    ''' Milliseconds handed to Thread.Sleep before each message is stored and answered; the default
    ''' 0 holds nothing back.
    ''' </summary>
    Public Property Delay As Integer

    ''' <summary>
    ''' The listener starts here, so Port is valid as soon as the object exists; the accept thread
    ''' is a background thread and does not keep the test process alive.
    ''' </summary>
    Public Sub New()
        _listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            SyncLock _messages
                Return _messages.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>The message whose envelope names this recipient, and all its envelope recipients.</summary>
    Public Function MessageTo(ByVal address As String, Optional ByRef recipients As String() = Nothing) As MimeMessage
        ' Returns the first stored message whose envelope holds exactly this address; on a miss,
        ' recipients is left as it was passed in and Nothing is returned.
        SyncLock _messages
            For i As Integer = 0 To _messages.Count - 1
                If _recipients(i).Contains(address) Then
                    recipients = _recipients(i)
                    Return _messages(i)
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Each connection gets its own background thread. Once Dispose stops the listener,
    ''' AcceptTcpClient throws SocketException or ObjectDisposedException, and catching them ends
    ''' the loop quietly.
    ''' </summary>
    Private Sub AcceptLoop()
        Try
            While True
                Dim client As TcpClient = _listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        ' Latin-1 turns each byte into one character and back again, so 8-bit message bytes reach
        ' MimeMessage.Load unchanged.
        Dim latin1 As Encoding = Encoding.GetEncoding(28591)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, latin1)
            Dim writer As New StreamWriter(stream, latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
            ' Recipients belong to this connection; MAIL and RSET clear them, so each stored
            ' message keeps only the RCPT lines of its own transaction.
            Dim rcpts As New List(Of String)
            writer.WriteLine("220 sink ESMTP")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                ' The verb is the text before the first space, upper-cased: "MAIL FROM:<x>" gives
                ' MAIL.
                Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                Select Case verb
                    Case "EHLO", "HELO", "MAIL", "RSET", "NOOP"
                        If verb = "MAIL" OrElse verb = "RSET" Then rcpts.Clear()
                        writer.WriteLine("250 OK")
                    Case "RCPT"
                        ' Keeps the text after the first '<' and trims any '>' from the end, so
                        ' "RCPT TO:<x>" records x; with no '<', IndexOf gives -1 and the whole
                        ' line is kept.
                        rcpts.Add(line.Substring(line.IndexOf("<"c) + 1).TrimEnd(">"c))
                        writer.WriteLine("250 OK")
                    Case "DATA"
                        writer.WriteLine("354 go on")
                        Dim data As New StringBuilder
                        Do
                            Dim l As String = reader.ReadLine()
                            ' The body ends at a line holding only "." or when the client
                            ' disconnects; a leading ".." loses one dot, undoing SMTP
                            ' dot-stuffing.
                            If l Is Nothing OrElse l = "." Then Exit Do
                            data.Append(If(l.StartsWith(".."), l.Substring(1), l)).Append(vbCrLf)
                        Loop
                        ' The delay falls after the body is read and before the reply, so the
                        ' sender waits for its 250 for that long.
                        Thread.Sleep(Delay)
                        Dim message As MimeMessage = MimeMessage.Load(New MemoryStream(latin1.GetBytes(data.ToString())))
                        SyncLock _messages
                            _messages.Add(message)
                            _recipients.Add(rcpts.ToArray())
                        End SyncLock
                        ' The message is stored before the success reply, so once a client has
                        ' seen 250, Count already includes that message.
                        writer.WriteLine("250 queued")
                    Case "QUIT"
                        writer.WriteLine("221 bye")
                        Exit Do
                    ' Unknown commands get 502 and the session goes on.
                    Case Else
                        writer.WriteLine("502 not here")
                End Select
            Loop
        End Using
    End Sub

    ''' <summary>A port on 127.0.0.1 where nothing answers.</summary>
    Public Shared Function ClosedPort() As Integer
        ' Binds a port the system hands out, then releases it, leaving a loopback port with no
        ' listener on it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Stopping the listener ends AcceptLoop; sessions already open keep running on their own
    ''' threads.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class
