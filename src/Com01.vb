' Com01 — データベース接続（FK01.gcnnMain、MDL_WebReport.gcnnWReport、CLS_D11_Uri.m_Com01 の型）。
' ADO.NET の基本クラス（DbProviderFactory、DbConnection、DbCommand、DbDataAdapter、DbTransaction）の上に書き、
' プロバイダー名と接続文字列は App.config の <connectionStrings>（既定は "Main"）から取る。
' 本来の SQL Server では providerName に System.Data.SqlClient を書けばそのまま動く。
Option Strict On
Option Explicit On

Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.Common

Public Class Com01
    Implements IDisposable

    ''' <summary>既定の接続（App.config の connectionStrings の名前）</summary>
    Public Const C_MAIN_DB As String = "Main"
    ''' <summary>ロック待ちの上限（ミリ秒）。過ぎれば LockErr を返す。</summary>
    Private Const C_LOCK_TIMEOUT As Integer = 3000
    ''' <summary>ExecuteAdapter で表名が "" のときの表名（DbDataAdapter.Fill の既定）</summary>
    Private Const C_DEFAULT_TABLE As String = "Table"

    ''' <summary>
    ''' Kept so ExecuteAdapter can create a data adapter from the same provider as the connection.
    ''' </summary>
    Private m_Factory As DbProviderFactory
    Private m_Cnn As DbConnection
    ''' <summary>
    ''' Nothing when no transaction is open; MakeCommand assigns it to every command, so statements
    ''' run inside it while it is set.
    ''' </summary>
    Private m_Tran As DbTransaction

    ''' <summary>App.config の "Main" に接続する。</summary>
    Public Sub New()
        Me.New(C_MAIN_DB)
    End Sub

    ''' <summary>App.config の connectionStrings の PI_DbName に接続する（接続できなければ例外）。</summary>
    Public Sub New(ByVal PI_DbName As String)
        Dim w_Cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(PI_DbName)
        If w_Cs Is Nothing Then
            Throw New ConfigurationErrorsException("App.config に接続文字列 [" & PI_DbName & "] がありません。")
        End If
        ' GetFactory throws if the provider name is not registered, and a failed Open also throws;
        ' either exception leaves the constructor unhandled.
        m_Factory = DbProviderFactories.GetFactory(w_Cs.ProviderName)
        m_Cnn = m_Factory.CreateConnection()
        m_Cnn.ConnectionString = w_Cs.ConnectionString
        m_Cnn.Open()
        'ロック待ちを短く切り上げる
        Using w_Cmd As DbCommand = m_Cnn.CreateCommand()
            ' Sent once per connection, it stays in effect for the session, so every later command
            ' on this connection gives up waiting for locks after that time.
            w_Cmd.CommandText = "SET LOCK_TIMEOUT " & C_LOCK_TIMEOUT.ToString()
            w_Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>SELECT を実行し ds の表 tableName（"" なら既定の表）に入れる。0 件でも表は作る。
    ''' 戻り値：Ok（1 件以上）、Inv（0 件）、LockErr、Err。</summary>
    Public Function ExecuteAdapter(ByVal sql As String, ByRef ds As DataSet, ByVal tableName As String) As Com01Def.Com01Err
        Return ExecuteAdapter(sql, ds, tableName, Nothing)
    End Function

    ''' <summary>値を @p0, @p1 … の順に prms から渡す ExecuteAdapter。</summary>
    Public Function ExecuteAdapter(ByVal sql As String, ByRef ds As DataSet, ByVal tableName As String, ByVal prms() As Object) As Com01Def.Com01Err
        Try
            ' ds is ByRef, so a caller that passes Nothing receives the new DataSet.
            If ds Is Nothing Then ds = New DataSet()
            Dim w_TblNm As String = If(String.IsNullOrEmpty(tableName), C_DEFAULT_TABLE, tableName)
            Dim w_Cnt As Integer
            Using w_Cmd As DbCommand = MakeCommand(sql, prms), w_Da As DbDataAdapter = m_Factory.CreateDataAdapter()
                w_Da.SelectCommand = w_Cmd
                ' Fill returns the number of rows added, and that count alone decides between Ok
                ' and Inv.
                w_Cnt = w_Da.Fill(ds, w_TblNm)
            End Using
            ' Makes sure the named table exists even when Fill created none, so callers can read
            ' Tables(w_TblNm) after an Inv result.
            If Not ds.Tables.Contains(w_TblNm) Then ds.Tables.Add(w_TblNm)
            Return If(w_Cnt = 0, Com01Def.Com01Err.Inv, Com01Def.Com01Err.Ok)
        Catch ex As Exception
            Return ToErr(ex)
        End Try
    End Function

    ''' <summary>更新系の文を実行する（トランザクション中ならその中で）。affected = 影響した行数。
    ''' 戻り値：Ok、PrKeyErr（主キー重複）、LockErr、Err。</summary>
    Public Function RunSql(ByVal sql As String, Optional ByRef affected As Integer = 0) As Com01Def.Com01Err
        Return RunSql(sql, Nothing, affected)
    End Function

    ''' <summary>値を @p0, @p1 … の順に prms から渡す RunSql。</summary>
    Public Function RunSql(ByVal sql As String, ByVal prms() As Object, Optional ByRef affected As Integer = 0) As Com01Def.Com01Err
        ' Reset first so that a failed statement reports 0 affected rows through the ByRef
        ' argument.
        affected = 0
        Try
            Using w_Cmd As DbCommand = MakeCommand(sql, prms)
                affected = w_Cmd.ExecuteNonQuery()
            End Using
            Return Com01Def.Com01Err.Ok
        Catch ex As Exception
            Return ToErr(ex)
        End Try
    End Function

    ''' <summary>トランザクションを始める。0 = 開始、-255 = 失敗（既に開始中を含む）。</summary>
    Public Function BeginTrans() As Integer
        ' A second BeginTrans without an intervening Commit or RollBack fails instead of nesting;
        ' the caller gets -255.
        If m_Tran IsNot Nothing Then Return Com01Def.Com01Err.Err
        Try
            m_Tran = m_Cnn.BeginTransaction()
            Return Com01Def.Com01Err.Ok
        Catch ex As Exception
            m_Tran = Nothing
            Return ToErr(ex)
        End Try
    End Function

    ''' <summary>トランザクションを確定する。</summary>
    Public Sub Commit()
        If m_Tran Is Nothing Then Exit Sub
        Try
            m_Tran.Commit()
        Finally
            ' If Commit throws, the exception reaches the caller, but m_Tran is still disposed and
            ' cleared here, so a later BeginTrans can start.
            m_Tran.Dispose()
            m_Tran = Nothing
        End Try
    End Sub

    ''' <summary>トランザクションを取り消す（Finally から呼ばれるので例外は出さない）。</summary>
    Public Sub RollBack()
        If m_Tran Is Nothing Then Exit Sub
        Try
            m_Tran.Rollback()
        Catch ex As Exception
            '接続が切れていればサーバー側で取り消されている
        Finally
            m_Tran.Dispose()
            m_Tran = Nothing
        End Try
    End Sub

    ''' <summary>サーバーの現在日時 "yyyy/MM/dd HH:mm:ss"（PI_Milli = True なら ".fff" まで）。更新日時の列に書く値。</summary>
    Public Function GetSvrTime(ByVal PI_Milli As Boolean) As String
        ' Takes the time from the database server rather than the client, and runs inside the open
        ' transaction if there is one.
        Using w_Cmd As DbCommand = MakeCommand("SELECT GETDATE()", Nothing)
            Dim w_Now As DateTime = Convert.ToDateTime(w_Cmd.ExecuteScalar())
            ' The invariant format info keeps '/' and ':' literal; under a culture with other
            ' separators they would otherwise be replaced.
            Return w_Now.ToString(If(PI_Milli, "yyyy/MM/dd HH:mm:ss.fff", "yyyy/MM/dd HH:mm:ss"),
                                  System.Globalization.DateTimeFormatInfo.InvariantInfo)
        End Using
    End Function

    ''' <summary>接続を閉じる（開いたトランザクションは取り消す）。</summary>
    Public Sub Close()
        RollBack()
        ' Only closes; the connection object stays allocated until Dispose.
        If m_Cnn IsNot Nothing Then m_Cnn.Close()
    End Sub

    ''' <summary>接続を閉じて解放する。</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' m_Cnn is cleared at the end of Dispose, so a second Dispose returns here and does
        ' nothing.
        If m_Cnn Is Nothing Then Exit Sub
        Close()
        m_Cnn.Dispose()
        m_Cnn = Nothing
    End Sub

    ' 開いているトランザクションの中で実行するコマンド。値は @p0, @p1 … の順
    Private Function MakeCommand(ByVal PI_Sql As String, ByVal PI_Prms() As Object) As DbCommand
        Dim w_Cmd As DbCommand = m_Cnn.CreateCommand()
        w_Cmd.CommandText = PI_Sql
        w_Cmd.Transaction = m_Tran
        If PI_Prms IsNot Nothing Then
            For i As Integer = 0 To PI_Prms.Length - 1
                Dim w_P As DbParameter = w_Cmd.CreateParameter()
                w_P.ParameterName = "@p" & i.ToString()
                ' A Nothing element is sent as DBNull: prms {"01", Nothing} binds @p0 to '01' and
                ' @p1 to NULL.
                w_P.Value = If(PI_Prms(i), DBNull.Value)
                w_Cmd.Parameters.Add(w_P)
            Next
        End If
        Return w_Cmd
    End Function

    ' 例外をエラーコードにする。番号はプロバイダーの例外の Number（SqlException.Number と同じ番号）を遅延束縛で読む：
    ' 1222 ロック待ち時間切れ・1205 デッドロック → LockErr、2627/2601 キー重複 → PrKeyErr、その他 → Err
    Private Shared Function ToErr(ByVal PI_Ex As Exception) As Com01Def.Com01Err
        ' Walks the InnerException chain until it finds an exception with an Integer Number
        ' property. The first such Number decides the result, and one that matches none of the
        ' listed codes ends the search with Err.
        Dim w_Ex As Exception = PI_Ex
        While w_Ex IsNot Nothing
            Dim w_Prop As Reflection.PropertyInfo = w_Ex.GetType().GetProperty("Number")
            If w_Prop IsNot Nothing AndAlso w_Prop.PropertyType Is GetType(Integer) Then
                Select Case CInt(w_Prop.GetValue(w_Ex, Nothing))
                    Case 1222, 1205 : Return Com01Def.Com01Err.LockErr
                    Case 2627, 2601 : Return Com01Def.Com01Err.PrKeyErr
                End Select
                Exit While
            End If
            w_Ex = w_Ex.InnerException
        End While
        Return Com01Def.Com01Err.Err
    End Function

End Class
