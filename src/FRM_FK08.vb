' FRM_FK08 — unit-price picker dialog . Contract through FK08.m_FK08Info (reads rows/titles/rates, writes
' SelectedTnk and IsSelected); may set DialogResult = Abort in the constructor to refuse (FK08.vb:1208-1211).
Option Strict On
Option Explicit On

Imports System

Public Class FRM_FK08
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Throw New NotImplementedException()
    End Sub

End Class
