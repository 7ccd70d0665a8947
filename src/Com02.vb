' Com02 — printer and VB-Report helpers . Module: Com02_CheckWanPrinter is called unqualified
' (FRM_DL18_001.4.vb:469).
Option Strict On
Option Explicit On

Imports System

Public Module Com02

    ''' <summary>Validates the last-used printer: returns a usable printer name or "" (then printerNm holds
    ''' the fallback); wrUp is an output flag (FRM_DL18_001.4.vb:469).</summary>
    Public Function Com02_CheckWanPrinter(ByVal beforePrinterNm As String, ByRef printerNm As String, ByRef wrUp As Boolean) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>Handles a VB-Report error event (message/logging) (FRM_DL18_001.8.vb:390).</summary>
    Public Sub Com02_JudgeVBReportError(ByVal report As AdvanceSoftware.VBReport.CellReport, ByVal e As AdvanceSoftware.VBReport.ReportErrorEventArgs)
        Throw New NotImplementedException()
    End Sub

End Module
