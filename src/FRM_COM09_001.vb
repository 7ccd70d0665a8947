' FRM_COM09_001 — modeless progress form with a Cancel button . Type of MDL_DL18_Main.m_frmSyori; also used by
' FK23Uri.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms

Public Class FRM_COM09_001
    Inherits System.Windows.Forms.Form

    ''' <summary>Shows the progress form over owner with one caption per stage. Called with a String()
    ''' (FK23Uri.vb:139, FRM_DL18_001.3.vb:84) and with a single String (FRM_DL18_001.4.vb:35).</summary>
    Public Sub New(ByVal owner As Form, ByVal flag As Boolean, ByVal ParamArray captions() As String)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Sets the bar maximum and positions (FRM_DL18_001.4.vb:36).</summary>
    Public Sub SetBarValue(ByVal maxValue As Integer, ByVal value1 As Integer, ByVal value2 As Integer)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Advances the bar of a stage by one (FRM_DL18_001.4.vb:235, FRM_FK26_SEIQ.vb:567).</summary>
    Public Sub CountUp(ByVal stageIndex As Integer)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Shows stage (caption index) at current/max (FK23Uri.vb:148).</summary>
    Public Sub ShowProgress(ByVal stage As Integer, ByVal current As Integer, ByVal maxValue As Integer)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>True once Cancel was clicked (callers pump Application.DoEvents).</summary>
    Public ReadOnly Property CancelClicked As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

End Class
