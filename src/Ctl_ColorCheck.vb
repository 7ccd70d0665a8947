' Ctl_ColorCheck — application check box (colours on focus/disabled presumably) .
Option Strict On
Option Explicit On

Imports System

Public Class Ctl_ColorCheck
    Inherits System.Windows.Forms.CheckBox

    Public Sub New()
    End Sub

End Class
