' Ctl_ColorRadio — 業務共通のラジオボタン。フォーカスのある間は背景を CtlDef.focusBackColor にする。
Option Strict On
Option Explicit On

Public Class Ctl_ColorRadio
    Inherits System.Windows.Forms.RadioButton

    Public Sub New()
        ' Registers the focus-highlight handlers once for each instance.
        CtlDef.SetFocusBackColor(Me)
    End Sub

End Class
