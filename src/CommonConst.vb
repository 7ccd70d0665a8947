' CommonConst — common status constants . "Imports MiteRio.CommonConst" (FRM_DL18_001.vb:3) and qualified uses
' CommonConst.STATUS_*.
Option Strict On
Option Explicit On

Imports System

Public Module CommonConst

    ''' <summary>Normal end (compared with helper results that return 0, CLS_D11_Uri.6.vb:124).</summary>
    Public Const STATUS_NORMAL_END As Integer = 0
    ''' <summary>Nothing to update / counter went up (CLS_D11_Uri.6.vb:37 doc "-100：更新対象データなし").</summary>
    Public Const STATUS_UPDATE_TARGET_NONE As Integer = -100
    ''' <summary>Counter (lock) error (CLS_D11_Uri.6.vb:36 doc "-150：ロックエラー").</summary>
    Public Const STATUS_UPDATE_CNTER_ERR As Integer = -150
    ''' <summary>Success, used unqualified in CLS_D11_Uri.5.vb:74 (Strict On, Integer). Home module guessed.</summary>
    Public Const C_NORMAL As Integer = 0
    ''' <summary>Success, used unqualified in CLS_D11_Uri.7.vb:76. Home module guessed.</summary>
    Public Const PUBCOM_NORMAL As Integer = 0

End Module
