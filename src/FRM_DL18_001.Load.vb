' Sets up a screen with a FarPoint spread, print options and an optional web report upload. The
' constructor restores window placement and the preview flag from the program INI file, resets and
' reads conditions, checks the program, defines the spread styles and fills the default inputs.
' Load registers the active screen and shortcuts, then switches to Init mode. FormClosing writes
' the same INI keys back and calls WriteIni. Each method gathers any error into a message string
' and shows it in Finally, using C_XLS_SHEET_NM_SEI as the caption.
Option Explicit On
Option Strict On

Imports MiteRio.FK01
Imports MiteRio.CtlDef

Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001

    ''' <summary>
    ''' Style names registered on spdBody by SetSpdDefine, each with a different horizontal
    ''' alignment or a currency format.
    ''' </summary>
    Private Const C_STYLENAME_TEXT As String = "styText"                            'セルスタイル名
    Private Const C_STYLENAME_TEXT_RIGHT As String = "styTextRight"                  'セルスタイル名
    Private Const C_STYLENAME_TEXT_CENTER As String = "styTextCenter"                'セルスタイル名
    Private Const C_STYLENAME_CURRENCY As String = "styCurrencyTextCnter"           'セルスタイル名


    ''' <summary>
    ''' Also used as the caption of every error message box in this file.
    ''' </summary>
    Private Const C_XLS_SHEET_NM_SEI As String = "請求書"                    '請求書

    ''' <summary>
    ''' Two slots, indices 0 and 1, which the constructor fills with the two print checkboxes so
    ''' they can be handled by index.
    ''' </summary>
    Private m_chkInsatuOn(1) As Ctl_ColorCheck

    Private m_TotalByZeirit As New List(Of typTotalByZeirit)
    Private m_genbaZeiByZeirit As New List(Of typTotalByZeirit)

    Private m_WRUploadTorihikiskCd As String = ""
    Private m_WRUploadTorihikiskNm1 As String = ""
    Private m_WRUploadTorihikiskNm2 As String = ""

    ''' <summary>
    ''' An early Exit Sub after GetC12Program or SetSpdDefine skips all later setup. Only a
    ''' non-empty MSGBOX, or an exception, shows a message and sets DialogResult to Abort.
    ''' </summary>
    Public Sub New()
        Dim rtn As Integer = 0

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Dim MSGBOX As String = ""

        Dim STR As String = ""
        Try
            '画面Titel
            Me.Text = lblFrmTitle.Text

            'パネル１：共通条件
            Me.pnl1.Visible = False
            Me.pnl1.Dock = DockStyle.Fill

            'INIファイルから画面の位置と大きさを復元
            If (Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "WindowState", STR) = 0) And (STR <> "") Then
                Select Case STR
                    Case CStr(FormWindowState.Maximized)
                        '「最大化」
                        Me.WindowState = FormWindowState.Maximized
                    ' A saved minimized state is ignored, so the form opens at its designer size.
                    ' For maximized, saved size and position are not applied.
                    Case CStr(FormWindowState.Minimized)
                        '「最小化」の場合は復元しない
                    Case Else
                        '大きさと位置を復元
                        If (Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "GamenWidth", STR) = 0) And (STR <> "") Then
                            ' CInt throws on non-numeric text. The Catch then aborts the form.
                            Me.Width = CInt(STR)
                        End If
                        If (Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "GamenHeight", STR) = 0) And (STR <> "") Then
                            Me.Height = CInt(STR)
                        End If
                        If (Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "GamenTop", STR) = 0) And (STR <> "") Then
                            Me.Top = CInt(STR)
                        End If
                        If (Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "GamenLeft", STR) = 0) And (STR <> "") Then
                            Me.Left = CInt(STR)
                        End If
                End Select
            End If

            '印刷プレビュー
            Me.chkPreview.Checked = True
            ' Preview stays on unless the stored value is exactly "0", which is what FormClosing
            ' writes when it is unchecked.
            Call Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "Preview", STR)
            If STR = "0" Then
                Me.chkPreview.Checked = False
            End If

            '雛形ファイル名
            m_ExcelTemplateNm = "FkHb_ListFmt" & gstrPgID & "_" & gstrPgNm & ".xlsx"

            '印刷可否
            m_chkInsatuOn(0) = chkInsatuOn_Sei
            m_chkInsatuOn(1) = chkInsatuOn_Hikae

            '条件初期化
            m_Joken.Initialize()
            ' Conditions are reset first and then the INI read runs.
            Call ReadIni()

            'プログラムチェック
            rtn = GetC12Program("DL18", MSGBOX)
            ' A non-zero result stops setup silently unless MSGBOX was filled.
            If rtn <> 0 Then Exit Sub

            '各コントロール間の調整
            pnl1.SendToBack()
            pnlFoot.SendToBack()
            pnlTitle.SendToBack()

            'スプレッド
            spdBody.Visible = False
            spdBody.Dock = DockStyle.Fill
            rtn = SetSpdDefine()
            If rtn <> 0 Then Exit Sub

            'コンボボックス設定
            FK04_SetCombo_Jigyou(True, MSGBOX, Me.cboJigyou)
            ' Selects the combo entry that matches the global gstrInpJigyou.
            FK04_GetComboSelectIndex(CObj(cboJigyou), gstrInpJigyou)

            '締日付
            If (Com05_IniGet(gstrMyPgIniFullPath, "FRM_LU10_001", "SimeYmd", STR) = 0) And (STR <> "") Then
                txtSimeDate.Text = STR
            Else
                ' InvariantInfo keeps the digits and Gregorian calendar regardless of the user's
                ' culture.
                txtSimeDate.Text = Com06_99toDD(Now.ToString("yyyyMM", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "99")
            End If

            '締め済の得意先のみ
            chkOnlyPreSimeToksk.Checked = True

            '発行区分
            Me.rdoHakkoYet.Checked = True

            '発行日付デフォルト値セット
            txtHakkoYmd.Text = Now.ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            txtSeqskCdFr.Text = ""
            txtSeqskCdTo.Text = ""
            lblSeqskRmFr.Text = ""
            lblSeqskRmTo.Text = ""

            'タイトルメニュー係の設定
            titleMenu.Visible = True
            SetMyTitleMenu()

            ' With the web report option, the upload checkbox and the F7 upload button are
            ' enabled. Without it, both are hidden or blanked. The checkbox always starts
            ' unchecked.
            If (gunyWEB_REPORT_OPTION = FKDef.genmWebReportOption.Ari) Then
                Me.chkWRRenkei.Visible = True
                Me.chkWRRenkei.Enabled = True
                Me.chkWRRenkei.Checked = False
                btnF7.Text = "ｱｯﾌﾟﾛｰﾄﾞ"
                btnF7.Enabled = True
            Else
                Me.chkWRRenkei.Visible = False
                Me.chkWRRenkei.Enabled = False
                Me.chkWRRenkei.Checked = False
                btnF7.Text = ""
                btnF7.Enabled = False
            End If

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the current method, so the message names this class
            ' and method.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            MSGBOX = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        Finally
            If MSGBOX <> "" Then
                MessageBox.Show(MSGBOX, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.DialogResult = DialogResult.Abort
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A negative result from FK01_UpdateActivePG exits before the shortcuts and the mode change.
    ''' </summary>
    Private Sub FRM_DL18_001_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim MSGBOX As String = ""

        Try
            '初期処理
            If FK01_UpdateActivePG(gstrPgID, Me.Handle, MSGBOX) < 0 Then Exit Sub  'アクティブ画面の更新（番号、ハンドル）
            SetShortcuts(Me, Me.GcShortcut1, Nothing, True)                 'ショートカットキー設定

            Call SubChangeMode(FRM_DL18_001.MyMode.Init)
        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            MSGBOX = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        Finally
            If MSGBOX <> "" Then
                MessageBox.Show(MSGBOX, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' Switches to InitErr only when a message exists, so a negative return with an
                ' empty MSGBOX leaves the mode unchanged.
                Call SubChangeMode(FRM_DL18_001.MyMode.InitErr)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes back the keys the constructor reads. A minimized state is still saved, but it is
    ''' skipped on restore.
    ''' </summary>
    Private Sub FRM_DL18_001_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        FK01_WriteOpeLog("終了", "")
        '画面の位置と大きさを記録
        Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "WindowState", CStr(Me.WindowState))
        Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "GamenWidth", CStr(Me.Width))
        Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "GamenHeight", CStr(Me.Height))
        Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "GamenTop", CStr(Me.Top))
        Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "GamenLeft", CStr(Me.Left))
        ' Stores "1" or "0", matching the constructor's check for "0".
        If Me.chkPreview.Checked Then
            Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "Preview", "1")
        Else
            Call Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "Preview", "0")
        End If

        Call WriteIni()
    End Sub

    Private Sub FRM_DL18_001_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' F1 is handled only when no custom control's drop-down is open and the form is enabled,
        ' so an open drop-down keeps the key.
        If (CtlDef.GetCustomControlIsDroppedDown(Me.ActiveControl) = False) AndAlso (Me.Enabled = True) Then
            Select Case e.KeyCode
                Case Keys.F1    '選択ボタンを押下
                    e.Handled = True
                    ' Calls the search handler directly with Nothing for sender and e.
                    Call btnSearch_Click(Nothing, Nothing)
                Case Else
            End Select
        End If
    End Sub

    '******************************************************************
    '機能：スプレッドシートの初期設定(プロパティ,項目位置,項目数を設定する)
    '戻値：0=正常,0以外=異常
    '備考：
    '******************************************************************
    Private Function SetSpdDefine() As Integer

        ' Shown in Finally when non-empty, so it doubles as the error text from the style helpers
        ' and from the Catch.
        Dim SPNM As String = ""
        ' Stays -255 unless every style is added. Any Exit Try skips the assignment of 0, and the
        ' constructor then stops setup.
        Dim rtn As Integer = -255

        Try
            'スプレッドのINPUTMAP（[Enterbehavior]プロパティで制御が出来ない為以下を追加）
            spdBody.TabStripPlacement = FarPoint.Win.Spread.TabStripPlacement.Top
            SetFocusIndicator(spdBody)
            ChangeInputmap(spdBody)

            With spdBody_Sheet1
                '列（縦）の自動幅あわせ
                .Columns.Default.Resizable = True

                '行（横）サイズ変更
                .Rows.Default.Resizable = False

                '選択モード
                .OperationMode = FarPoint.Win.Spread.OperationMode.ExtendedSelect

                '行ヘッダ非表示
                .RowHeader.Visible = False

                '以下セルタイプ設定
                If AddNamedStyle_Text(spdBody, C_STYLENAME_TEXT, SPNM, 255, True, FarPoint.Win.Spread.CellHorizontalAlignment.Left, FarPoint.Win.Spread.CellVerticalAlignment.Center, "") <> 0 Then Exit Try

                If AddNamedStyle_Text(spdBody, C_STYLENAME_TEXT_RIGHT, SPNM, 255, True, FarPoint.Win.Spread.CellHorizontalAlignment.Right, FarPoint.Win.Spread.CellVerticalAlignment.Center, "") <> 0 Then Exit Try

                If AddNamedStyle_Text(spdBody, C_STYLENAME_TEXT_CENTER, SPNM, 255, True, FarPoint.Win.Spread.CellHorizontalAlignment.Center, FarPoint.Win.Spread.CellVerticalAlignment.Center, "") <> 0 Then Exit Try

                '明細金額
                If AddNamedStyle_Currency(spdBody, C_STYLENAME_CURRENCY,
                                             0, -99999999999999, 99999999999999, True, SPNM, True, True, True,
                                             FarPoint.Win.Spread.CellHorizontalAlignment.Right, FarPoint.Win.Spread.CellVerticalAlignment.Center,
                                             FarPoint.Win.Spread.CellType.LeadingZero.Yes) <> 0 Then Exit Try

            End With

            rtn = 0
        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            SPNM = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        Finally
            If SPNM <> "" Then
                MessageBox.Show(SPNM, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        ' 0 on success, -255 on any failure.
        SetSpdDefine = rtn

    End Function

End Class
