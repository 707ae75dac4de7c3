Imports System.Diagnostics
Imports System.Text

' The tests share one display and one mouse, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of EachSender's folder with databases made from the shipped schema, as the calling
''' program leaves it before it starts EachSender.
''' </summary>
Public Class AppFolder
    Implements IDisposable

    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "eachsender-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Today As String = Date.Today.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    Public ReadOnly LogDb As String = "log/C_2000-" & Date.Now.ToString("yyyyMM") & ".log"

    Public Sub New(Optional ByVal withLogDb As Boolean = True)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(IO.Path.Combine(Path, "db"))
        Directory.CreateDirectory(IO.Path.Combine(Path, "log"))
        For Each f As String In Directory.GetFiles(bin).Where(Function(n) n.EndsWith(".dll") OrElse n.EndsWith(".exe") OrElse n.EndsWith(".config"))
            File.Copy(f, IO.Path.Combine(Path, IO.Path.GetFileName(f)))
        Next
        Sql("db/C7ProDB.mdb", File.ReadAllText(IO.Path.Combine(bin, "db", "C7ProDB.sql")))
        Sql("db/C7ProMailDB.mdb", File.ReadAllText(IO.Path.Combine(bin, "db", "C7ProMailDB.sql")))
        If withLogDb Then CreateLogDb()
    End Sub

    ''' <summary>Makes this month's log database from the shipped schema.</summary>
    Public Sub CreateLogDb()
        Sql(LogDb, File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log", "LogData.sql")))
    End Sub

    ''' <summary>Runs SQL on an SQLite file of the folder with the sqlite3 shell; rows come back as a|b lines.</summary>
    Public Function Sql(ByVal db As String, ByVal text As String) As String
        Dim info As New ProcessStartInfo("sqlite3", """" & IO.Path.Combine(Path, db) & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True,
            .StandardOutputEncoding = Encoding.UTF8}
        Using p As Process = Process.Start(info)
            Using input As New StreamWriter(p.StandardInput.BaseStream, New UTF8Encoding(False))
                input.Write(text)
            End Using
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Replace(vbCr, "").TrimEnd(ControlChars.Lf)
        End Using
    End Function

    Public Function Rows(ByVal db As String, ByVal query As String) As String()
        Dim output As String = Sql(db, query)
        Return If(output = "", New String() {}, output.Split(ControlChars.Lf))
    End Function

    Public Sub Write(ByVal name As String, ByVal content As String)
        File.WriteAllText(IO.Path.Combine(Path, name), content, New UTF8Encoding(False))
    End Sub

    Public Function Exists(ByVal name As String) As Boolean
        Return File.Exists(IO.Path.Combine(Path, name))
    End Function

    ''' <summary>Text of a Shift_JIS file that EachSender writes, or "" when it is absent.</summary>
    Public Function ReadShiftJis(ByVal name As String) As String
        Dim full As String = IO.Path.Combine(Path, name)
        Return If(File.Exists(full), File.ReadAllText(full, Encoding.GetEncoding(932)), "")
    End Function

    ''' <summary>The day's EachSender log.</summary>
    Public Function DayLog() As String
        Return ReadShiftJis(Date.Now.ToString("yyyy_MM_dd") & "_EachSender.log")
    End Function

    ''' <summary>Starts EachSender.exe with Mono, as the calling program starts it.</summary>
    Public Function Start(ByVal ParamArray args() As String) As Process
        Dim info As New ProcessStartInfo("mono", "EachSender.exe " & String.Join(" ", args)) With {
            .UseShellExecute = False, .WorkingDirectory = Path}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        _run = Process.Start(info)
        Return _run
    End Function

    Private _run As Process

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A test that failed halfway leaves its run open; it must not cover the next test's windows.
        If _run IsNot Nothing AndAlso Not _run.HasExited Then _run.Kill()
        Try
            Directory.Delete(Path, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
