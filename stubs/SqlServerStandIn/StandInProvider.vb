' 代替（stand-in）：SQL Server の ADO.NET プロバイダー（System.Data.SqlClient）の代わり。
' App.config の <system.data><DbProviderFactories> に invariant "SqlServerStandIn" で登録し、DbProviderFactories から使う。
' 文はすべて Npgsql で PostgreSQL 15 に渡す（T-SQL の書き換えは StandInSql.vb、関数・演算子は standin.sql）。
' SQL Server と同じく、トランザクション中の文がエラーになってもトランザクションは続く（文ごとに SAVEPOINT）。
' エラーは StandInException（SqlException と同じく Number を持つ）で返す。
Imports Npgsql
Imports NpgsqlTypes

''' <summary>プロバイダーの入口（DbProviderFactories が Instance を読む）。</summary>
Public NotInheritable Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory()

    Private Sub New()
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New StandInParameter()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter()
    End Function

End Class

''' <summary>接続。接続文字列は Npgsql の形（Host=127.0.0.1;Database=…）。</summary>
Public Class StandInConnection
    Inherits DbConnection

    Friend ReadOnly m_Inner As New NpgsqlConnection()
    Friend m_Tran As StandInTransaction

    Public Overrides Property ConnectionString As String
        Get
            Return m_Inner.ConnectionString
        End Get
        Set(value As String)
            m_Inner.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return m_Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return m_Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return m_Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return m_Inner.State
        End Get
    End Property

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return StandInFactory.Instance
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        m_Inner.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Open()
        Try
            m_Inner.Open()
        Catch ex As NpgsqlException
            Throw New StandInException(ex)
        End Try
    End Sub

    Public Overrides Sub Close()
        m_Tran = Nothing
        m_Inner.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        If m_Tran IsNot Nothing Then Throw New InvalidOperationException("トランザクションは既に開始されています。")
        Try
            m_Tran = New StandInTransaction(Me, m_Inner.BeginTransaction(
                If(isolationLevel = IsolationLevel.Unspecified, IsolationLevel.ReadCommitted, isolationLevel)))
        Catch ex As NpgsqlException
            Throw New StandInException(ex)
        End Try
        Return m_Tran
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            m_Tran = Nothing
            m_Inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>トランザクション。</summary>
Public Class StandInTransaction
    Inherits DbTransaction

    Private ReadOnly m_Conn As StandInConnection
    Friend ReadOnly m_Inner As NpgsqlTransaction

    Friend Sub New(conn As StandInConnection, inner As NpgsqlTransaction)
        m_Conn = conn
        m_Inner = inner
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return m_Conn
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return m_Inner.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        Try
            m_Inner.Commit()
        Catch ex As NpgsqlException
            Throw New StandInException(ex)
        Finally
            If m_Conn.m_Tran Is Me Then m_Conn.m_Tran = Nothing
        End Try
    End Sub

    Public Overrides Sub Rollback()
        Try
            m_Inner.Rollback()
        Catch ex As NpgsqlException
            Throw New StandInException(ex)
        Finally
            If m_Conn.m_Tran Is Me Then m_Conn.m_Tran = Nothing
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If m_Conn.m_Tran Is Me Then m_Conn.m_Tran = Nothing
            m_Inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>コマンド。文を書き換えて PostgreSQL に渡す。結果の表は読み切ってから返す。</summary>
