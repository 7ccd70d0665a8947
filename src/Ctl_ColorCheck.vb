' Ctl_ColorCheck — 業務共通のチェックボックス。フォーカスのある間は背景を CtlDef.focusBackColor にする。
Option Strict On
Option Explicit On

Public Class Ctl_ColorCheck
    Inherits System.Windows.Forms.CheckBox

    Public Sub New()
        ' Registers the focus-highlight handlers once for each instance.
        CtlDef.SetFocusBackColor(Me)
    End Sub

End Class
