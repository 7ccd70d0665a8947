' Com01Def — Com01（データベース接続）の結果コード。Com01Err は CLS_D11_Uri.14.vb:34 で、C_* 定数は
' CLS_D11_Uri.8.vb で修飾なしに使われるので Module にする。
Option Strict On
Option Explicit On

Imports System

Public Module Com01Def

    ''' <summary>Result of Com01.ExecuteAdapter/RunSql. Success must be exactly 0
    ''' (CLS_D11_Uri.17.vb uses "Case 0"; CLS_D11_Uri.vb:112 tests "&lt;&gt; 0"); the six success names
    ''' are aliases used by different files.</summary>
    Public Enum Com01Err
        Ok = 0
        OK_Renamed = 0  ' VB6-upgrade alias (CLS_D11_Uri.11.vb:63)
        Sucess = 0      ' alias (sic) (CLS_D11_Uri.10.vb:68)
        Success = 0     ' alias (CLS_D11_Uri.12.vb:152)
        Suc = 0         ' alias (CLS_D11_Uri.18.vb:53)
        Normal = 0      ' alias (CLS_D11_Uri.14.vb:167, FK23Uri.7.vb:69)
        Inv = 15        ' no row. Must be > 0: readers treat "< 0" as failure (MDL_FK26_SEIQ.vb, CLS_D11_Uri.9.vb:652); 15 GUESS (codebase "no data" = 15)
        LockErr = -150  ' lock timeout/deadlock. Must be < 0 (CLS_D11_Uri.9.vb:652); -150 GUESS
        PrKeyErr = -100 ' duplicate key. Must be < 0; -100 GUESS
        Err = -255      ' その他のエラー（コードベースの内部エラー -255）
    End Enum

    ''' <summary>Success code (CLS_D11_Uri.8.vb:92, unqualified). Home module guessed.</summary>
    Public Const C_RTN_NORMAL As Integer = 0
    ''' <summary>Counter conflict (CLS_D11_Uri.8.vb:93); value from the Lock_* doc at CLS_D11_Uri.8.vb:527-529.</summary>
    Public Const C_ERR_CONFLICT As Integer = -100
    ''' <summary>Row not found (CLS_D11_Uri.8.vb:582); value from the Lock_* doc at CLS_D11_Uri.8.vb:527-529.</summary>
    Public Const C_ERR_NOTFOUND As Integer = -150

End Module
