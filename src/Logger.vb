' Appends timestamped lines in code page 932 to a per-day file under the application path, and
' swallows any failure so logging never throws into its caller.
Imports System.Text

Public Class Logger
    Public Shared Sub LogWrite(ByVal msg As String, ByVal mtype As MessageType, Optional ByVal ex As Exception = Nothing)
        Try
            Dim oLog As New Logger
            ' Err, Warn and Fatal add the exception's message and stack trace; Log writes msg
            ' alone; Debug writes nothing.
            If mtype = MessageType.Err OrElse _
               mtype = MessageType.Warn OrElse _
               mtype = MessageType.Fatal Then
                oLog.FileLogWrite(msg & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, mtype.ToString)
            ElseIf mtype = MessageType.Log Then
                oLog.FileLogWrite(msg, mtype.ToString)
            End If
        Catch ex2 As Exception
            '何もしない
        End Try
    End Sub

    Private Sub ConsoleLogWrite(ByVal msg As String, ByVal mtype As String)
        Console.WriteLine(String.Format("{0} 【ログタイプ：{1}】{2}", Format$(Now, "yyyy/MM/dd HH:mm:ss"), mtype, msg))

    End Sub

    Private Sub FileLogWrite(ByVal msg As String, ByVal mtype As String)
        ' Slashes in the date become underscores, naming one file per day.
        Dim nowDate As String = Replace(Format(Now.Date, "yyyy/MM/dd"), "/", "_")
        Dim logPath As String = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & _
            nowDate & "_EachSender.log"

        Using sw As New IO.StreamWriter(logPath, True, Encoding.GetEncoding(932))
            sw.WriteLine(String.Format("{0} 【ログタイプ：{1}】{2}", Format$(Now, "yyyy/MM/dd HH:mm:ss"), mtype, msg))
            sw.Flush()
        End Using
    End Sub

    Public Enum MessageType As Integer
        Debug
        Warn
        Err
        Fatal
        Log
    End Enum

End Class
