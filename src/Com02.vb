' Com02 — printer and VB-Report helpers. Module: Com02_CheckWanPrinter is called unqualified.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing.Printing

''' <summary>
''' Printer selection and report-error display for the desktop client. Com02_CheckWanPrinter
''' compares a remembered printer name with the printers installed on the machine. When that printer
''' is gone, it picks a replacement and flags that the stored name must be rewritten.
''' Com02_JudgeVBReportError builds a message from a report error and shows it in a dialog.
''' </summary>
Public Module Com02

    ''' <summary>
    ''' 前回使用プリンタの確認：前回のプリンタがこの端末に登録されていればその名前を返す。
    ''' 登録されていなければ "" を返し、PO_PrinterNm に代わりの既定プリンタ（無ければ ""）を入れ、
    ''' PO_WrUp = True（前回値の書き換えが必要）とする。
    ''' </summary>
    Public Function Com02_CheckWanPrinter(ByVal PI_BeforePrinterNm As String, ByRef PO_PrinterNm As String, ByRef PO_WrUp As Boolean) As String
        Dim W_RTN As String = ""
        PO_PrinterNm = ""
        PO_WrUp = False
        Try
            ' A Nothing or blank previous name counts as not installed, so it always takes the
            ' replacement path with PO_WrUp = True.
            Dim W_BEFORE As String = If(PI_BeforePrinterNm, "").Trim
            Dim W_LIST As New List(Of String)
            For Each W_NM As String In PrinterSettings.InstalledPrinters
                W_LIST.Add(W_NM)
            Next

            ' 前回プリンタが登録済ならそのまま使う
            If W_BEFORE <> "" AndAlso W_LIST.Contains(W_BEFORE) Then
                W_RTN = W_BEFORE
                PO_PrinterNm = W_BEFORE
                Exit Try
            End If

            ' 代わり：プログラムが使っている既定プリンタ、無ければシステムの既定プリンタ、無ければ先頭
            PO_WrUp = True
            Dim W_DEF As String = FK01.gstrDefaultPrinterNm
            If W_DEF = "" OrElse Not W_LIST.Contains(W_DEF) Then
                ' Example: if the program default is 'A' but only 'B' and 'C' are installed and
                ' the system default is 'C', PO_PrinterNm becomes 'C'. If the system default is
                ' also missing, it becomes 'B', the first in the list.
                W_DEF = New PrinterSettings().PrinterName
            End If
            If W_DEF <> "" AndAlso W_LIST.Contains(W_DEF) Then
                PO_PrinterNm = W_DEF
            ElseIf W_LIST.Count > 0 Then
                PO_PrinterNm = W_LIST(0)
            End If
        Catch ex As Exception
            ' On any failure, such as printer enumeration throwing, the function returns "" with
            ' no printer; PO_WrUp keeps whatever was set before the failure.
            PO_PrinterNm = ""
        End Try
        Return W_RTN
    End Function

    ''' <summary>帳票（VB-Report）のエラーを画面に表示する。</summary>
    Public Sub Com02_JudgeVBReportError(ByVal PI_Report As AdvanceSoftware.VBReport.CellReport, ByVal e As AdvanceSoftware.VBReport.ReportErrorEventArgs)
        Dim W_MSG As String = "帳票の作成でエラーが発生しました。"
        If e IsNot Nothing AndAlso e.Message <> "" Then
            W_MSG &= vbCrLf & vbCrLf & e.Message
        End If
        If PI_Report IsNot Nothing AndAlso PI_Report.FileName <> "" Then
            W_MSG &= vbCrLf & "(" & PI_Report.FileName & ")"
        End If
        MessageBox.Show(W_MSG, "帳票", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

End Module
