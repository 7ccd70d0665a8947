' CommonConst — common status constants. "Imports MiteRio.CommonConst" and qualified uses
' CommonConst.STATUS_*.
Option Strict On
Option Explicit On

Imports System

Public Module CommonConst

    ''' <summary>Normal end (compared with helper results that return 0).</summary>
    Public Const STATUS_NORMAL_END As Integer = 0
    ''' <summary>Nothing to update / counter went up.</summary>
    Public Const STATUS_UPDATE_TARGET_NONE As Integer = -100
    ''' <summary>Counter (lock) error.</summary>
    Public Const STATUS_UPDATE_CNTER_ERR As Integer = -150
    ''' <summary>Success, used unqualified (Strict On, Integer).</summary>
    Public Const C_NORMAL As Integer = 0
    ''' <summary>Success, used unqualified.</summary>
    Public Const PUBCOM_NORMAL As Integer = 0

End Module
