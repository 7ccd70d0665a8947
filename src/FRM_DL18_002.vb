' FRM_DL18_002 — DL18 "詳細設定" (print options) dialog . Shown with ShowDialog(Me); OK re-runs the search
' (FRM_DL18_001.aspx.vb:17-23). Presumably edits MDL_DL18_Main.m_Joken and calls MDL_DL18_001.WriteUnyo_Kyoyu
' (never called in src).
Option Strict On
Option Explicit On

Imports System

Public Class FRM_DL18_002
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Throw New NotImplementedException()
    End Sub

End Class
