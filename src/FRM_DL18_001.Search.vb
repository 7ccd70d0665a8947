' Searches billing data for one closing date and lists it in the spread grid. btnSearch_Click runs
' the steps in order: FncErrCheck validates the screen, then ReadData copies the screen into
' m_Joken and the shared gusrFK26_Joken and fills the shared table gdtFK26_Seqsk through
' FK26_GetData_Seqsk. When the web report option is on and chkWRRenkei is ticked, rows are then
' filtered, and ShowData writes gdtFK26_Seqsk into spdBody_Sheet1. A progress form in m_frmSyori
' is shared by these steps, and its cancel button is polled after each unit of work. The helpers
' return 0 on success and -255 on failure, show their own messages, and SubChangeMode sets which
' function keys are usable for each mode.
Imports FarPoint.Win.Spread

Partial Public Class FRM_DL18_001
    Inherits MiteRio.FRM_COM01_001

    '==============================================================================
    '   定数定義
    '==============================================================================

    '==============================================================================
    '   変数定義
    '==============================================================================

    '==============================================================================
    Private Sub btnSyosai_Click(sender As Object, e As EventArgs) Handles btnSyosai.Click
        ' Stays empty unless the Catch fills it, so the Finally shows a message only after an
        ' exception.
        Dim strMsg As String = ""
        Dim frm As FRM_DL18_002 = Nothing

        Try
            ' Only an OK result from the modal FRM_DL18_002 reruns the search; any other result
            ' leaves the current list as it is.
            frm = New FRM_DL18_002

            If frm.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            'データの存在する範囲に再設定する。
            btnSearch_Click(Nothing, Nothing)

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is this method, so the message names this class and this
            ' method after the exception text.
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生したときの処理
            Me.Enabled = True
            Me.Cursor = Cursors.Default

        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            ' Disposed in the Finally so the dialog is released on OK, on cancel and after an
            ' exception alike.
            If frm IsNot Nothing Then
                frm.Dispose()
                frm = Nothing
            End If
        End Try
    End Sub

    '==============================================================================
    '   処理名  : 検索処理
    '==============================================================================
    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Dim strMsg As String = ""           'メッセージ
        Dim intRet As Integer               '関数戻り値
        Dim strHakkoKbn As String           '発行区分

        ' Every early Exit Sub below still runs the Finally, which closes the progress form,
        ' re-enables the form, restores the cursor and shows any message in strMsg.
        Try
            '画面全体の実行可否変更
            Me.Enabled = False

            'カーソル待機
            Me.Cursor = Cursors.WaitCursor

            ' Output (F6) and release (F10) are disabled while the list is rebuilt; only
            ' SubChangeMode(MyMode.Hyoji) turns them back on, so a failed search leaves them off.
            SyoriBtnChg(SyoriBtnIdxCom.F6, SyoriBtnState.OutOfUse)
            SyoriBtnChg(SyoriBtnIdxCom.F10, SyoriBtnState.OutOfUse)

            ' Panel2 stays hidden until Hyoji mode shows it again.
            Panel2.Visible = False

            ' Select Case True takes the first checked radio; when neither rdoHakkoAlready nor
            ' rdoHakkoAll is checked, the log records 未発行.
            Select Case True
                Case rdoHakkoAlready.Checked
                    strHakkoKbn = "発行済"
                Case rdoHakkoAll.Checked
                    strHakkoKbn = "全て"
                Case Else
                    strHakkoKbn = "未発行"
            End Select

            ' The log is written before validation, so searches that FncErrCheck rejects are
            ' logged too; only the From billing code is recorded.
            Call FK01_WriteOpeLog("検索", _
                        "発行区分: " & strHakkoKbn & _
                        ", 締切日: " & txtSimeDate.Text & _
                        ", 請求先コード: " & txtSeqskCdFr.Text.Trim & _
                        ", 事業所コード: " & cboJigyou.Text)

            ' FncErrCheck has already shown its message and restored Enabled and the cursor, so a
            ' negative result just stops here.
            intRet = FncErrCheck()                   '入力チェック
            If intRet < 0 Then
                Exit Sub
            End If

            ' The grid stays hidden on every exit path that comes before ShowData succeeds.
            Me.spdBody.Visible = False

            ' A progress form is created only when none is open, with two stages, data fetch and
            ' data display.
            If m_frmSyori IsNot Nothing Then
            Else
                m_frmSyori = New FRM_COM09_001(Me, True, _
                    {"データ取得中", "データ表示中"})
                m_frmSyori.SetBarValue(1, 0, 0)
            End If

            intRet = ReadData()

            If intRet < 0 Then
                Exit Sub
            End If

            ' The table is copied and then cleared, so the loop reads from dtCopy and re-imports
            ' only the rows it keeps. A GetWRUser result of 15 drops the row, a negative result
            ' ends the whole search, and any other result keeps it. For example, results 0, 15 and
            ' 0 on three rows leave two rows. If the connection fails, gdtFK26_Seqsk is left
            ' empty.
            If FK01.gunyWEB_REPORT_OPTION = FKDef.genmWebReportOption.Ari AndAlso chkWRRenkei.Checked Then
                Dim dtCopy As DataTable = gdtFK26_Seqsk.Copy()
                gdtFK26_Seqsk.Clear()
                intRet = ConnectToWebReportDB(strMsg)
                If intRet <> 0 Then
                    Exit Sub
                End If

                For i As Integer = 0 To dtCopy.Rows.Count - 1
                    intRet = GetWRUser(dtCopy.Rows(i)("WR_USER_NAME"), strMsg)
                    If intRet = 15 Then
                    ElseIf intRet < 0 Then
                        Exit Sub
                    Else
                        gdtFK26_Seqsk.ImportRow(dtCopy.Rows(i))
                    End If
                Next
            End If

            ' With no rows the message is set, focus returns to the checked issue-status radio,
            ' and the Finally shows the message.
            If gdtFK26_Seqsk.Rows.Count < 1 Then
                strMsg = "集計結果は０件でした。"
                Select Case True
                    Case rdoHakkoAlready.Checked
                        Me.ActiveControl = rdoHakkoAlready
                    Case rdoHakkoAll.Checked
                        Me.ActiveControl = rdoHakkoAll
                    Case Else
                        Me.ActiveControl = rdoHakkoYet
                End Select

                Exit Sub
            End If

            If gdtFK26_Seqsk.Rows.Count = 0 Then
            Else
                If m_frmSyori Is Nothing Then
                Else
                    ' The bar is given the row count, which matches the one CountUp(1) per row
                    ' that ShowData makes.
                    m_frmSyori.SetBarValue(gdtFK26_Seqsk.Rows.Count, 0, 0)
                End If

                intRet = ShowData()

                If intRet < 0 Then
                    Exit Sub
                End If
                Me.spdBody.Visible = True

                'カーソル移動
                Me.spdBody.ActiveSheet.SetActiveCell(0, 1)
                ' Scrolling to top-left from column 1 brings the first row into view; then the
                ' active cell moves back to column 0 with Nearest, so the view does not scroll
                ' again.
                Me.spdBody.ShowActiveCell(FarPoint.Win.Spread.VerticalPosition.Top, FarPoint.Win.Spread.HorizontalPosition.Left)
                '列移動
                Me.spdBody.ActiveSheet.SetActiveCell(0, 0)
                Me.spdBody.ShowActiveCell(VerticalPosition.Nearest, HorizontalPosition.Nearest)
            End If

            ' The progress form is closed here on success, so the Finally finds m_frmSyori Nothing
            ' and does not close it twice.
            If m_frmSyori Is Nothing Then
            Else
                'TOP画面前面表示
                FK01_FncToTopGamen(Me.Handle, strMsg)

                m_frmSyori.Close()
                m_frmSyori = Nothing
            End If

            ' In unissued mode every row is selected through btnAllChoose_Click. Otherwise only
            ' row 0 is selected, 13 columns wide from column 0. SubF6Syori prints from the first
            ' selection, so this sets the default print target.
            If rdoHakkoYet.Checked Then
                btnAllChoose_Click(Nothing, Nothing)
            Else
                Me.spdBody.ActiveSheet.AddSelection(0, 0, 1, 13)
            End If

            '画面全体の実行可否変更
            Me.Enabled = True

            'カーソル通常表示
            Me.Cursor = Cursors.Default

            ' Hyoji mode enables output, release and next page, and enables web output only when
            ' the web report option is on.
            Call SubChangeMode(MyMode.Hyoji)

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生したときの処理

        Finally
            ' The nested Try makes sure a failure while closing the progress form cannot skip
            ' re-enabling the form or showing the message.
            Try
                If m_frmSyori Is Nothing Then
                Else
                    'TOP画面前面表示
                    FK01_FncToTopGamen(Me.Handle, "")

                    m_frmSyori.Close()
                    m_frmSyori = Nothing
                End If
            Catch ex As Exception
            End Try

            '画面全体の実行可否変更
            Me.Enabled = True

            'カーソル通常表示
            Me.Cursor = Cursors.Default

            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when a closing date is entered and, if m_Joken.injiHakkoYmd is set, an issue date
    ''' too. Otherwise it returns -255 after focusing the empty box and showing the message.
    ''' </summary>
    Private Function FncErrCheck() As Integer
        Dim strMsg As String = ""           'メッセージ
        Dim intRext As Integer = -255       '関数戻り値
        Try

            txtSeqskCdFr.CdCheck()
            txtSeqskCdTo.CdCheck()

            ' The form and cursor are restored before the MessageBox, because btnSearch_Click
            ' disabled them and exits at once on failure.
            If txtSimeDate.Text.Trim = "" Then
                strMsg = "締切日を入力してください"
                txtSimeDate.Focus()
                '画面全体の実行可否変更
                Me.Enabled = True

                'カーソル通常表示
                Me.Cursor = Cursors.Default

                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' Cleared so the Finally does not show the same message a second time.
                strMsg = ""

            ElseIf m_Joken.injiHakkoYmd AndAlso txtHakkoYmd.Text.Trim = "" Then
                ' The issue date is required only when m_Joken.injiHakkoYmd is True.
                strMsg = "発行日を入力してください"
                txtHakkoYmd.Focus()
                '画面全体の実行可否変更
                Me.Enabled = True

                'カーソル通常表示
                Me.Cursor = Cursors.Default

                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                strMsg = ""

            Else
                intRext = 0
            End If

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生したときの処理
        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return intRext
    End Function

    '==============================================================================
    '   処理名  : データ取得処理
    '==============================================================================
    Private Function ReadData() As Integer

        Dim strMsg As String = ""       'エラーメッセージ編集
        Dim intRext As Integer = -255   '関数戻り値
        Dim intRet As Integer           '関数戻り値

        ' Returns 0 only after the extract succeeds and no cancel was clicked; every other path
        ' returns -255.
        Try

            '検索条件のセット(共通条件）
            m_Joken.SimeYmd = txtSimeDate.Text.Replace("/", "")
            ' The closing date is stored with its slashes removed, so yyyy/MM/dd becomes yyyyMMdd.
            m_Joken.onlyPreSime = chkOnlyPreSimeToksk.Checked

            ' If no issue-status radio is checked, HakkoKbn keeps whatever value m_Joken already
            ' held.
            Select Case True
                Case rdoHakkoAll.Checked
                    m_Joken.HakkoKbn = enmFk26HakkoKbn.All
                Case rdoHakkoYet.Checked
                    m_Joken.HakkoKbn = enmFk26HakkoKbn.Yet
                Case rdoHakkoAlready.Checked
                    m_Joken.HakkoKbn = enmFk26HakkoKbn.Already
            End Select

            m_Joken.HakkoYmd = txtHakkoYmd.Text.Replace("/", "")

            '検索条件（請求先別集計）固有
            m_Joken.Sort = If(chkSortKana.Checked, 1, 0)   ' @@@0530@@@
            ' From and To are both set to the one entered code, so the search covers a single
            ' billing code. A blank box leaves both blank.
            m_Joken.SeqskCdFr = txtSeqskCdFr.Text.Trim
            m_Joken.SeqskCdTo = m_Joken.SeqskCdFr
            m_Joken.JigyouCd = CStr(cboJigyou.SelectedItem.Tag).Trim
            m_Joken.WRRenkeiOnly = chkWRRenkei.Checked

            'プログレスバー
            If m_frmSyori Is Nothing Then
            Else
                m_frmSyori.SetBarValue(1, 0, 0)
            End If

            '抽出条件のセット
            gusrFK26_Joken.Initialize()
            gusrFK26_Joken.PgId = "DL18"
            ' The closing type is always monthly (Tuki) for this screen.
            gusrFK26_Joken.SimeType = FKDef.genmSimeType.Tuki
            gusrFK26_Joken.SimeYmd = m_Joken.SimeYmd
            gusrFK26_Joken.onlyPreSime = m_Joken.onlyPreSime
            gusrFK26_Joken.WRRenkeiOnly = m_Joken.WRRenkeiOnly
            gusrFK26_Joken.HakkoKbn = m_Joken.HakkoKbn
            gusrFK26_Joken.Sort = m_Joken.Sort
            gusrFK26_Joken.gokeiUriOnly = m_Joken.gokeiUriOnly
            gusrFK26_Joken.FuyoFukumu = m_Joken.FuyoFukumu
            gusrFK26_Joken.Jogai = m_Joken.Jogai
            gusrFK26_Joken.SeqskCdFr = m_Joken.SeqskCdFr
            gusrFK26_Joken.SeqskCdTo = m_Joken.SeqskCdTo
            gusrFK26_Joken.TokskBnrCd = m_Joken.TokskBnrCd
            gusrFK26_Joken.TanCd = m_Joken.TanCd
            gusrFK26_Joken.NyukinGrpKbn = m_Joken.NyukinGrpKbn
            gusrFK26_Joken.JigyouCd = m_Joken.JigyouCd

            ' Fills the shared gdtFK26_Seqsk that btnSearch_Click, ShowData and SubF6Syori read.
            ' Any text left in strMsg is shown in the Finally.
            intRet = FK26_GetData_Seqsk(strMsg) 'データ抽出処理


            If intRet < 0 Then
                Exit Try
            End If

            'プログレスバー
            If m_frmSyori Is Nothing Then
            Else
                m_frmSyori.CountUp(0)

                ' DoEvents lets a click on the progress form's cancel button be processed before
                ' CancelClicked is read.
                System.Windows.Forms.Application.DoEvents()

                If m_frmSyori.CancelClicked Then
                    strMsg = "処理を中止しました。"
                    Exit Try
                End If
            End If

            intRext = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生したときの処理
        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return intRext
    End Function

    '==============================================================================
    '   処理名  : データ表示処理
    '==============================================================================
    Private Function ShowData() As Integer

        Dim strMsg As String = ""          'メッセージ
        Dim intRext As Integer = -255       '関数戻り値

        Try
            With Me.spdBody_Sheet1
                ' Setting RowCount to 0 before the real count drops all old rows, including the
                ' OrangeRed colour set on earlier rows.
                .RowCount = 0                             'シートの中身を消去
                .RowCount = gdtFK26_Seqsk.Rows.Count      'シートの行数を設定

                ' Centres the closing-date column for all rows. The range ends at RowCount - 1, so
                ' this relies on btnSearch_Click calling only when at least one row exists.
                .Cells(0, 10, .RowCount - 1, 10).StyleName = C_STYLENAME_TEXT_CENTER

                ' Sort 0 shows the code column 0 and hides column 1; Sort 1 shows column 1
                ' (SEQSK_KM) and hides the code column.
                If m_Joken.Sort = 0 Then
                    .Columns(1).Visible = False
                    .Columns(0).Visible = True
                Else
                    .Columns(0).Visible = False
                    .Columns(1).Visible = True
                End If

                For intRow As Integer = 0 To gdtFK26_Seqsk.Rows.Count - 1
                    Me.spdBody_Sheet1.Cells(intRow, 0).Text = gdtFK26_Seqsk.Rows(intRow).Item("SEQSK_CD").ToString()
                    Me.spdBody_Sheet1.Cells(intRow, 1).Text = gdtFK26_Seqsk.Rows(intRow).Item("SEQSK_KM").ToString()
                    ' The two name parts are trimmed and joined with one space.
                    Me.spdBody_Sheet1.Cells(intRow, 2).Text = gdtFK26_Seqsk.Rows(intRow).Item("SEQSK_NM1").ToString.Trim & " " & gdtFK26_Seqsk.Rows(intRow).Item("SEQSK_NM2").ToString.Trim
                    Me.spdBody_Sheet1.Cells(intRow, 3).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("ZENZAN"))
                    Me.spdBody_Sheet1.Cells(intRow, 4).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("NYU_KIN"))
                    Me.spdBody_Sheet1.Cells(intRow, 5).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("KURIKOSI"))
                    ' Column 6 is URI_KIN minus IKKATUZEI, so 11000 and 1000 show 10000 here,
                    ' while column 8 shows 11000. A DBNull in any amount makes CDec throw, and the
                    ' Catch returns -255.
                    Me.spdBody_Sheet1.Cells(intRow, 6).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("URI_KIN")) - CDec(gdtFK26_Seqsk.Rows(intRow).Item("IKKATUZEI"))
                    Me.spdBody_Sheet1.Cells(intRow, 7).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("IKKATUZEI"))
                    Me.spdBody_Sheet1.Cells(intRow, 8).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("URI_KIN"))
                    Me.spdBody_Sheet1.Cells(intRow, 9).Value = CDec(gdtFK26_Seqsk.Rows(intRow).Item("KONZAN"))
                    Me.spdBody_Sheet1.Cells(intRow, 10).Text = Com06.Com06_DayFmt(CStr(gdtFK26_Seqsk.Rows(intRow).Item("SEIQ_SIM_YMD")))

                    ' The two values are compared as strings, and rows where SEIQ_SIM_YMD sorts
                    ' before the converted search date are drawn in OrangeRed.
                    If CStr(gdtFK26_Seqsk.Rows(intRow).Item("SEIQ_SIM_YMD")) < Com06.Com06_DDto99(m_Joken.SimeYmd) Then
                        .Rows(intRow).ForeColor = Color.OrangeRed
                    End If

                    ' Only a SEIQ_FL of 1 shows as issued; any other value shows as unissued.
                    If CInt(gdtFK26_Seqsk.Rows(intRow).Item("SEIQ_FL")) = 1 Then
                        Me.spdBody_Sheet1.Cells(intRow, 11).Text = "発行済"
                    Else
                        Me.spdBody_Sheet1.Cells(intRow, 11).Text = "未発行"
                    End If
                    Me.spdBody_Sheet1.Cells(intRow, 12).Text = CStr(gdtFK26_Seqsk.Rows(intRow).Item("JIGYOU_RM"))
                    Me.spdBody_Sheet1.Cells(intRow, 13).Text = CStr(gdtFK26_Seqsk.Rows(intRow).Item("NYUKIN_GRP_KBN"))

                    'プログレスバー
                    If m_frmSyori Is Nothing Then
                    Else
                        ' One CountUp per row. A cancel leaves the sheet partly filled and returns
                        ' -255, which btnSearch_Click treats as failure with the grid hidden.
                        m_frmSyori.CountUp(1)

                        System.Windows.Forms.Application.DoEvents()

                        If m_frmSyori.CancelClicked Then
                            strMsg = "処理を中止しました。"
                            Exit Try
                        End If
                    End If
                Next
            End With

            ' btnSearch_Click calls SubChangeMode(MyMode.Hyoji) again after closing the progress
            ' form and setting the selection.
            Call SubChangeMode(MyMode.Hyoji)

            intRext = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生したときの処理
        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return intRext
    End Function

    ''' <summary>
    ''' InitErr hides pnl1 and disables F5 to F11. Init shows pnl1, disables the keys and hides
    ''' Panel2. Hyoji shows Panel2 and the grid and enables the output keys.
    ''' </summary>
    Private Sub SubChangeMode(PI_Mode As MyMode)
        Dim strMsg As String = ""   'メッセージ編集

        Try

            Select Case PI_Mode
                Case MyMode.InitErr
                    '初期エラー時
                    Me.pnl1.Visible = False

                    '各種ボタン
                    SyoriBtnChg(SyoriBtnIdxCom.F5, SyoriBtnState.OutOfUse)  '一括発行
                    ' Each SyoriBtnChg call sets one function key by its SyoriBtnIdxCom index; in
                    ' this mode all of them are set OutOfUse.
                    SyoriBtnChg(SyoriBtnIdxCom.F6, SyoriBtnState.OutOfUse)  '出力
                    SyoriBtnChg(SyoriBtnIdxCom.F7, SyoriBtnState.OutOfUse)  'WEB出力
                    SyoriBtnChg(SyoriBtnIdxCom.F8, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F9, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F10, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F11, SyoriBtnState.OutOfUse)

                Case MyMode.Init
                    '初期化
                    Me.pnl1.Visible = True

                    '各種ボタン
                    SyoriBtnChg(SyoriBtnIdxCom.F5, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F6, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F7, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F8, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F9, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F10, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F11, SyoriBtnState.OutOfUse)  '次頁
                    Panel2.Visible = False
                    ' After initialising, focus starts on the unissued radio button.
                    Me.ActiveControl = rdoHakkoYet

                Case MyMode.Hyoji

                    Panel2.Visible = True

                    '各種ボタン
                    SyoriBtnChg(SyoriBtnIdxCom.F5, SyoriBtnState.OutOfUse)    '一括発行
                    SyoriBtnChg(SyoriBtnIdxCom.F6, SyoriBtnState.CanUse)     '出力
                    ' Web output is enabled only when the web report option is Ari.
                    If FK01.gunyWEB_REPORT_OPTION = FKDef.genmWebReportOption.Ari Then
                        SyoriBtnChg(SyoriBtnIdxCom.F7, SyoriBtnState.CanUse)     'WEB出力
                    Else
                        SyoriBtnChg(SyoriBtnIdxCom.F7, SyoriBtnState.OutOfUse)
                    End If
                    SyoriBtnChg(SyoriBtnIdxCom.F8, SyoriBtnState.OutOfUse)
                    SyoriBtnChg(SyoriBtnIdxCom.F9, SyoriBtnState.OutOfUse)
                    ' Release and next page are usable only while a list is shown.
                    SyoriBtnChg(SyoriBtnIdxCom.F10, SyoriBtnState.CanUse)   '解除
                    SyoriBtnChg(SyoriBtnIdxCom.F11, SyoriBtnState.CanUse)    '次頁

                    Me.spdBody.Visible = True
                    Me.ActiveControl = spdBody

                Case Else
                    ' An unknown mode changes no controls. It only builds a message, which the
                    ' Finally shows.
                    strMsg = "入力パラメータが不正です。" & vbCrLf & _
                             "PI_Mode = " & PI_Mode & _
                             "  SubChangeModeプロシージャ"
            End Select

            ' The mode is recorded even for an unknown value, because the Case Else only sets
            ' strMsg.
            m_mode = PI_Mode

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生したときの処理
        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' F5 does nothing on this screen, and every mode in SubChangeMode sets it OutOfUse.
    ''' </summary>
    Protected Overrides Sub SubF5Syori()

    End Sub

    ''' <summary>
    ''' Prints from the first selection only: m_dtPrintOn gets the table's structure and that one
    ''' row, and FRM_FK26_SEIQ opens modeless with the same DataRow.
    ''' </summary>
    Protected Overrides Sub SubF6Syori()
        Dim strMsg As String = ""          'メッセージ

        Dim dr As DataRow '選択レコード

        Try
            Dim cellSelect As FarPoint.Win.Spread.Model.CellRange()

            cellSelect = Me.spdBody_Sheet1.GetSelections()

            ' Exit Sub inside the Try still runs the Finally, so this message is shown.
            If cellSelect.Length = 0 Then
                strMsg = "出力対象データが選択されていません　一覧から出力したいデータを選択してください"
                Exit Sub
            End If

            m_dtPrintOn = gdtFK26_Seqsk.Clone
            ' The selection's Row indexes gdtFK26_Seqsk directly, which works because ShowData
            ' writes sheet rows in table order.
            m_dtPrintOn.ImportRow(gdtFK26_Seqsk.Rows(cellSelect(0).Row))

            dr = gdtFK26_Seqsk.Rows(cellSelect(0).Row)

            Dim goFRM_FK26_SEIQ As New FRM_FK26_SEIQ(dr)
            goFRM_FK26_SEIQ.Show()

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString() & vbCrLf & st.GetMethod().Name
            '例外が発生した
        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try
    End Sub

End Class
