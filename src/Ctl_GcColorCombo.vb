' Ctl_GcColorCombo — 業務共通の InputMan コンボボックス。選択中の項目の Tag がコード。
' フォーカスのある間は背景を CtlDef.focusBackColor にする。
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Public Class Ctl_GcColorCombo
    Inherits GrapeCity.Win.Editors.GcComboBox

    Public Sub New(ByVal container As IContainer)
        MyBase.New()
        If container IsNot Nothing Then container.Add(Me)
        CtlDef.SetFocusBackColor(Me)
    End Sub

End Class
