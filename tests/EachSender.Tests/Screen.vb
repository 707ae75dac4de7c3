Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' What a person does on EachSender's windows, done with xdotool on the X display: find a window by
''' its title, click a button, close a window with the close box that Mono draws on its title bar.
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

    Public Sub Click(ByVal id As String)
        Dim g = Geometry(id)
        Xdo(String.Format("mousemove {0} {1} click 1", g("X") + g("WIDTH") \ 2, g("Y") + g("HEIGHT") \ 2))
    End Sub

    ''' <summary>Clicks the button with this text on the dialog with this title.</summary>
    Public Sub Answer(ByVal dialogTitle As String, ByVal button As String)
        Dim dialog As String = WaitWindow(dialogTitle, 30)
        Assert.True(dialog IsNot Nothing, "no dialog " & dialogTitle)
        Dim g = Geometry(dialog)
        Dim target As String = WaitWindow(Function(t) t = button, 10)
        For Each id As String In Xdo("search --onlyvisible --name .").Split(ControlChars.Lf)
            If id <> "" AndAlso Xdo("getwindowname " & id) = button Then
                Dim b = Geometry(id)
                If b("X") >= g("X") AndAlso b("Y") >= g("Y") AndAlso b("X") < g("X") + g("WIDTH") AndAlso b("Y") < g("Y") + g("HEIGHT") Then target = id
            End If
        Next
        Click(target)
    End Sub

    ''' <summary>Closes a window with the close box at the right of its title bar.</summary>
    Public Sub CloseWindow(ByVal id As String)
        Dim g = Geometry(id)
        Xdo(String.Format("mousemove {0} {1} click 1", g("X") + g("WIDTH") - 15, g("Y") + 11))
    End Sub

    ''' <summary>Waits for the process to end; a run that hangs is killed and fails the test.</summary>
    Public Sub WaitExit(ByVal p As Process, Optional ByVal seconds As Integer = 30)
        If Not p.WaitForExit(seconds * 1000) Then
            p.Kill()
            Assert.True(False, "EachSender did not end")
        End If
    End Sub
End Module
