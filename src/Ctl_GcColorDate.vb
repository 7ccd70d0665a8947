' Ctl_GcColorDate — InputMan date box of the application . Text is set as "yyyyMMdd" or from the ini and read
' back with .Replace("/", "") (FRM_DL18_001.aspx.vb:301).
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Public Class Ctl_GcColorDate
    Inherits GrapeCity.Win.Editors.GcDate

    Public Sub New(ByVal container As IContainer)
    End Sub

    ''' <summary>Action on an invalid entry (Designer: Revert).</summary>
    Public Property orgInvalidValueAction As GrapeCity.Win.Editors.ValueProcessOption
    ''' <summary>Upper limit as text ("9999/12/31").</summary>
    Public Property orgMaxValue As String
    ''' <summary>Lower limit as text ("0001/01/01").</summary>
    Public Property orgMinValue As String

End Class
