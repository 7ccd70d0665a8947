' FK04 — combo-box fillers . Module: called unqualified from FRM_DL18_001.2.vb (Strict On).
Option Strict On
Option Explicit On

Imports System

Public Module FK04

    ''' <summary>Fills an office combo (items' Tag = JIGYOU_CD) (FRM_DL18_001.2.vb:120). Result unused.</summary>
    Public Function FK04_SetCombo_Jigyou(ByVal flag As Boolean, ByRef errMsg As String, ByVal cbo As Ctl_GcColorCombo) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Selects the item whose code is code (FRM_DL18_001.2.vb:121 passes CObj(...) under Strict On,
    ''' so the first parameter must be Object). Result unused.</summary>
    Public Function FK04_GetComboSelectIndex(ByVal cbo As Object, ByVal code As String) As Integer
        Throw New NotImplementedException()
    End Function

End Module
