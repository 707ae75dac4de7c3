' STAND-IN: replaces System.Data.OleDb and the Access/Jet databases it reaches, which Mono does not
' implement (every OleDb class throws there). EachSender compiles this file into itself where
' $(OS) is not Windows_NT; a class declared in the project's own source is taken before
' System.Data's. Each database is an SQLite file at the path the connection string names, reached
' through Mono.Data.Sqlite; the Access SQL that EachSender sends is turned into SQLite SQL.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        LongVarWChar = 203
    End Enum

    Public Class OleDbConnection
        Implements IDisposable

        Friend Inner As SqliteConnection

        Public Property ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Inner Is Nothing Then Return ConnectionState.Closed
                Return Inner.State
            End Get
        End Property

        ''' <summary>Opens the SQLite file named by Data Source; a missing file fails, as with Jet.</summary>
        Public Sub Open()
            Dim m As Match = Regex.Match(ConnectionString, "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase)
            Dim path As String = m.Groups(1).Value.Trim().Replace("\"c, "/"c)
            ' A missing file throws FileNotFoundException in this stub, where System.Data.OleDb
            ' with the Jet provider throws OleDbException.
            If Not m.Success OrElse Not File.Exists(path) Then
                Throw New FileNotFoundException("Database file not found: " & path, path)
            End If
            Inner = New SqliteConnection("Data Source=" & path & ";Default Timeout=30")
            Inner.Open()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Inner.BeginTransaction())
        End Function

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub
    End Class

    Public Class OleDbTransaction
        Implements IDisposable

        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal inner As SqliteTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property Value As Object
    End Class

    ''' <summary>Parameters bind to the ? placeholders by position; their names are not used.</summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.Value = value}
            Items.Add(p)
            Return p
        End Function

        ''' <summary>
        ''' The type is ignored in this stub, while the real collection gives the new parameter that
        ''' OleDbType.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal type As OleDbType) As OleDbParameter
            Return AddWithValue(name, Nothing)
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String = ""
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection)
            CommandText = sql
            Connection = conn
        End Sub

        ''' <summary>Access SQL to SQLite: #date# literals become text, @@IDENTITY the last rowid.</summary>
        Friend Shared Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "'(?:[^']|'')*'|#([^#']*)#",
                                Function(m) If(m.Groups(1).Success, "'" & m.Groups(1).Value & "'", m.Value))
            Return Regex.Replace(sql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
        End Function

        Friend Function ToSqliteCommand() As SqliteCommand
            Dim cmd As SqliteCommand = Connection.Inner.CreateCommand()
            cmd.CommandText = ToSqlite(CommandText)
            If Transaction IsNot Nothing Then cmd.Transaction = Transaction.Inner
            For Each p As OleDbParameter In Parameters.Items
                Dim sp As New SqliteParameter()
                sp.Value = If(p.Value, DBNull.Value)
                cmd.Parameters.Add(sp)
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqliteCommand()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = ToSqliteCommand()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ToSqliteCommand().ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _inner As SqliteDataReader

        Friend Sub New(ByVal inner As SqliteDataReader)
            _inner = inner
        End Sub

        Public Function Read() As Boolean
            Return _inner.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return _inner.GetValue(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _inner.GetValue(_inner.GetOrdinal(name))
            End Get
        End Property

        Public Sub Close()
            _inner.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly _command As OleDbCommand

        Public Sub New(ByVal command As OleDbCommand)
            _command = command
        End Sub

        ''' <summary>
        ''' The command is built from the SQLite connection that Open makes, so Fill fails on a
        ''' connection that was never opened. The real OleDbDataAdapter opens a closed connection
        ''' itself.
        ''' </summary>
        Public Function Fill(ByVal table As DataTable) As Integer
            Using cmd As SqliteCommand = _command.ToSqliteCommand()
                Using adapter As New SqliteDataAdapter(cmd)
                    Return adapter.Fill(table)
                End Using
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
