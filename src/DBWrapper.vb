' Gives derived data classes one OLE DB connection, either opened here from a settings template
' for one of two database files or shared from a caller together with its transaction. SQL text
' runs through ExecuteScalar, ExecuteNonQuery and AdapterFill. Alternatively, ExecuteReader stores
' a reader that Read, the Get accessors and ReaderClose then work on, in that order. Every command
' attaches the stored transaction when one is set. Errors are logged through Logger and rethrown,
' except in ConnOpen and AllClose, which only log them.
Imports System.Data.OleDb
''' <summary>
''' Base for data classes over the Access databases. It holds one connection, an optional
''' transaction and one open reader. Callers finish with AllClose or Dispose, which release them
''' unless the connection was passed in by the caller.
''' </summary>
Public MustInherit Class DBWrapper
    Implements IDisposable

    Private disposedValue As Boolean        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Releases the connection, transaction and reader through AllClose; a second call does
        ' nothing.
        If Not Me.disposedValue Then
            If disposing Then
                AllClose()
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) no longer reaches AllClose.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " 変数定義 "
    Private _conn As OleDbConnection
    ''' <summary>
    ''' True only when the constructor opened the connection itself; AllClose checks it before
    ''' disposing the transaction and closing the connection.
    ''' </summary>
    Private _isNewConn As Boolean
    Private _oleDbTran As OleDbTransaction
    ''' <summary>
    ''' The single reader shared by ExecuteReader, Read, the Get accessors and ReaderClose; each
    ''' accessor reads the reader's current row.
    ''' </summary>
    Private _oleDbReader As OleDbDataReader
    Private _oleDbAdapter As OleDbDataAdapter

#End Region

#Region " コンストラクタ "
    ''' <summary>
    ''' With oleConn Nothing, a connection is opened according to isMailDB and owned by this
    ''' instance; otherwise the caller's connection is used and isMailDB is ignored. A passed
    ''' transaction is adopted in either case.
    ''' </summary>
    Protected Sub New(ByVal oleConn As OleDbConnection, Optional ByVal oleTran As OleDbTransaction = Nothing, Optional ByVal isMailDB As Boolean = False)
        If oleConn Is Nothing Then
            '自動でコネクションを開く
            ConnOpen(isMailDB)
            ' Set even if ConnOpen failed, in which case Conn stays Nothing.
            _isNewConn = True
        Else
            '親クラスで開かれているコネクションを引き継ぐ
            _conn = oleConn
            _isNewConn = False
        End If

        ' 渡ってきていれば引き継ぐ
        If oleTran IsNot Nothing Then
            _oleDbTran = oleTran
        End If
    End Sub

#End Region

#Region " プロパティ "

    '現在接続しているDBへのコネクション
    Protected ReadOnly Property Conn() As OleDbConnection
        Get
            Return _conn
        End Get
    End Property

    '現在のトランザクション
    Protected Property Transaction() As OleDbTransaction
        Set(ByVal transaction As OleDbTransaction)
            ' Lets a derived class attach or clear a transaction directly; each command picks up
            ' the current value on its next call.
            _oleDbTran = transaction
        End Set
        Get
            Return _oleDbTran
        End Get
    End Property

#End Region

