' Ctl_ColorRadio — application radio button .
Option Strict On
Option Explicit On

Imports System

Public Class Ctl_ColorRadio
    Inherits System.Windows.Forms.RadioButton

    Public Sub New()
    End Sub

End Class