Public Class StandInCommand
    Inherits DbCommand

    Private Const C_SAVEPOINT As String = "standin_sp"
    Private m_Conn As StandInConnection
    Private m_Tran As StandInTransaction
    Private ReadOnly m_Params As New StandInParameterCollection()

    Public Overrides Property CommandText As String = ""
    Public Overrides Property CommandTimeout As Integer = 30
    ''' <summary>
    ''' Only text is ever sent: CommandType is stored but never read, so StoredProcedure does not
    ''' call a procedure by name as SqlCommand does.
    ''' </summary>
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return m_Conn
        End Get
        Set(value As DbConnection)
            m_Conn = DirectCast(value, StandInConnection)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return m_Tran
        End Get
        Set(value As DbTransaction)
            m_Tran = DirectCast(value, StandInTransaction)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return m_Params
        End Get
    End Property

    ''' <summary>
    ''' Does nothing here; SqlCommand.Cancel tries to stop the running command on the server.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    ''' <summary>
    ''' Does nothing here; SqlCommand.Prepare prepares the command on the server.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New StandInParameter()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Run(Function(c) c.ExecuteNonQuery())
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Run(Function(c) c.ExecuteScalar())
    End Function

    ''' <summary>
    ''' behavior is ignored and every result is read into memory first, unlike SqlCommand, which
    ''' streams rows and honours flags such as CloseConnection.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim w_Ds As DataSet = Run(AddressOf ReadAll)
        If w_Ds.Tables.Count = 0 Then Return New DataTableReader(New DataTable())
        Return w_Ds.CreateDataReader()
    End Function

    ' 結果の表をすべて読む（同じ列名が重なれば SQL Server の Fill と同じく 名前1, 名前2 … とする）
    Private Shared Function ReadAll(cmd As NpgsqlCommand) As DataSet
        Dim w_Ds As New DataSet()
        Using w_Rd As NpgsqlDataReader = cmd.ExecuteReader()
            Do
                If w_Rd.FieldCount > 0 Then
                    Dim w_Dt As New DataTable("Table" & If(w_Ds.Tables.Count = 0, "", w_Ds.Tables.Count.ToString()))
                    For i As Integer = 0 To w_Rd.FieldCount - 1
                        Dim w_Nm As String = w_Rd.GetName(i)
                        Dim w_Try As String = w_Nm
                        Dim n As Integer = 1
                        While w_Dt.Columns.Contains(w_Try)
                            w_Try = w_Nm & n.ToString()
                            n += 1
                        End While
                        w_Dt.Columns.Add(w_Try, w_Rd.GetFieldType(i))
                    Next
                    Dim w_Vals(w_Rd.FieldCount - 1) As Object
                    w_Dt.BeginLoadData()
                    While w_Rd.Read()
                        w_Rd.GetValues(w_Vals)
                        w_Dt.Rows.Add(w_Vals)
                    End While
                    w_Dt.EndLoadData()
                    w_Ds.Tables.Add(w_Dt)
                End If
            Loop While w_Rd.NextResult()
        End Using
        Return w_Ds
    End Function

    ' トランザクション中は SAVEPOINT の中で実行し、エラーならそこまで戻す（トランザクションは続く）
    Private Function Run(Of T)(PI_Exec As Func(Of NpgsqlCommand, T)) As T
        If m_Conn Is Nothing Then Throw New InvalidOperationException("Connection が設定されていません。")
        ' Uses the connection's open transaction whatever the command's Transaction holds;
        ' SqlCommand instead throws when a connection with a pending local transaction runs a
        ' command whose Transaction is not set.
        Dim w_Tran As StandInTransaction = m_Conn.m_Tran
        Using w_Cmd As New NpgsqlCommand(StandInSql.Translate(CommandText), m_Conn.m_Inner)
            w_Cmd.CommandTimeout = CommandTimeout
            For Each w_P As StandInParameter In m_Params
                w_Cmd.Parameters.Add(w_P.ToNpgsql())
            Next
            Try
                If w_Tran IsNot Nothing Then w_Tran.m_Inner.Save(C_SAVEPOINT)
                Dim w_Ret As T = PI_Exec(w_Cmd)
                If w_Tran IsNot Nothing Then w_Tran.m_Inner.Release(C_SAVEPOINT)
                Return w_Ret
            Catch ex As NpgsqlException
                If w_Tran IsNot Nothing AndAlso m_Conn.m_Inner.State = ConnectionState.Open Then
                    w_Tran.m_Inner.Rollback(C_SAVEPOINT)
                    w_Tran.m_Inner.Release(C_SAVEPOINT)
                End If
                Throw New StandInException(ex)
            End Try
        End Using
    End Function

End Class

''' <summary>パラメーター（@p0 など）。文字列は型を決めずに渡し、SQL のリテラルと同じく使う側の型に合わせる。</summary>
Public Class StandInParameter
    Inherits DbParameter

    Public Overrides Property DbType As DbType = DbType.Object
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        DbType = DbType.Object
    End Sub

    ''' <summary>
    ''' Only the name and value are passed on: DbType, Size and Direction are ignored, so output
    ''' parameters get no value back, unlike SqlParameter.
    ''' </summary>
    Friend Function ToNpgsql() As NpgsqlParameter
        Dim w_Val As Object = If(Value, DBNull.Value)
        Dim w_P As New NpgsqlParameter(ParameterName.TrimStart("@"c, ":"c), w_Val)
        If TypeOf w_Val Is String OrElse TypeOf w_Val Is Char OrElse TypeOf w_Val Is DBNull Then
            w_P.NpgsqlDbType = NpgsqlDbType.Unknown
            If TypeOf w_Val Is Char Then w_P.Value = w_Val.ToString()
        End If
        Return w_P
    End Function

