' FRM_FK21_001 — days-off (休業日) reference dialog . Contract through FK21.m_SansyoInfo (reads ShowType,
' HIN_SYU_BNR, START_YMD, END_YMD, OFF_YMD_Lst; writes IsOkClicked, OFF_YMD_Lst, NISSU) (FK21.vb:86-92).
Option Strict On
Option Explicit On

Imports System

Public Class FRM_FK21_001
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Throw New NotImplementedException()
    End Sub

End Class