#Region " トランザクション "
    ''' <summary>
    ''' トランザクション開始
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub BeginTransaction()
        ' Replaces the stored transaction. ExecuteScalar, ExecuteReader, ExecuteNonQuery and
        ' AdapterFill attach it from here on.
        _oleDbTran = _conn.BeginTransaction()
    End Sub

    ''' <summary>
    ''' ロールバック
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub RollBack()
        Try
            ' Does nothing when no transaction was begun or passed in. The reference stays set
            ' afterwards, and AllClose disposes it unless the caller passed the connection in.
            If Not _oleDbTran Is Nothing Then _oleDbTran.Rollback()
        Catch ex As Exception
            Logger.LogWrite("【RollBack】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' トランザクション終了
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Commit()
        Try
            ' Like RollBack, this does nothing without a transaction, and the committed object
            ' stays in the field until BeginTransaction or AllClose replaces it.
            If Not _oleDbTran Is Nothing Then _oleDbTran.Commit()
        Catch ex As Exception
            Logger.LogWrite("【Commit】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Sub

#End Region

#Region " DB読み込み "
    'OleDbDataReader.Readのラッパー
    Protected Function [Read]() As Boolean
        Try
            ' Requires a prior ExecuteReader with no ReaderClose since; returns False once the
            ' rows are exhausted.
            Return _oleDbReader.Read()
        Catch ex As Exception
            Logger.LogWrite("【Read】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Function

    'OleDbDataReader.Closeのラッパー
    Protected Sub ReaderClose()
        Try
            _oleDbReader.Close()
            ' Clearing the field keeps AllClose from closing this reader again.
            _oleDbReader = Nothing
        Catch ex As Exception
            Logger.LogWrite("【ReaderClose】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Sub

    'フィールドを取得する
    Protected Function GetField(ByVal i As Integer) As Object
        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = _oleDbReader.Item(i)

            'DBNULLチェック
            If IsDBNull(objReaderValue) Then
                Return Nothing
            End If

            Return objReaderValue

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'フィールドを取得する
    Protected Function GetIntegerField(ByVal i As Integer) As Integer
        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = GetField(i)
            If objReaderValue Is Nothing Then
                Return 0
            End If

            '数値だったら
            If IsNumeric(objReaderValue) Then
                Return CInt(objReaderValue)
            End If

            Return 0

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'フィールドを取得する
    Protected Function GetField(ByVal str As String) As Object
        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = _oleDbReader.Item(str)

            'DBNULLチェック
            If IsDBNull(objReaderValue) Then
                Return Nothing
            End If

            Return objReaderValue

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Longフィールドを取得する（数値フィールド等）
    Protected Function GetLongField(ByVal str As String) As Long
        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = GetField(str)
            If objReaderValue Is Nothing Then
                Return 0L
            End If

            '数値だったら
            If IsNumeric(objReaderValue) Then
                Return CLng(objReaderValue)
            End If

            Return 0L

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Intフィールドを取得する（数値フィールド等）
    Protected Function GetIntegerField(ByVal str As String) As Integer
        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = GetField(str)
            If objReaderValue Is Nothing Then
                Return 0
            End If

            '数値だったら
            If IsNumeric(objReaderValue) Then
                Return CInt(objReaderValue)
            End If

            Return 0

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Stringフィールド取得
    Protected Function GetStringField(ByVal str As String) As String
        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = GetField(str)
            ' NULL gives an empty string here, whereas GetStringDateField gives Nothing.
            If objReaderValue Is Nothing Then
                Return ""
            End If

            Return objReaderValue.ToString

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Dateフィールドを取得する
    Protected Function GetDateField(ByVal str As String) As Date

        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = GetField(str)
            If objReaderValue Is Nothing Then
                Return DateTime.MinValue
            End If

            ' IsDate also accepts date text; NULL and non-date values both give DateTime.MinValue
            ' and cannot be told apart.
            If IsDate(objReaderValue) Then
                Return CType(objReaderValue, Date)
            End If

            Return DateTime.MinValue

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'Dateフィールドを取得する
    Protected Function GetStringDateField(ByVal str As String, ByVal strFormat As String) As String

        Try

            'リーダーから一旦受け取る
            Dim objReaderValue As Object = GetField(str)
            If objReaderValue Is Nothing Then
                Return Nothing
            End If

            If IsDate(objReaderValue) Then
                ' strFormat follows Format's date patterns; NULL or non-date values return Nothing
                ' rather than an empty string.
                Return Format(CType(objReaderValue, Date), strFormat)
            End If

            Return Nothing

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region " DB SQL発行 "
    ''' <summary>
    ''' OleDbCommand.ExecuteScalar()のラッパー
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ExecuteScalar(ByVal sql As String) As Integer
        Dim ret As Integer = 0
        Try
            Using command As New OleDbCommand
                If _oleDbTran IsNot Nothing Then
                    command.Transaction = _oleDbTran
                End If
                command.Connection = _conn
                command.CommandText = sql
                ' The result is converted to Integer on assignment; NULL, as from MAX over no
                ' rows, leaves 0.
                Dim value As Object = command.ExecuteScalar()
                ' When the query yields no rows the value is Nothing, which also leaves 0; a
                ' non-numeric result throws on the conversion.
                If Not IsDBNull(value) Then ret = value

            End Using
            Return ret
        Catch ex As Exception
            Logger.LogWrite("【ExecuteScalar】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' OleDbCommand.ExecuteReader()のラッパー
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Sub ExecuteReader(ByVal sql As String)
        Try
            Using command As New OleDbCommand
                If _oleDbTran IsNot Nothing Then
                    command.Transaction = _oleDbTran
                End If
                command.Connection = _conn
                command.CommandText = sql
                ' The reader stays in the field for Read and the Get accessors; a reader already
                ' stored there is replaced, not closed.
                _oleDbReader = command.ExecuteReader()
            End Using
        Catch ex As Exception
            Logger.LogWrite("【ExecuteReader】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' OleDbDataAdapterのラッパー
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function AdapterFill(ByVal sql As String) As DataTable
        ' A fresh table is built on each call; on error the exception is rethrown, so no partial
        ' table is returned.
        Dim datatable As New DataTable
        Try
            Using oleDbComm As New OleDbCommand(sql, _conn)
                If _oleDbTran IsNot Nothing Then oleDbComm.Transaction = _oleDbTran
                Using adapter As New OleDbDataAdapter(oleDbComm)
                    Try
                        adapter.Fill(datatable)
                    Catch ex As Exception
                        Throw ex
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Logger.LogWrite("【AdapterFill】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
        Return datatable
    End Function

    ''' <summary>
    ''' OleDbDataAdapterのラッパー
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Sub AdapterFill(ByVal sql As String, ByRef datatable As DataTable)
        Try
            Using oleDbComm As New OleDbCommand(sql, _conn)
                If _oleDbTran IsNot Nothing Then oleDbComm.Transaction = _oleDbTran
                Using adapter As New OleDbDataAdapter(oleDbComm)
                    Try
                        ' Rows are added to the caller's table rather than a new one, so rows it
                        ' already holds remain.
                        adapter.Fill(datatable)
                    Catch ex As Exception
                        Throw ex
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Logger.LogWrite("【AdapterFill】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' OleDbCommand.ExecuteNonQuery()のラッパー
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Sub ExecuteNonQuery(ByVal sql As String)
        Try
            Using command As New OleDbCommand
                command.Connection = _conn
                If _oleDbTran IsNot Nothing Then
                    command.Transaction = _oleDbTran
                End If

                command.CommandText = sql
                ' The affected-row count is discarded.
                command.ExecuteNonQuery()

            End Using
        Catch ex As Exception
            Logger.LogWrite("【ExecuteNonQuery】" & ex.Message, Logger.MessageType.Err, ex)
            Throw ex
        End Try
    End Sub

#End Region

#Region " DB コネクション開閉 "
    ''' <summary>
    ''' コネクション確立; 外部呼び出し不可
    ''' </summary>
    ''' <param name="isMailDB">C7ProMailDB.mdbの場合はTrue、C7ProDB.mdbの場合False</param>
    ''' <remarks></remarks>
    Private Sub ConnOpen(ByVal isMailDB As Boolean)

        Dim dataSource As String
        Dim password As String
        Dim connTmp As String = ""
        Try

            If isMailDB Then
                ' isMailDB picks which of two data source names is joined to the application path.
                dataSource = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemDefine.MAIL_DATASOURCE
            Else
                dataSource = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemDefine.PROGRE_DATASOURCE
            End If

            password = "YOUR_DB_PASSWORD"

            '変更する場合は修正
            connTmp = My.Settings.OleDbConnection

            ' The settings template carries the @DataSource@ and @Password@ placeholders, and
            ' Replace fills every occurrence of each.
            connTmp = connTmp.Replace("@DataSource@", dataSource)
            connTmp = connTmp.Replace("@Password@", password)

            _conn = New OleDbConnection
            _conn.ConnectionString = connTmp
            _conn.Open()

        Catch ex As Exception
            ' The half-built connection is released and the error is only logged, not rethrown, so
            ' the constructor returns with Conn Nothing.
            ConnClose()
            Logger.LogWrite("【ConnOpen】" & ex.Message, Logger.MessageType.Err, ex)
        End Try

    End Sub

    ''' <summary>
    ''' ADOオブジェクトの開放
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub AllClose()
        Try

            ' The transaction and reader are released before the connection closes underneath
            ' them. A connection passed in by the caller, and its transaction, stay the caller's.
            If _isNewConn AndAlso Not _oleDbTran Is Nothing Then
                _oleDbTran.Dispose()
            End If

            If Not _oleDbReader Is Nothing Then
                _oleDbReader.Close()
            End If

            If Not _oleDbAdapter Is Nothing Then
                _oleDbAdapter.Dispose()
            End If

            ' Clearing the fields lets a second AllClose, such as Dispose after an explicit call,
            ' find nothing left to release.
            _oleDbTran = Nothing
            _oleDbReader = Nothing
            _oleDbAdapter = Nothing
            If _isNewConn Then ConnClose()
        Catch ex As Exception
            ' Release errors are logged but not rethrown, so Dispose callers do not see them.
            Logger.LogWrite("【AllClose】" & ex.Message, Logger.MessageType.Err, ex)
        End Try
    End Sub

    ''' <summary>
    ''' コネクション開放; 外部呼び出し不可
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConnClose()

        If Not _conn Is Nothing Then
            ' Close is skipped when the connection is already closed; clearing _conn afterwards
            ' makes a repeated ConnClose do nothing.
            If _conn.State <> ConnectionState.Closed Then
                _conn.Close()
            End If
            _conn.Dispose()
            _conn = Nothing
        End If

    End Sub

#End Region

End Class