End Class

''' <summary>パラメーターの集まり。</summary>
Public Class StandInParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly m_List As New List(Of StandInParameter)()

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return m_List.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return m_List
        End Get
    End Property

    Public Overrides ReadOnly Property IsFixedSize As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsSynchronized As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function Add(value As Object) As Integer
        m_List.Add(DirectCast(value, StandInParameter))
        Return m_List.Count - 1
    End Function

    Public Overrides Sub AddRange(values As Array)
        For Each w_V As Object In values
            Add(w_V)
        Next
    End Sub

    Public Overrides Sub Clear()
        m_List.Clear()
    End Sub

    Public Overrides Function Contains(value As Object) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(array As Array, index As Integer)
        DirectCast(m_List, System.Collections.ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        Return m_List.GetEnumerator()
    End Function

    Public Overrides Function IndexOf(value As Object) As Integer
        Return m_List.IndexOf(TryCast(value, StandInParameter))
    End Function

    Public Overrides Function IndexOf(parameterName As String) As Integer
        Return m_List.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(index As Integer, value As Object)
        m_List.Insert(index, DirectCast(value, StandInParameter))
    End Sub

    Public Overrides Sub Remove(value As Object)
        m_List.Remove(DirectCast(value, StandInParameter))
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        m_List.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(parameterName As String)
        m_List.RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return m_List(index)
    End Function

    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Return m_List(IndexOf(parameterName))
    End Function

    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        m_List(index) = DirectCast(value, StandInParameter)
    End Sub

    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        m_List(IndexOf(parameterName)) = DirectCast(value, StandInParameter)
    End Sub

End Class

''' <summary>データアダプター（Fill は DbDataAdapter のまま）。</summary>
Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class

''' <summary>エラー。Number は SqlException.Number と同じ番号（1222 ロック待ち時間切れ、1205 デッドロック、
''' 2627 主キー重複、-2 時間切れ、その他 50000）。</summary>
Public Class StandInException
    Inherits DbException

    Public ReadOnly Property Number As Integer
    Public ReadOnly Property SqlState As String

    Friend Sub New(inner As NpgsqlException)
        MyBase.New(inner.Message, inner)
        Dim w_Pg As PostgresException = TryCast(inner, PostgresException)
        SqlState = If(w_Pg Is Nothing, "", w_Pg.SqlState)
        Select Case SqlState
            Case "55P03" : Number = 1222    ' lock_not_available（lock_timeout）
            Case "40P01" : Number = 1205    ' deadlock_detected
            Case "23505" : Number = 2627    ' unique_violation
            Case "57014" : Number = -2      ' query_canceled（CommandTimeout）
            ' All other errors get 50000, where SqlException.Number carries the server's own error
            ' number.
            Case Else : Number = 50000
        End Select
    End Sub

End Class
