' Ctl_GcColorCombo — InputMan combo box of the application . Uses SelectedItem.Tag (the code) and Text
' (FRM_DL18_001.aspx.vb:88/321).
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Public Class Ctl_GcColorCombo
    Inherits GrapeCity.Win.Editors.GcComboBox

    Public Sub New(ByVal container As IContainer)
    End Sub

End Class
