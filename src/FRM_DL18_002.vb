' FRM_DL18_002 — 請求書発行（DL18）の「詳細設定」画面。
' 利用者別の印字設定（MDL_DL18_001.ReadUnyo_Kyoyu が読み WriteUnyo_Kyoyu が書く 16 項目）だけを編集する。
' OK で m_Joken に入れて WriteUnyo_Kyoyu で保存し DialogResult.OK を返す（呼出側が再検索する）。
Option Strict On
Option Explicit On

Imports System

''' <summary>
''' There is no designer code here. The constructor creates every control and assigns it to the
''' WithEvents fields below, and that assignment is what attaches the Handles clauses such as
''' btnOk_Click.
''' </summary>
Public Class FRM_DL18_002
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkInjiKubunKisai As CheckBox
    Friend WithEvents chkInjiTaxInvoiceNo As CheckBox
    Friend WithEvents chkInjiNykMei As CheckBox
    Friend WithEvents chkInjiTekiyo As CheckBox
    Friend WithEvents chkInjiHakkoYmd As CheckBox
    Friend WithEvents chkInjiSeqskAdr As CheckBox
    Friend WithEvents chkInjiHinCd As CheckBox
    Friend WithEvents chkInjiIkkatuKeizoku As CheckBox
    Friend WithEvents chkInjiIkkatuHenkyaku As CheckBox
    Friend WithEvents chkInjiGotantou As CheckBox
    Friend WithEvents chkGenbaBetu As CheckBox
    Friend WithEvents chkGokeiUriOnly As CheckBox
    Friend WithEvents chkFuyoFukumu As CheckBox
    Friend WithEvents cboJogai As ComboBox
    Friend WithEvents cboSurInjiDecZero As ComboBox
    Friend WithEvents cboTankaInjiDecZero As ComboBox
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button

    ' 除外区分の表示（値は MDL_FK26_SEIQ.enmFk26Jogai の順）
    Private ReadOnly C_JOGAI_NM() As String = {"なし", "合計がゼロの請求先", "売上がゼロの請求先",
                                               "売上と合計がゼロの請求先", "売上・合計・入金がゼロの請求先"}
    ' 小数部の 0 の印字（値は MDL_DL18_001.enmInjiDecimalZero の順）
    Private ReadOnly C_DECZERO_NM() As String = {"0は印字しない", "0と表示", "空白で表示"}

    ''' <summary>
    ''' The order matters: the controls are created first, the size is fitted to them, and ShowJoken
    ''' fills them last.
    ''' </summary>
    Public Sub New()
        Me.Text = "詳細設定"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(440, 560)
        Me.Font = New Font("ＭＳ ゴシック", 9.75!)

        ' W_Y is a running vertical cursor passed ByRef to the helpers. Each AddCheck moves it
        ' down 26 and each AddCombo moves it down 30.
        Dim W_Y As Integer = 12
        chkInjiKubunKisai = AddCheck("区分負担額を印字する", W_Y)
        chkInjiTaxInvoiceNo = AddCheck("登録番号を印字する", W_Y)
        chkInjiNykMei = AddCheck("入金明細を印字する", W_Y)
        chkInjiTekiyo = AddCheck("摘要欄を印字する", W_Y)
        chkInjiHakkoYmd = AddCheck("発行年月日を印字する", W_Y)
        chkInjiSeqskAdr = AddCheck("請求先住所を印字する", W_Y)
        chkInjiHinCd = AddCheck("品名欄に品名コードを印字する", W_Y)
        chkInjiIkkatuKeizoku = AddCheck("一括請求で継続する伝票を印字する", W_Y)
        chkInjiIkkatuHenkyaku = AddCheck("一括請求で返却されている分を印字する", W_Y)
        chkInjiGotantou = AddCheck("御担当者名を印字する", W_Y)
        chkGenbaBetu = AddCheck("現場別に出力する", W_Y)
        chkGokeiUriOnly = AddCheck("合計請求＝0の請求先を出力対象としない", W_Y)
        chkFuyoFukumu = AddCheck("付帯データを含める", W_Y)
        ' Each combo's item order must match its enum order, because btnOk_Click casts
        ' SelectedIndex straight to the enum.
        cboJogai = AddCombo("除外区分", C_JOGAI_NM, W_Y)
        cboSurInjiDecZero = AddCombo("数量の小数部の0", C_DECZERO_NM, W_Y)
        cboTankaInjiDecZero = AddCombo("単価の小数部の0", C_DECZERO_NM, W_Y)

        btnOk = New Button With {.Text = "ＯＫ", .Size = New Size(100, 30), .Location = New Point(210, W_Y + 10)}
        ' Cancel closes the dialog through its DialogResult without running btnOk_Click. So
        ' m_Joken and the saved settings stay unchanged, and the caller gets Cancel.
        btnCancel = New Button With {.Text = "キャンセル", .Size = New Size(100, 30), .Location = New Point(320, W_Y + 10),
                                     .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(btnOk)
        Me.Controls.Add(btnCancel)
        ' With AcceptButton set, pressing Enter runs btnOk_Click.
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
        ' The height is recomputed from the final cursor. The cursor ends at 12 + 13×26 + 3×30 =
        ' 440, the buttons sit at 450, and the client height becomes 492, which replaces the 560
        ' set earlier.
        Me.ClientSize = New Size(440, W_Y + 52)

        ' This must come after every control exists; earlier, ShowJoken would hit Nothing
        ' references.
        ShowJoken()
    End Sub

    Private Function AddCheck(ByVal PI_Text As String, ByRef PIO_Y As Integer) As CheckBox
        Dim W_CHK As New CheckBox With {.Text = PI_Text, .AutoSize = True, .Location = New Point(16, PIO_Y)}
        Me.Controls.Add(W_CHK)
        ' Each check row is 26 pixels tall.
        PIO_Y += 26
        Return W_CHK
    End Function

    Private Function AddCombo(ByVal PI_Label As String, ByVal PI_Items() As String, ByRef PIO_Y As Integer) As ComboBox
        ' The label is shifted 4 pixels down so its text lines up with the combo at x = 170 on the
        ' same row.
        Me.Controls.Add(New Label With {.Text = PI_Label, .AutoSize = True, .Location = New Point(16, PIO_Y + 4)})
        ' DropDownList blocks free text, so the combo's SelectedIndex changes only by picking an
        ' item.
        Dim W_CBO As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(170, PIO_Y), .Width = 250}
        W_CBO.Items.AddRange(PI_Items)
        Me.Controls.Add(W_CBO)
        PIO_Y += 30
        Return W_CBO
    End Function

    ''' <summary>現在の設定（m_Joken、起動時に ReadUnyo_Kyoyu が読んだもの）を画面に出す。</summary>
    Private Sub ShowJoken()
        With MDL_DL18_Main.m_Joken
            chkInjiKubunKisai.Checked = .injiKubunKisai
            chkInjiTaxInvoiceNo.Checked = .injiTaxInvoiceNo
            chkInjiNykMei.Checked = .injiNykMei
            chkInjiTekiyo.Checked = .injiTekiyo
            chkInjiHakkoYmd.Checked = .injiHakkoYmd
            chkInjiSeqskAdr.Checked = .injiSeqskAdr
            chkInjiHinCd.Checked = .injiHinCd
            chkInjiIkkatuKeizoku.Checked = .injiIkkatuKeizoku
            chkInjiIkkatuHenkyaku.Checked = .injiIkkatuHenkyaku
            chkInjiGotantou.Checked = .injiGotantou
            chkGenbaBetu.Checked = .genbaBetu
            chkGokeiUriOnly.Checked = .gokeiUriOnly
            chkFuyoFukumu.Checked = .FuyoFukumu
            ' An out-of-range Jogai falls back to index 0 ("なし"). For example, a stored 7 against
            ' 5 items displays as 0.
            cboJogai.SelectedIndex = ToIndex(CInt(.Jogai), cboJogai.Items.Count, 0)
            ' Out-of-range decimal-zero settings display as enmInjiDecimalZero.Space. The
            ' unit-price combo on the next line does the same.
            cboSurInjiDecZero.SelectedIndex = ToIndex(CInt(.SurInjiDecZero), cboSurInjiDecZero.Items.Count, CInt(MDL_DL18_001.enmInjiDecimalZero.Space))
            cboTankaInjiDecZero.SelectedIndex = ToIndex(CInt(.TankaInjiDecZero), cboTankaInjiDecZero.Items.Count, CInt(MDL_DL18_001.enmInjiDecimalZero.Space))
        End With
    End Sub

    ' 範囲外の保存値は既定値で表示する
    Private Shared Function ToIndex(ByVal PI_Value As Integer, ByVal PI_Count As Integer, ByVal PI_Default As Integer) As Integer
        ' The valid range is 0 to PI_Count - 1. With 3 items, a value of 3 or -1 returns
        ' PI_Default, and a value of 2 returns 2.
        If PI_Value < 0 OrElse PI_Value >= PI_Count Then Return PI_Default
        Return PI_Value
    End Function

    ''' <summary>OK：画面の設定を m_Joken に入れ、利用者別設定に保存する。</summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        Dim W_MSG As String = ""
        Try
            ' The values are written straight into the shared m_Joken before saving. If
            ' WriteUnyo_Kyoyu throws, m_Joken keeps the new values, the dialog stays open, and the
            ' message is shown.
            With MDL_DL18_Main.m_Joken
                .injiKubunKisai = chkInjiKubunKisai.Checked
                .injiTaxInvoiceNo = chkInjiTaxInvoiceNo.Checked
                .injiNykMei = chkInjiNykMei.Checked
                .injiTekiyo = chkInjiTekiyo.Checked
                .injiHakkoYmd = chkInjiHakkoYmd.Checked
                .injiSeqskAdr = chkInjiSeqskAdr.Checked
                .injiHinCd = chkInjiHinCd.Checked
                .injiIkkatuKeizoku = chkInjiIkkatuKeizoku.Checked
                .injiIkkatuHenkyaku = chkInjiIkkatuHenkyaku.Checked
                .injiGotantou = chkInjiGotantou.Checked
                .genbaBetu = chkGenbaBetu.Checked
                .gokeiUriOnly = chkGokeiUriOnly.Checked
                .FuyoFukumu = chkFuyoFukumu.Checked
                ' This cast assumes the combo's item positions equal the enum values, as set up by
                ' C_JOGAI_NM and C_DECZERO_NM.
                .Jogai = CType(cboJogai.SelectedIndex, MDL_FK26_SEIQ.enmFk26Jogai)
                .SurInjiDecZero = CType(cboSurInjiDecZero.SelectedIndex, MDL_DL18_001.enmInjiDecimalZero)
                .TankaInjiDecZero = CType(cboTankaInjiDecZero.SelectedIndex, MDL_DL18_001.enmInjiDecimalZero)
            End With
            ' Saving runs only after all 16 fields have been copied, so it sees the whole edited
            ' set.
            MDL_DL18_001.WriteUnyo_Kyoyu()

            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            W_MSG = ex.Message
        Finally
            ' A message appears only when the Catch filled W_MSG. In that case DialogResult is not
            ' set, so the form remains open.
            If W_MSG <> "" Then MessageBox.Show(W_MSG, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

End Class
