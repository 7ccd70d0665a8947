' FRM_COM01_Preview — 帳票（VB-Report）文書の印刷プレビューと直接印刷。
' 文書は System.Drawing.Printing.PrintDocument（AdvanceSoftware.VBReport.Document）で、PrintPreviewControl に描き、
' 指定のプリンタへ System.Drawing.Printing で印刷する。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing.Printing

''' <summary>
''' Holds one document for both preview and direct printing. The constructor fixes the printer name,
''' and SetDocument supplies what is drawn and printed.
''' </summary>
Public Class FRM_COM01_Preview
    Inherits System.Windows.Forms.Form

    Private m_docNm As String
    Private m_printerNm As String
    Private m_document As AdvanceSoftware.VBReport.Document

    Private WithEvents pnlTop As Panel
    Private WithEvents btnPrint As Button
    Private WithEvents btnClose As Button
    Private WithEvents lblPrinter As Label
    Private WithEvents ppcMain As PrintPreviewControl

    ''' <summary>PI_DocNm：文書名（画面の題名）、PI_Path：一時ファイルの場所（この画面は文書を直接描くので使わない）、
    ''' PI_PrinterNm：印刷するプリンタ（"" ならこのプログラムの既定 FK01.gstrNowPrinterNm）。</summary>
    Public Sub New(ByVal PI_DocNm As String, ByVal PI_Path As String, ByVal PI_PrinterNm As String)
        ' A Nothing name becomes empty, so neither the title nor the print job name carries
        ' Nothing.
        m_docNm = If(PI_DocNm, "")
        m_printerNm = If(PI_PrinterNm, "").Trim
        ' A blank or whitespace-only name falls back to FK01.gstrNowPrinterNm; if that is also
        ' empty, printing stays disabled below.
        If m_printerNm = "" Then m_printerNm = FK01.gstrNowPrinterNm

        Me.Text = "印刷プレビュー - " & m_docNm
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(900, 700)
        Me.KeyPreview = True

        ' 高さ 24 では日本語の文字（CJK フォント）が Mono で描かれないので 28 とする
        pnlTop = New Panel With {.Dock = DockStyle.Top, .Height = 40}
        btnPrint = New Button With {.Text = "印刷(&P)", .Location = New Point(6, 6), .Size = New Size(90, 28)}
        btnClose = New Button With {.Text = "閉じる(Esc)", .Location = New Point(102, 6), .Size = New Size(90, 28)}
        lblPrinter = New Label With {.AutoSize = True, .Location = New Point(204, 13), .Text = "プリンタ：" & m_printerNm}
        pnlTop.Controls.AddRange(New Control() {btnPrint, btnClose, lblPrinter})

        ppcMain = New PrintPreviewControl With {.Dock = DockStyle.Fill, .Zoom = 1.0, .UseAntiAlias = True}

        ' The Fill control is added before the Top panel because WinForms docks the last-added
        ' control first, so the preview takes only the space left under the panel.
        Me.Controls.Add(ppcMain)
        Me.Controls.Add(pnlTop)
        Me.CancelButton = btnClose
        btnPrint.Enabled = (m_printerNm <> "")
    End Sub

    ''' <summary>表示・印刷する文書（CellReport.GetDocument の結果）を設定する。</summary>
    Public Sub SetDocument(ByVal PI_Document As AdvanceSoftware.VBReport.Document)
        m_document = PI_Document
        ' Nothing leaves the preview empty and makes FncPrint report that there is no document.
        If m_document IsNot Nothing Then
            ' DocumentName is the name the print job carries in the print queue.
            m_document.DocumentName = m_docNm
            ppcMain.Document = m_document
        End If
    End Sub

    ''' <summary>プレビューを出さずにプリンタへ印刷する。</summary>
    Public Sub PrintDirect()
        Dim W_MSG As String = ""
        If FncPrint(W_MSG) < 0 Then
            MessageBox.Show(W_MSG, m_docNm, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>文書を m_printerNm へ印刷する。0 = 正常、-255 = エラー（PO_ErrMsg）。</summary>
    Private Function FncPrint(ByRef PO_ErrMsg As String) As Integer
        PO_ErrMsg = ""
        Try
            If m_document Is Nothing Then
                PO_ErrMsg = "印刷する文書がありません。"
                Return -255
            End If
            If m_printerNm = "" Then
                PO_ErrMsg = "使えるプリンタがありませんでした。プリンタを設定してください"
                Return -255
            End If
            ' The name is set on the document's own settings, so this printer is used without
            ' changing the system default.
            m_document.PrinterSettings.PrinterName = m_printerNm
            ' IsValid is False when the name matches no installed printer, so a missing printer is
            ' reported before Print is tried.
            If Not m_document.PrinterSettings.IsValid Then
                PO_ErrMsg = "プリンタ『" & m_printerNm & "』が見つかりません。"
                Return -255
            End If
            ' StandardPrintController prints without the page-progress dialog that PrintDocument
            ' shows by default.
            m_document.PrintController = New StandardPrintController()
            m_document.Print()
            Return 0
        Catch ex As Exception
            ' Any exception from the printer or the document comes back as its message with -255.
            PO_ErrMsg = ex.Message
            Return -255
        End Try
    End Function

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.Click
        Dim W_MSG As String = ""
        Me.Cursor = Cursors.WaitCursor
        Try
            ' On success the form closes with OK; on failure it stays open so the user can retry
            ' or close it.
            If FncPrint(W_MSG) = 0 Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Finally
            Me.Cursor = Cursors.Default
            ' W_MSG is empty on success, so a message appears only after a failure, once the
            ' cursor is restored.
            If W_MSG <> "" Then MessageBox.Show(W_MSG, m_docNm, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
