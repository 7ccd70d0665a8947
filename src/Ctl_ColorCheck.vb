' Ctl_ColorCheck — 業務共通のチェックボックス。フォーカスのある間は背景を CtlDef.focusBackColor にする。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing

Public Class Ctl_ColorCheck
    Inherits System.Windows.Forms.CheckBox

    'フォーカスを受ける前の背景色
    Private m_colBack As Color

    Public Sub New()
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        m_colBack = Me.BackColor
        Me.BackColor = CtlDef.focusBackColor
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        Me.BackColor = m_colBack
        MyBase.OnLeave(e)
    End Sub

End Class
