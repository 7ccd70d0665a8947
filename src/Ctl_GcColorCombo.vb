' Ctl_GcColorCombo — 業務共通の InputMan コンボボックス。選択中の項目の Tag がコード（FRM_DL18_001.aspx.vb:321）。
' フォーカスのある間は背景を CtlDef.focusBackColor にする。
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing

Public Class Ctl_GcColorCombo
    Inherits GrapeCity.Win.Editors.GcComboBox

    'フォーカスを受ける前の背景色
    Private m_colBack As Color

    Public Sub New(ByVal container As IContainer)
        MyBase.New()
        If container IsNot Nothing Then container.Add(Me)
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
