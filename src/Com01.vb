' Com01 — DB connection/transaction wrapper . Type of FK01.gcnnMain, of the WebReport connection gcnnWReport,
' of CLS_D11_Uri.m_Com01 and the argument of New CLS_D11_Uri(...) / New CLS_M23_Kaisyu(...).
Option Strict On
Option Explicit On

Imports System
Imports System.Data

Public Class Com01

    ''' <summary>Runs a SELECT and fills ds (table tableName, or the default table when ""); the table
    ''' must exist even with 0 rows. Returns Ok (rows), Inv (no rows), LockErr or another negative code.
    ''' Return type must be Com01Err (Strict On: FRM_FK26_SEIQ.vb:982, CLS_D11_Uri.3/5/6/13).</summary>
    Public Function ExecuteAdapter(ByVal sql As String, ByRef ds As DataSet, ByVal tableName As String) As Com01Def.Com01Err
        Throw New NotImplementedException()
    End Function

    ''' <summary>Runs a non-query on the open transaction; affected = rows affected. Returns Ok,
    ''' PrKeyErr (duplicate key), LockErr or another negative code. The count is Optional
    ''' (CLS_D11_Uri.13.vb:187, FK23Uri.vb:267).</summary>
    Public Function RunSql(ByVal sql As String, Optional ByRef affected As Integer = 0) As Com01Def.Com01Err
        Throw New NotImplementedException()
    End Function

    ''' <summary>ExecuteAdapter with parameters @p0, @p1, ... in array order (new SQL).</summary>
    Public Function ExecuteAdapter(ByVal sql As String, ByRef ds As DataSet, ByVal tableName As String, ByVal prms() As Object) As Com01Def.Com01Err
        Throw New NotImplementedException()
    End Function

    ''' <summary>RunSql with parameters @p0, @p1, ... in array order (new SQL).</summary>
    Public Function RunSql(ByVal sql As String, ByVal prms() As Object, Optional ByRef affected As Integer = 0) As Com01Def.Com01Err
        Throw New NotImplementedException()
    End Function

    ''' <summary>Starts a transaction; 0 = started (compared "&lt;&gt; 0", "&lt;&gt; C_NORMAL").</summary>
    Public Function BeginTrans() As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Commits the open transaction (result never checked).</summary>
    Public Sub Commit()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Rolls back the open transaction (result never checked).</summary>
    Public Sub RollBack()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Server date/time text used as the maintenance timestamp (FK23Uri.3.vb:463).</summary>
    Public Function GetSvrTime(ByVal flag As Boolean) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>Closes the connection (FRM_DL18_001.4.vb:431, on gcnnWReport).</summary>
    Public Sub Close()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Releases the connection (FRM_DL18_001.4.vb:437, on gcnnWReport).</summary>
    Public Sub Dispose()
        Throw New NotImplementedException()
    End Sub

End Class
