' Com01Def — Com01（データベース接続）の結果コード。Com01Err と C_* 定数は
' 修飾なしに使われるので Module にする。
Option Strict On
Option Explicit On

Imports System

Public Module Com01Def

    ''' <summary>Result of Com01.ExecuteAdapter/RunSql. Success must be exactly 0
    ''' (callers use "Case 0" or test "&lt;&gt; 0"); the six success names
    ''' are aliases used by different files.</summary>
    Public Enum Com01Err
        Ok = 0
        OK_Renamed = 0  ' VB6-upgrade alias
        Sucess = 0
        Success = 0
        Suc = 0
        Normal = 0
        Inv = 15        ' no row. Must be > 0: readers treat "< 0" as failure
        LockErr = -150  ' lock timeout/deadlock. Must be < 0
        PrKeyErr = -100 ' duplicate key. Must be < 0
        Err = -255      ' その他のエラー
    End Enum

    ''' <summary>Success code.</summary>
    Public Const C_RTN_NORMAL As Integer = 0
    ''' <summary>Counter conflict.</summary>
    Public Const C_ERR_CONFLICT As Integer = -100
    ''' <summary>Row not found.</summary>
    Public Const C_ERR_NOTFOUND As Integer = -150

End Module
