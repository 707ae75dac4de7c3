Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' What a person does on EachSender's windows, done with xdotool on the X display: find a window by
''' its title, click a button, answer a message box, close a window.
''' </summary>
Public Module Screen

    Private Function Xdo(ByVal args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True,
            .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Position and size of a window: X, Y, WIDTH, HEIGHT.</summary>
    Private Function Geometry(ByVal id As String) As Dictionary(Of String, Integer)
        Dim g As New Dictionary(Of String, Integer)
        For Each line As String In Xdo("getwindowgeometry --shell " & id).Split(ControlChars.Lf)
            Dim kv() As String = line.Split("="c)
            If kv.Length = 2 Then g(kv(0)) = CInt(kv(1))
        Next
        Return g
    End Function

    ''' <summary>Titles of the visible windows, by id.</summary>
    Public Function Titles() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each id As String In Xdo("search --onlyvisible --name .").Split(ControlChars.Lf)
            If id <> "" Then result(id) = Xdo("getwindowname " & id)
        Next
        Return result
    End Function

    ''' <summary>The largest visible window whose title passes the test, waited for; Nothing if none comes.</summary>
    Public Function WaitWindow(ByVal match As Func(Of String, Boolean), Optional ByVal seconds As Integer = 60) As String
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do
            Dim best As String = Nothing
            Dim bestArea As Integer = 0
            For Each kv As KeyValuePair(Of String, String) In Titles()
                If match(kv.Value) Then
                    Dim g = Geometry(kv.Key)
                    If g("WIDTH") * g("HEIGHT") > bestArea Then
                        best = kv.Key
                        bestArea = g("WIDTH") * g("HEIGHT")
                    End If
                End If
            Next
            If best IsNot Nothing OrElse Date.Now > limit Then Return best
            Thread.Sleep(300)
        Loop
    End Function

    Public Function WaitWindow(ByVal title As String, Optional ByVal seconds As Integer = 60) As String
        Return WaitWindow(Function(t) t = title, seconds)
    End Function

    ''' <summary>Clicks at a point of a window, counted from its top left corner.</summary>
    Private Sub ClickAt(ByVal id As String, ByVal x As Integer, ByVal y As Integer)
        Xdo(String.Format("mousemove --window {0} {1} {2} click 1", id, x, y))
    End Sub

    Public Sub Click(ByVal id As String)
        Dim g = Geometry(id)
        ClickAt(id, g("WIDTH") \ 2, g("HEIGHT") \ 2)
    End Sub

    ''' <summary>Answers the message box with this title by a key: Return for OK, Escape for Cancel.</summary>
    Public Sub Answer(ByVal dialogTitle As String, ByVal key As String)
        Dim dialog As String = WaitWindow(dialogTitle, 30)
        Assert.True(dialog IsNot Nothing, "no dialog " & dialogTitle)
        Thread.Sleep(300)
        Xdo("windowfocus --sync " & dialog)
        Xdo("key " & key)
    End Sub

    <StructLayout(LayoutKind.Explicit, Size:=192)>
    Private Structure XClientMessageEvent
        <FieldOffset(0)> Public Type As Integer
        <FieldOffset(24)> Public Display As IntPtr
        <FieldOffset(32)> Public Window As IntPtr
        <FieldOffset(40)> Public MessageType As IntPtr
        <FieldOffset(48)> Public Format As Integer
        <FieldOffset(56)> Public Data0 As IntPtr
    End Structure

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
    Private Declare Function XSendEvent Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByRef message As XClientMessageEvent) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer

    ''' <summary>Closes a window as its close box does: the window manager's WM_DELETE_WINDOW message.</summary>
    Public Sub CloseWindow(ByVal id As String)
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim message As New XClientMessageEvent With {
            .Type = 33, .Display = display, .Window = New IntPtr(Long.Parse(id)), .Format = 32,
            .MessageType = XInternAtom(display, "WM_PROTOCOLS", False),
            .Data0 = XInternAtom(display, "WM_DELETE_WINDOW", False)}
        XSendEvent(display, message.Window, False, IntPtr.Zero, message)
        XCloseDisplay(display)
    End Sub

    ''' <summary>Waits for the process to end; a run that hangs is killed and fails the test.</summary>
    Public Sub WaitExit(ByVal p As Process, Optional ByVal seconds As Integer = 30)
        If Not p.WaitForExit(seconds * 1000) Then
            p.Kill()
            Assert.True(False, "EachSender did not end")
        End If
    End Sub
End Module
