' Shows one billing destination's invoice detail in a spreadsheet dialog. The constructor restores
' saved window geometry, loads the detail rows through MDL_FK26_SEIQ.FK26_GetData_Meisai and calls
' ShowData, which fills the header labels from the passed DataRow and writes each detail row of
' MDL_FK26_SEIQ.gdtFK26_Meisai into spd1_Sheet1. ShowData walks the rows in their given order.
' Whenever the customer or site code changes, it calls Spd_ChangeTokskGenba to insert a total row
' for the finished group and a heading row for the next one, using running totals that both
' methods share through the m_ fields. Double-clicking a detail row launches a separate input
' program for that row's DATA_NO and polls ReadPgHandle until the program registers. Closing the
' form writes the window geometry back to the ini file.
Option Strict On
Option Explicit On

Public Class FRM_FK26_SEIQ

    ''' <summary>列</summary>
    Private Enum enmCol
        ''' <summary>
        ''' Each member is a column index in spd1_Sheet1, so the order must match the sheet's column
        ''' layout; the code also reads column 0 directly as DenBnrCd when choosing how to fill or
        ''' total a row.
        ''' </summary>
        DenBnrCd = 0                       ' 伝票分類 5:売上、9:請求時税、6:入金
        DataNo               ' データNo
        JDataNo                       ' J_データNo
        Ymd                    ' 年月日
        JyuNo                  ' 受注№
        DenNo                  ' 伝票№
        Hinmei                 ' 品名
        HinSyuRm                 ' 種別
        Sur                  ' 数量
        Tanka                ' 単価
        Nissu                   ' 日数
        UriKin                    '売上金額
        Ikkatuzei               ' 消費税
        NyuKin               ' 入金額
        Kikan                ' 期間
        OffYmd               ' 休機
        DenkuNm              ' 伝区
        Kazei                ' 課税
        Zeirit               ' 税率
        Bikou                ' 備考
        ''' <summary>
        ''' ListEnd evaluates to 20, the number of columns listed before it.
        ''' </summary>
        ListEnd
    End Enum

    ''' <summary>請求先Data</summary>
    Private m_seqskDr As DataRow

    ''' <summary>伝票計額計</summary>
    Private m_denKei As Decimal
    ''' <summary>伝票計消費税</summary>
    Private m_denZei As Decimal
    ''' <summary>得意先計額計</summary>
    Private m_tokskKei As Decimal
    ''' <summary>得意先計消費税</summary>
    Private m_tokskZei As Decimal
    ''' <summary>現場計額計</summary>
    Private m_genbaKei As Decimal
    ''' <summary>現場計消費税</summary>
    Private m_genbaZei As Decimal
    ''' <summary>入金計額計</summary>
    Private m_nyuKei As Decimal

    ''' <summary>コンストラクタ</summary>
    ''' <param name="PI_SeqskDr">請求先Dr(ByRef)</param>
    Public Sub New(ByRef PI_SeqskDr As DataRow)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' Any non-empty text left here at the end, whether from the detail load or from an
        ' exception, is shown in the Finally block and marks the dialog result as Abort.
        Dim strMsg As String = ""           ' MsgBox表示文字列
        Dim strWk As String = ""
        Const MSGBOX_TITLE As String = "請求書"

        ' Saved geometry is applied only when the ini read returns 0 and yields a non-empty value.
        ' A maximized state restores only the state, and a minimized state restores nothing, so
        ' the designer size and position stay in both cases.
        Try
            ''ウインドウの位置やサイズを復元する
            If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "WindowState", strWk) _
               = 0 And strWk <> "" Then
                'ウインドウの状態
                If strWk = CStr(System.Windows.Forms.FormWindowState.Maximized) Then
                    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized

                ElseIf strWk = CStr(System.Windows.Forms.FormWindowState.Minimized) Then
                    '最小化で終了した時は復元しない

                Else
                    'Normalの時、ウインドウの位置と大きさを復元する
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenWidth", strWk) _
                           = 0 And strWk <> "" Then
                        ' CInt throws on a non-numeric ini value; the Catch then reports it and
                        ' the dialog ends with Abort before any data is loaded.
                        MyBase.Width = CInt(strWk)
                    End If
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenHeight", strWk) _
                           = 0 And strWk <> "" Then
                        MyBase.Height = CInt(strWk)
                    End If
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenTop", strWk) _
                           = 0 And strWk <> "" Then
                        MyBase.Top = CInt(strWk)
                    End If
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenLeft", strWk) _
                           = 0 And strWk <> "" Then
                        MyBase.Left = CInt(strWk)
                    End If
                End If
            End If

            'ｽﾌﾟﾚｯﾄﾞ表示設定
            'TabStripの配置指定が必要になったので追加
            spd1.TabStripPlacement = FarPoint.Win.Spread.TabStripPlacement.Top
            SpdComm.SetFocusIndicator(spd1)
            SpdComm.ChangeInputmap(spd1)

            '列サイズ変更可
            spd1_Sheet1.Columns.Default.Resizable = True
            '行サイズ変更不可
            spd1_Sheet1.Rows.Default.Resizable = False
            'セルプロテクト値設定（初期値：ロック） 
            spd1_Sheet1.Protect = True
            ' With the sheet protected, every cell is locked by default; only the sheet corner,
            ' row header and column header styles are excluded from the lock.
            spd1_Sheet1.SheetCorner.DefaultStyle.Locked = False
            spd1_Sheet1.RowHeader.DefaultStyle.Locked = False
            spd1_Sheet1.ColumnHeader.DefaultStyle.Locked = False

            ' The row is kept in m_seqskDr for ShowData, which reads all header fields from it. A
            ' negative load result skips ShowData, and any message the load put in strMsg is then
            ' shown with the dialog result set to Abort.
            m_seqskDr = PI_SeqskDr
            If MDL_FK26_SEIQ.FK26_GetData_Meisai(CStr(m_seqskDr.Item("SEQSK_CD")), strMsg) < 0 Then
                '終了
                Exit Try
            End If

            '---------------------------------------------------------------------------------
            '結果一覧表示
            '---------------------------------------------------------------------------------
            ShowData()
            '================================================
            '正常終了
            '================================================
        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the method running this code, so the message ends
            ' with the class and method name where the exception was caught.
            strMsg = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
            '================================================
            '異常終了
            '================================================
        Finally
            ' DialogResult becomes Abort only when a message exists, so a failed load that returns
            ' no text leaves the dialog result unchanged.
            If strMsg <> "" Then
                MessageBox.Show(strMsg, MSGBOX_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.DialogResult = System.Windows.Forms.DialogResult.Abort
            End If
        End Try

    End Sub
    ''' <summary>
    ''' The state is saved first, then size and position unconditionally. When the form closes
    ''' maximized or minimized, the stored size is that of the current window, but the constructor
    ''' ignores it because it restores size only for the Normal state.
    ''' </summary>
    Private Sub FRM_FK26_SEIQ_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '見出しの位置やサイズを保存する
        '===============================================================
        '最小化・最大化ボタンの状態を保存
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "WindowState", CStr(MyBase.WindowState))

        'ウインドウの位置と大きさを保存する
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenWidth", CStr(MyBase.Width))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenHeight", CStr(MyBase.Height))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenTop", CStr(MyBase.Top))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenLeft", CStr(MyBase.Left))
    End Sub

    Private Sub FRM_FK26_SEIQ_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    End Sub
    Private Sub btnOk_Click(sender As Object, e As System.EventArgs) Handles btnOk.Click
        Dim strWk As String = ""
        Const MSGBOX_TITLE As String = "請求書"

        Try
            ' The caller can read OK from DialogResult once the form has closed.
            DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()

            '================================================
            '正常終了
            '================================================
        Catch ex As Exception
            strWk = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
            '================================================
            '異常終了
            '================================================
        Finally
            If strWk <> "" Then
                MessageBox.Show(strWk, MSGBOX_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns 0 when every row and the closing total are written. It returns -255 when an
    ''' exception, a failed group break or a cancel in the progress form stops it. The constructor
    ''' does not check this value.
    ''' </summary>
    Private Function ShowData() As Integer
        Const THIS_METHOD_NAME As String = "ShowData"
        Dim strMsg As String = ""                           ' MSGBOX表示用
        ' 戻り値(0:OK, -255:エラー)
        Dim iResult As Integer = -255
        Dim iDataCnt As Integer = 0

        Try
            ' The closing date comes from MDL_DL18_Main.m_Joken, not from the billing destination
            ' row.
            lblSimeYmd.Text = Com06.Com06_DayFmt(MDL_DL18_Main.m_Joken.SimeYmd)

            lblTokskRm.Text = CStr(m_seqskDr.Item("TOKSK_RM")).Trim()

            'ヘッダ情報（請求先）
            lblSeqskCd.Text = CStr(m_seqskDr.Item("SEQSK_CD")).Trim()
            lblSeqskNm1.Text = CStr(m_seqskDr.Item("SEQSK_NM1"))
            lblSeqskNm2.Text = CStr(m_seqskDr.Item("SEQSK_NM2"))

            ' For the Tudo closing type, the previous balance, payment, carry-over, issue status
            ' and closing-date labels stay blank, and only this period's sales, tax and billed
            ' amount are filled. The other branch fills all of them from the row.
            If MDL_FK26_SEIQ.gusrFK26_Joken.SimeType = FKDef.genmSimeType.Tudo Then
                '通期の時、締め日は通期締切としてとる
                '前回請求額
                lblZenkai.BackColor = CtlDef.lockedBackColor
                lblZenkai.Text = ""

                '今回入金額
                lblKonkaiNyu.BackColor = CtlDef.lockedBackColor
                lblKonkaiNyu.Text = ""

                '繰越金額
                lblKurikosi.BackColor = CtlDef.lockedBackColor
                lblKurikosi.Text = ""

                '今回売上額(税抜)
                lblKonkaiUri_Nuki.BackColor = CtlDef.lockedBackColor
                ' The pre-tax amount is derived as URI_KIN minus IKKATUZEI; for example 110000 and
                ' 10000 show 100000. URI_KIN itself is shown unchanged as the tax-included figure.
                lblKonkaiUri_Nuki.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("URI_KIN")) - CDec(m_seqskDr.Item("IKKATUZEI")))

                '今回消費税額
                lblKonkaiZei.BackColor = CtlDef.lockedBackColor
                lblKonkaiZei.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("IKKATUZEI")))

                '今回売上額(税込)
                lblKonkaiUri_Komi.BackColor = CtlDef.lockedBackColor
                lblKonkaiUri_Komi.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("URI_KIN")))

                '今回請求額
                lblKonkaiZan.BackColor = CtlDef.lockedBackColor
                lblKonkaiZan.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("KONZAN")))

                '発行区分
                lblHakkoKbn.BackColor = CtlDef.lockedBackColor
                lblHakkoKbn.Text = ""

                '得意先締日
                lblTokskSeiqSimYmd.Text = ""
            Else
                '前回請求額
                lblZenkai.BackColor = CtlDef.lockedBackColor
                lblZenkai.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("ZENZAN")))

                '今回入金額
                lblKonkaiNyu.BackColor = CtlDef.lockedBackColor
                lblKonkaiNyu.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("NYU_KIN")))

                '繰越金額
                lblKurikosi.BackColor = CtlDef.lockedBackColor
                lblKurikosi.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("KURIKOSI")))

                '今回売上額(税抜)
                lblKonkaiUri_Nuki.BackColor = CtlDef.lockedBackColor
                lblKonkaiUri_Nuki.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("URI_KIN")) - CDec(m_seqskDr.Item("IKKATUZEI")))

                '今回消費税額
                lblKonkaiZei.BackColor = CtlDef.lockedBackColor
                lblKonkaiZei.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("IKKATUZEI")))

                '今回売上額(税込)
                lblKonkaiUri_Komi.BackColor = CtlDef.lockedBackColor
                lblKonkaiUri_Komi.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("URI_KIN")))

                '今回請求額
                lblKonkaiZan.BackColor = CtlDef.lockedBackColor
                lblKonkaiZan.Text = Com06.ToCurrency(CDec(m_seqskDr.Item("KONZAN")))

                '発行区分
                lblHakkoKbn.BackColor = CtlDef.lockedBackColor
                ' A SEIQ_FL of 1 shows 発行済, and every other value, 0 included, shows 未発行.
                If CInt(m_seqskDr.Item("SEIQ_FL")) = 1 Then
                    lblHakkoKbn.Text = "発行済"
                Else
                    lblHakkoKbn.Text = "未発行"
                End If

                '得意先締日
                lblTokskSeiqSimYmd.Text = "(" + Com06.ToYMDFormat(Com06.Com06_99toDD(CStr(m_seqskDr.Item("SEIQ_SIM_YMD"))), Com06.FORMAT_DATE_TYPE.JP_MD) + "締切分)"
            End If

            '事業所
            lblJigyoRm.BackColor = CtlDef.lockedBackColor
            lblJigyoRm.Text = CStr(m_seqskDr.Item("JIGYOU_RM"))

            With spd1_Sheet1
                '非表示列
                .Columns(enmCol.DenBnrCd).Visible = False
                .Columns(enmCol.DataNo).Visible = False
                .Columns(enmCol.JDataNo).Visible = False
                ' Clearing to zero and then sizing to the source row count leaves one empty row
                ' per detail row. Each total or heading row later inserted with AddRows grows the
                ' sheet, so at the end the row count equals iDataCnt and no empty rows remain.
                .RowCount = 0
                '---------------------------------------------------------------------------------
                'Add行
                .RowCount = MDL_FK26_SEIQ.gdtFK26_Meisai.Rows.Count

                ' Digit counts for quantity and unit price come from FK01 settings, while the
                ' day-count and off-day columns show whole numbers; each cast assumes the designer
                ' gave these columns a CurrencyCellType.
                CType(.Columns(enmCol.Sur).CellType, FarPoint.Win.Spread.CellType.CurrencyCellType).DecimalPlaces = FK01.gKetaSUR_SYOSU_DISP
                CType(.Columns(enmCol.Tanka).CellType, FarPoint.Win.Spread.CellType.CurrencyCellType).DecimalPlaces = FK01.gKetaTANKA_SYOSU_DISP
                CType(.Columns(enmCol.Nissu).CellType, FarPoint.Win.Spread.CellType.CurrencyCellType).DecimalPlaces = 0
                CType(.Columns(enmCol.OffYmd).CellType, FarPoint.Win.Spread.CellType.CurrencyCellType).DecimalPlaces = 0

                ' iDataCnt is the sheet row being written. It runs ahead of i by the number of
                ' total and heading rows inserted so far.
                iDataCnt = 0
                m_denKei = 0
                m_denZei = 0
                m_tokskKei = 0
                m_tokskZei = 0
                m_genbaKei = 0
                m_genbaZei = 0
                ' m_nyuKei is also zeroed at each customer or site change, so each payment total
                ' row shows only the payment lines of its own group.
                m_nyuKei = 0
                '--------------------------------------------------------------------------------
                For i As Integer = 0 To .Rows.Count - 1
                    '*******************************************************************
                    '
                    '   明細表示
                    '
                    '*******************************************************************
                    Dim nowRow As DataRow = MDL_FK26_SEIQ.gdtFK26_Meisai.Rows(i)           ' この行
                    ' 初行(i = 0)のときprevRow=Nothing
                    Dim prevRow As DataRow                                   ' 前行
                    ' prevRow stays Nothing for the first row, and each comparison below tests i =
                    ' 0 first with OrElse, so prevRow is never read while Nothing. The For bound
                    ' was fixed when the loop started, so inserted sheet rows add no iterations
                    ' and i always indexes the source table.
                    If i = 0 Then
                        prevRow = Nothing
                    Else
                        prevRow = MDL_FK26_SEIQ.gdtFK26_Meisai.Rows(i - 1)
                    End If
                    ' (初行)、あるいは、得意先OR現場が前行と異なるとき
                    If i = 0 OrElse CStr(prevRow.Item("TOKSK_CD")) <> CStr(nowRow.Item("TOKSK_CD")) Then
                        ' On a customer change, the finished site's total row and the new site's
                        ' heading are inserted, then all running totals restart. If the insert
                        ' fails, the helper has already shown its message, so Exit Try leaves
                        ' strMsg empty and the method returns -255.
                        If Spd_ChangeTokskGenba(prevRow, nowRow, iDataCnt) < 0 Then
                            Exit Try
                        End If
                        m_tokskKei = 0
                        m_tokskZei = 0
                        m_genbaKei = 0
                        m_genbaZei = 0
                        m_denKei = 0
                        m_denZei = 0
                        m_nyuKei = 0
                    ElseIf CStr(prevRow.Item("GENBA_CD")) <> CStr(nowRow.Item("GENBA_CD")) Then
                        ' On a site change within the same customer, the same rows are inserted,
                        ' but the customer totals keep accumulating.
                        If Spd_ChangeTokskGenba(prevRow, nowRow, iDataCnt) < 0 Then
                            Exit Try
                        End If
                        m_genbaKei = 0
                        m_genbaZei = 0
                        m_denKei = 0
                        m_denZei = 0
                        m_nyuKei = 0
                    ElseIf CInt(prevRow.Item("DATA_NO")) <> CInt(nowRow.Item("DATA_NO")) OrElse
                       (CInt(prevRow.Item("DATA_NO")) = CInt(nowRow.Item("DATA_NO")) AndAlso CStr(prevRow.Item("DEN_BNR_CD")) <> CStr(nowRow.Item("DEN_BNR_CD"))) Then
                        ' A new DATA_NO, or the same DATA_NO with another document class, starts a
                        ' new document. Only the document totals restart, and no row is inserted
                        ' here.
                        m_denKei = 0
                        m_denZei = 0
                    End If

                    '-------------------------------------------------------
                    'Spread非表示項目
                    '-------------------------------------------------------
                    .Cells(iDataCnt, enmCol.DenBnrCd).Value = CStr(nowRow.Item("DEN_BNR_CD"))
                    ' These hidden cells carry the keys that the double-click handler reads back.
                    ' Column 0 is also tested below to choose sales, tax or payment handling.
                    .Cells(iDataCnt, enmCol.DataNo).Value = CInt(nowRow.Item("DATA_NO"))
                    .Cells(iDataCnt, enmCol.JDataNo).Value = CLng(nowRow.Item("JDATA_NO"))

                    '年月日
                    If i = 0 OrElse (i <> 0 AndAlso CStr(prevRow.Item("SORT_YMD")) <> CStr(nowRow.Item("SORT_YMD"))) Then
                        ' The date, order number and document number are written only when they
                        ' differ from the previous source row, so repeats within a run show blank.
                        ' The comparison ignores inserted rows, so the first line under a new site
                        ' heading can still show a blank date.
                        .Cells(iDataCnt, enmCol.Ymd).Text = Com06.Com06_DayFmt(CStr(nowRow.Item("SORT_YMD")))
                    End If
                    '受注NO
                    If i = 0 OrElse (i <> 0 AndAlso CLng(prevRow.Item("JDATA_NO")) <> CLng(nowRow.Item("JDATA_NO"))) Then
                        ' An order number that is blank after trimming is shown as ---.
                        If CStr(nowRow.Item("JYU_NO")).Trim = "" Then
                            .Cells(iDataCnt, enmCol.JyuNo).Text = "---"
                        Else
                            .Cells(iDataCnt, enmCol.JyuNo).Text = CStr(nowRow.Item("JYU_NO"))
                        End If
                    End If
                    '伝票NO
                    If i = 0 OrElse (i <> 0 AndAlso CInt(prevRow.Item("DEN_NO")) <> CInt(nowRow.Item("DEN_NO"))) Then
                        .Cells(iDataCnt, enmCol.DenNo).Text = CStr(nowRow.Item("DEN_NO"))
                    End If
                    '品名
                    .Cells(iDataCnt, enmCol.Hinmei).Text = CStr(nowRow.Item("HIN_NM1")) + " " + CStr(nowRow.Item("KIKAKU"))

                    ' Column 0 was just set to DEN_BNR_CD. A value of 5 takes the sales path, 9
                    ' takes the billing-time tax path, and any other value, 6 included, takes the
                    ' payment path.
                    If CStr(.Cells(iDataCnt, 0).Value) = "5" Then
                        '売上
                        If CInt(nowRow.Item("LINE_NO")) >= FK01.gunyTAX_LAST_LINE_NO Then
                            '消費税行のとき
                            '消費税
                            .Cells(iDataCnt, enmCol.Ikkatuzei).Value = CDec(nowRow.Item("IKKATUZEI"))
                            .Cells(iDataCnt, enmCol.Kazei).Text = CStr(nowRow.Item("KAZEI_RM"))
                            .Cells(iDataCnt, enmCol.Zeirit).Value = CInt(nowRow.Item("ZEIRIT"))

                            ' A line whose LINE_NO reaches FK01.gunyTAX_LAST_LINE_NO shows only
                            ' tax, tax class and rate. Its tax goes into the document, site and
                            ' customer tax totals, while its KIN is added to no amount total.
                            m_denZei += CDec(nowRow.Item("IKKATUZEI"))
                            m_genbaZei += CDec(nowRow.Item("IKKATUZEI"))
                            m_tokskZei += CDec(nowRow.Item("IKKATUZEI"))
                        Else
                            '種別
                            .Cells(iDataCnt, enmCol.HinSyuRm).Text = CStr(nowRow.Item("HIN_SYU_RM"))

                            '数量
                            .Cells(iDataCnt, enmCol.Sur).Value = CDec(nowRow.Item("SUR"))
                            ' For GYO_SYU_FL 2, the unit price is shown only when HOSYO_TYPE_FL is
                            ' 1 and left blank otherwise; every other line kind always shows it.
                            If CInt(nowRow.Item("GYO_SYU_FL")) = 2 Then
                                If CInt(nowRow.Item("HOSYO_TYPE_FL")) = 1 Then
                                    '単価
                                    .Cells(iDataCnt, enmCol.Tanka).Value = CDec(nowRow.Item("TANKA"))
                                Else
                                    .Cells(iDataCnt, enmCol.Tanka).Value = ""
                                End If
                            Else
                                '単価
                                .Cells(iDataCnt, enmCol.Tanka).Value = CDec(nowRow.Item("TANKA"))
                            End If

                            '売上金額
                            .Cells(iDataCnt, enmCol.UriKin).Value = CDec(nowRow.Item("KIN"))

                            ' The line's own tax is displayed only for TAX_PROC_FL 4, but
                            ' IKKATUZEI is added to the tax totals below whatever the flag is.
                            If CInt(nowRow.Item("TAX_PROC_FL")) = 4 Then
                                '消費税
                                .Cells(iDataCnt, enmCol.Ikkatuzei).Value = CDec(nowRow.Item("IKKATUZEI"))
                            End If

                            '期間
                            If CInt(nowRow.Item("GYO_SYU_FL")) = 0 AndAlso
                               CInt(nowRow.Item("HIN_SYU_BNR")) >= 101 Then
                                ' Period text is empty when both ends are blank, shows only the
                                ' start date when the end is blank, and otherwise shows start～end.
                                ' Substring(2) drops the first two characters of each formatted
                                ' date.
                                If CStr(nowRow.Item("KIKAN_FROM")).Trim() = "" AndAlso CStr(nowRow.Item("KIKAN_TO")).Trim = "" Then
                                    .Cells(iDataCnt, enmCol.Kikan).Text = ""
                                ElseIf CStr(nowRow.Item("KIKAN_TO")).Trim = "" Then
                                    .Cells(iDataCnt, enmCol.Kikan).Text = Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_FROM"))).Substring(2)
                                Else
                                    .Cells(iDataCnt, enmCol.Kikan).Text = Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_FROM"))).Substring(2) _
                                                                         + "～" _
                                                                         + Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_TO"))).Substring(2)
                                End If

                                ' Above 101, the day count is left blank when both TUKISU and
                                ' NISSU are non-zero and shown otherwise, including a zero. At
                                ' exactly 101 it is shown only when non-zero.
                                If CInt(nowRow.Item("HIN_SYU_BNR")) > 101 Then
                                    If CInt(nowRow.Item("TUKISU")) <> 0 AndAlso CInt(nowRow.Item("NISSU")) <> 0 Then
                                        .Cells(iDataCnt, enmCol.Nissu).Value = ""
                                    Else
                                        .Cells(iDataCnt, enmCol.Nissu).Value = CDec(nowRow.Item("NISSU"))
                                    End If
                                    ' The off-day count is computed only when both period ends
                                    ' exist. OFF_YMD is split on single spaces into a list that
                                    ' FK21.Get_OffNissu receives with the period ends; a blank
                                    ' OFF_YMD gives an empty list.
                                    If CStr(nowRow.Item("KIKAN_FROM")).Trim() <> "" AndAlso CStr(nowRow.Item("KIKAN_TO")).Trim <> "" Then
                                        Dim cls_OffNissu As New List(Of String)
                                        Dim iNissu As Decimal
                                        If CStr(nowRow.Item("OFF_YMD")).Trim <> "" Then
                                            Dim OffNissu As String() = CStr(nowRow.Item("OFF_YMD")).Trim.Split(" "c)
                                            For cCnt As Integer = 0 To OffNissu.Length - 1
                                                cls_OffNissu.Add(OffNissu(cCnt))
                                            Next
                                        End If
                                        iNissu = FK21.Get_OffNissu(cls_OffNissu, CStr(nowRow.Item("KIKAN_FROM")), CStr(nowRow.Item("KIKAN_TO")))

                                        '休機
                                        .Cells(iDataCnt, enmCol.OffYmd).Value = iNissu
                                    End If
                                ElseIf CInt(nowRow.Item("HIN_SYU_BNR")) = 101 AndAlso CDec(nowRow.Item("NISSU")) <> 0 Then
                                    .Cells(iDataCnt, enmCol.Nissu).Value = CDec(nowRow.Item("NISSU"))
                                End If
                            ElseIf CInt(nowRow.Item("GYO_SYU_FL")) = 2 AndAlso
                                   CInt(nowRow.Item("HOSYO_TYPE_FL")) = 1 Then
                                ' The same period rules apply as above, with an extra case for a
                                ' missing start date, where ten spaces stand in front of the end
                                ' date.
                                If CStr(nowRow.Item("KIKAN_FROM")).Trim() = "" AndAlso CStr(nowRow.Item("KIKAN_TO")).Trim = "" Then
                                    .Cells(iDataCnt, enmCol.Kikan).Text = ""
                                ElseIf CStr(nowRow.Item("KIKAN_TO")).Trim = "" Then
                                    .Cells(iDataCnt, enmCol.Kikan).Text = Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_FROM"))).Substring(2)
                                ElseIf CStr(nowRow.Item("KIKAN_FROM")).Trim = "" Then
                                    .Cells(iDataCnt, enmCol.Kikan).Text = _
                                        "          " + Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_TO"))).Substring(2)
                                Else
                                    .Cells(iDataCnt, enmCol.Kikan).Text = Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_FROM"))).Substring(2) _
                                                + "～" _
                                                + Com06.Com06_DayFmt(CStr(nowRow.Item("KIKAN_TO"))).Substring(2)
                                End If
                                ' Here the day count appears only when it is non-zero.
                                If CDec(nowRow.Item("NISSU")) <> 0 Then
                                    .Cells(iDataCnt, enmCol.Nissu).Value = CDec(nowRow.Item("NISSU"))
                                End If
                            End If

                            '課税区分
                            .Cells(iDataCnt, enmCol.Kazei).Text = CStr(nowRow.Item("KAZEI_RM"))
                            .Cells(iDataCnt, enmCol.Zeirit).Value = CInt(nowRow.Item("ZEIRIT"))

                            ' Remarks are shown only for GYO_SYU_FL 0 item lines.
                            If CInt(nowRow.Item("GYO_SYU_FL")) = 0 Then
                                '備考
                                .Cells(iDataCnt, enmCol.Bikou).Text = CStr(nowRow.Item("BIKOU"))
                            End If

                            ' Each item line adds KIN and IKKATUZEI at all three levels. For
                            ' example, KIN 5000 with tax 500 raises m_denKei, m_genbaKei and
                            ' m_tokskKei by 5000 each, and each matching tax total by 500.
                            m_denKei += CDec(nowRow.Item("KIN"))
                            m_denZei += CDec(nowRow.Item("IKKATUZEI"))
                            m_genbaKei += CDec(nowRow.Item("KIN"))
                            m_genbaZei += CDec(nowRow.Item("IKKATUZEI"))
                            m_tokskKei += CDec(nowRow.Item("KIN"))
                            m_tokskZei += CDec(nowRow.Item("IKKATUZEI"))

                        End If
                    Else
                        ' Billing-time tax rows add only to m_denZei, so their tax reaches a total
                        ' row only through the class 9 branch of Spd_ChangeTokskGenba.
                        If CStr(.Cells(iDataCnt, 0).Value) = "9" Then

                            '20170719 ７２時間処理エラーNO.26
                            .Cells(iDataCnt, enmCol.Ikkatuzei).Value = CDec(nowRow.Item("IKKATUZEI"))
                            .Cells(iDataCnt, enmCol.Kazei).Text = CStr(nowRow.Item("KAZEI_RM"))
                            .Cells(iDataCnt, enmCol.Zeirit).Value = CInt(nowRow.Item("ZEIRIT"))
                            .Cells(iDataCnt, enmCol.Bikou).Text = CStr(nowRow.Item("BIKOU"))
                            m_denZei += CDec(nowRow.Item("IKKATUZEI"))    '税
                        Else
                            '入金額
                            .Cells(iDataCnt, enmCol.NyuKin).Value = CDec(nowRow.Item("KIN"))
                            .Cells(iDataCnt, enmCol.Bikou).Text = CStr(nowRow.Item("BIKOU"))
                            ' Payment amounts go into the document total and into m_nyuKei, which
                            ' the payment total row prints; they never reach the site or customer
                            ' totals.
                            m_denKei += CDec(nowRow.Item("KIN"))
                            m_nyuKei += CDec(nowRow.Item("KIN"))
                        End If

                    End If
                    '伝区
                    .Cells(iDataCnt, enmCol.DenkuNm).Text = (CStr(nowRow.Item("DENKU_RM")))
                    ' This index advances once per source row here. Total and heading rows advance
                    ' it inside Spd_ChangeTokskGenba through the ByRef argument.
                    iDataCnt = iDataCnt + 1

                    ' When a progress form exists, it counts one step per source row, and DoEvents
                    ' lets its cancel button be clicked mid-loop. A cancel stops before the final
                    ' total row is written and returns -255 with a notice.
                    If Not (MDL_DL18_Main.m_frmSyori Is Nothing) Then
                        'プログレスフォームのカウンタを１ステップ進める
                        MDL_DL18_Main.m_frmSyori.CountUp(1)
                        ' プログレスバーの表示を更新する
                        Application.DoEvents()
                        If MDL_DL18_Main.m_frmSyori.CancelClicked Then
                            strMsg = "処理を中止しました。"
                            Exit Try
                        End If
                    End If

                Next

                '-------------------------------------------------------------------------------------
                '最終現場計表示
                If MDL_FK26_SEIQ.gdtFK26_Meisai.Rows.Count > 0 Then
                    ' After the loop, the last source row stands as prevRow and nowRow is Nothing,
                    ' so only the final site's total row is inserted, with no heading after it.
                    ' When the table has no rows, nothing is inserted.
                    Dim prevRow As DataRow = MDL_FK26_SEIQ.gdtFK26_Meisai.Rows(MDL_FK26_SEIQ.gdtFK26_Meisai.Rows.Count - 1)           ' 最終行
                    Dim nowRow As DataRow = Nothing
                    If Spd_ChangeTokskGenba(prevRow, nowRow, iDataCnt) < 0 Then
                        Exit Try
                    End If
                End If
                '-------------------------------------------------------------------------------------
            End With
            '================================================
            '正常時処理
            '================================================
            iResult = 0
        Catch ex As Exception
            strMsg = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
        Finally
            ' Failures inside Spd_ChangeTokskGenba are shown there rather than here, since they
            ' leave strMsg empty.
            If strMsg <> "" Then
                MessageBox.Show(strMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        '================================================
        '戻り
        '================================================
        Return iResult
    End Function


    Private Function Spd_ChangeDenpyo(ByRef PI_prevRow As DataRow, ByRef PI_nowRow As DataRow, ByRef PO_spdIdx As Integer) As Integer
        Dim strMSGBOX As String = ""        ' MsgBox表示文字列
        Dim iResult As Integer = -255      ' ファンクション戻り
        Const thisMethodName As String = "Spd_ChangeDenpyo"

        Try
            With Me.spd1_Sheet1

                ' Writes a document total row for prevRow at PO_spdIdx and advances the index by
                ' one. When prevRow is Nothing, nothing changes and 0 is returned.
                If Not PI_prevRow Is Nothing Then
                    '-------------------------------------------------------------------
                    '前伝票を書き出す
                    '-------------------------------------------------------------------
                    '行挿入(空行)
                    .AddRows(PO_spdIdx, 1)
                    ' The gray fill covers only Hinmei through Bikou, leaving the key columns
                    ' uncolored, while the blue text applies to the whole row.
                    .Cells(PO_spdIdx, enmCol.Hinmei, PO_spdIdx, enmCol.Bikou).BackColor = System.Drawing.Color.LightGray
                    'フォント色変更
                    .Rows(PO_spdIdx).ForeColor = Color.Blue
                    ' DEN_BNR_CD and DATA_NO are copied from the finished document, so column 0
                    ' then decides whether m_denKei goes into the sales column or the payment
                    ' column.
                    .Cells(PO_spdIdx, enmCol.DenBnrCd).Value = CStr(PI_prevRow.Item("DEN_BNR_CD"))
                    .Cells(PO_spdIdx, enmCol.DataNo).Value = CInt(PI_prevRow.Item("DATA_NO"))
                    '------------------------------------------
                    '品名
                    '------------------------------------------
                    .Cells(PO_spdIdx, enmCol.Hinmei).Text = "伝票計"

                    If CStr(.Cells(PO_spdIdx, 0).Value) = "5" Then
                        .Cells(PO_spdIdx, enmCol.UriKin).Value = Me.m_denKei

                    Else
                        '------------------------------------------
                        '入金額
                        '------------------------------------------
                        .Cells(PO_spdIdx, enmCol.NyuKin).Value = Me.m_denKei

                    End If


                    PO_spdIdx = PO_spdIdx + 1

                End If


            End With
            '================================================
            '正常終了
            '================================================
            iResult = 0
            '================================================
            '異常終了
            '================================================
        Catch ex As Exception
            strMSGBOX = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
            '================================================
            '終了処理
            '================================================
        Finally
            If strMSGBOX <> "" Then
                MessageBox.Show(strMSGBOX, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return iResult
    End Function
    Private Function Spd_ChangeTokskGenba(ByRef prevRow As DataRow, ByRef nowRow As DataRow, ByRef iDataCnt As Integer) As Integer

        Dim strMSGBOX As String = ""        ' MsgBox表示文字列
        Dim iResult As Integer = -255       ' ファンクション戻り
        Const thisMethodName As String = "Spd_ChangeTokskGenba"

        ' Inserts up to three rows at iDataCnt and advances it past them: the total for the group
        ' that prevRow ends, then a heading for the site that nowRow starts. For example, a class
        ' 9 prevRow with m_genbaKei 12000 and a following nowRow inserts a site total, a tax total
        ' and a heading, moving iDataCnt by 3.
        Try
            With Me.spd1_Sheet1
                'まず、前に書き出す
                If prevRow IsNot Nothing Then
                    '合計行挿入(空行)
                    .AddRows(iDataCnt, 1)
                    ' Total rows get no DATA_NO, so double-clicking one stops at the empty DataNo
                    ' check in the click handler.
                    .Rows(iDataCnt).BackColor = System.Drawing.Color.LightGray
                    '緑色
                    .Rows(iDataCnt).ForeColor = Color.Green

                    ' The kind of total depends only on the class of the group's last row. A site
                    ' whose rows end with a payment shows only m_nyuKei, even if it also had sales
                    ' lines.
                    If CStr(prevRow.Item("DEN_BNR_CD")) = "6" Then
                        .Cells(iDataCnt, enmCol.Hinmei).Text = "　　　【入　金　計】"
                        '入金額計表示
                        .Cells(iDataCnt, enmCol.NyuKin).Value = Me.m_nyuKei

                    ElseIf CStr(prevRow.Item("DEN_BNR_CD")) = "9" Then
                        '請求時税
                        If m_genbaKei = Decimal.Zero Then
                            ' When the site had no item amounts, only the billing-time tax total
                            ' is written. Otherwise, a site amount total without tax comes first
                            ' and the tax total follows on a second row. m_denZei holds only the
                            ' tax since the last document change.
                            .Cells(iDataCnt, enmCol.Hinmei).Text = "　　　【請求時税計】"
                            .Cells(iDataCnt, enmCol.Ikkatuzei).Value = Me.m_denZei
                        Else
                            '現場計
                            .Cells(iDataCnt, enmCol.Hinmei).Text = "　　　【現　場　計】"
                            .Cells(iDataCnt, enmCol.UriKin).Value = Me.m_genbaKei

                            iDataCnt = iDataCnt + 1
                            '行挿入(空行)
                            .AddRows(iDataCnt, 1)
                            .Rows(iDataCnt).BackColor = System.Drawing.Color.LightGray
                            '緑色
                            .Rows(iDataCnt).ForeColor = Color.Green
                            .Cells(iDataCnt, enmCol.Hinmei).Text = "　　　【請求時税計】"
                            .Cells(iDataCnt, enmCol.Ikkatuzei).Value = Me.m_denZei


                        End If

                    Else
                        '現場計
                        .Cells(iDataCnt, enmCol.Hinmei).Text = "　　　【現　場　計】"
                        ' In the ordinary case, one row shows both the site's amount total and its
                        ' tax total.
                        .Cells(iDataCnt, enmCol.UriKin).Value = Me.m_genbaKei
                        '消費税
                        .Cells(iDataCnt, enmCol.Ikkatuzei).Value = Me.m_genbaZei

                    End If
                    iDataCnt = iDataCnt + 1

                End If

                ' nowRow is Nothing only in the closing call after the loop, so that call adds no
                ' heading.
                If nowRow IsNot Nothing Then
                    '現場見出し行挿入(空行)
                    .AddRows(iDataCnt, 1)

                    '緑色
                    .Rows(iDataCnt).ForeColor = Color.Green

                    '品名
                    .Cells(iDataCnt, enmCol.Hinmei).Text = "【" + CStr(nowRow.Item("GENBA_NM1")) + " " + CStr(nowRow.Item("GENBA_NM2")) + "】"

                    iDataCnt = iDataCnt + 1

                End If
            End With
            '================================================
            '正常終了
            '================================================
            iResult = 0
            '================================================
            '異常終了
            '================================================
        Catch ex As Exception
            strMSGBOX = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
            '================================================
            '終了処理
            '================================================
        Finally
            If strMSGBOX <> "" Then
                MessageBox.Show(strMSGBOX, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Double_Click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub spd1_CellDoubleClick(ByVal sender As Object, ByVal e As FarPoint.Win.Spread.CellClickEventArgs) Handles spd1.CellDoubleClick
        Const thisMethodName As String = "spd1_CellDoubleClick"
        Const MSGBOX_TITLE As String = "請求書"
        Dim ptrHWnd As IntPtr                   ' 起動中PGのハンドル
        Dim iKengen As Integer
        Dim strWk As String = ""                ' MSGBOX表示用

        Try
            ' The form stays disabled with a wait cursor for the whole launch and is re-enabled in
            ' Finally, whichever exit is taken.
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor

            Dim iRet As Integer
            Dim strParam As String                  ' 起動するPGへの引数
            Dim PGFil As String
            Dim strPgFil As String
            Dim strDataNo As String

            '伝票分類
            Dim strDenbnr As String = Trim(spd1_Sheet1.Cells(e.Row, enmCol.DenBnrCd).Text)
            '伝票番号が999999999のときは売上とする
            If CInt(spd1_Sheet1.Cells(e.Row, enmCol.DenNo).Value) = 999999999 Then
                ' A document number of 999999999 forces the sales program whatever the class
                ' column holds.
                strDenbnr = "5"
            End If

            Dim strExeFN As String
            Dim strInpPGID As String
            Dim strTitle As String

            '売上
            If strDenbnr = "5" Then
                ' Class 5 opens D11 through FkHb_D11.exe, and every other class, 9 and 6 included,
                ' opens D71.
                strInpPGID = "D11"
                strTitle = "売上"
                strExeFN = "FkHb_D11.exe"
            Else
                '入金
                strInpPGID = "D71"
                strTitle = "入金"
                strExeFN = "FkHb_D71.exe"
            End If

            '権限取得
            iRet = FK01.FK01_GetKengen(strInpPGID, FK01.gstrInpMan, iKengen, strWk)
            ' A non-zero result ends the handler, and any text the call left in strWk is shown by
            ' Finally.
            If iRet <> 0 Then
                Exit Try
            End If
            '呼び出しPGのパスを求める
            Dim strPGDirPath As String = ""
            Call Com05.Com05_PathBuild(FK01.gstrExeDirNm, strExeFN, strPGDirPath)

            '権限チェック
            '修正権限または照会権限があるとき実行
            If Not (FK01.FK01_Kengen_CanEdit(iKengen) Or FK01.FK01_Kengen_CanSyokai(iKengen)) Then
                Exit Try
            End If

            strDataNo = Trim(spd1_Sheet1.Cells(e.Row, enmCol.DataNo).Text)
            ' Heading and total rows never receive a DataNo, so double-clicking them does nothing
            ' further.
            If strDataNo = "" Then
                Exit Try
            End If

            '起動するPGへの引数の設定
            strParam = FK01.gstrKaiCd + " " + FK01.gstrInpMan + " " + FK01.gstrTanmatu + " " + FK01.gstrTanmatuName + " 0 即時修正 " + strDataNo

            '呼ぶ前に起動していないか調べる。
            iRet = FK01.FK01_FncCheckHyojiPG(strInpPGID, ptrHWnd, strWk)
            ' The launched program receives FK01 globals, then 0, the mode word 即時修正 and the
            ' DATA_NO, all joined by single spaces. A negative check result is a failure of the
            ' check itself, and 15 means the input program is already showing on this terminal.
            If iRet < 0 Then
                '共通関数エラー
                Exit Try
            End If
            If iRet = 15 Then
                '既に表示中
                MessageBox.Show(strTitle + "入力画面は表示中です。先に" + strTitle + "入力画面を閉じてください", MSGBOX_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Try
            End If

            '起動PGの登録
            Dim pgid As String
            Dim blnWk As Boolean
            PGFil = ""
            strPgFil = ""
            pgid = strInpPGID
            blnWk = False
            ' The program ID is registered before launch. A positive result means another terminal
            ' holds it, and the message names the strPgFil value returned by the call; a negative
            ' result ends with whatever text the call left in strWk.
            iRet = FK01.FK01_FncEntry_PGID(pgid, PGFil, strPgFil, strWk, blnWk)

            If iRet <> 0 Then
                If iRet > 0 Then
                    strWk = "他の端末で 『" + strPgFil + "』 が起動されているため、" + vbCrLf _
                    + "この端末で 『" + strTitle + "入力』 を起動することはできません。"

                End If
                Exit Try
            End If

            '********************************************************
            '子プロセス起動
            If Process.Start(strPGDirPath, strParam) Is Nothing Then
                ' Process.Start returns Nothing when no new process was started, and the failure
                ' text is placed in front of anything already in strWk.
                strWk = "プログラムの起動に失敗しました。" + vbCrLf + strWk
                Exit Try
            End If

            ' Polls every 100 ms until ReadPgHandle returns 0, meaning the program has recorded
            ' its window handle. A result of 15 retries, and after the 51st miss, about five
            ' seconds, the wait ends with no message. Any other result ends the handler.
            Dim iGetCount As Integer = 0
            Do While (True)
                '0.1秒待つ
                System.Threading.Thread.Sleep(100)
                iRet = ReadPgHandle(strInpPGID, strWk)

                '起動済
                If iRet = 0 Then
                    Exit Do
                End If
                '未起動のときは待ち続ける
                If iRet = 15 Then
                    iGetCount = iGetCount + 1
                    If iGetCount > 50 Then
                        Exit Do
                    End If
                    Continue Do
                End If
                Exit Try
            Loop

            Exit Try

        Catch ex As Exception
            strWk = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
        Finally
            Me.Enabled = True
            Me.Cursor = Cursors.Default

            If strWk <> "" Then
                MessageBox.Show(strWk, MSGBOX_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub
    '''<summary>
    ''' 起動PGのハンドル確認関数
    ''' </summary>
    ''' <param name="PI_PgId">起動するプログラムID(I)</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ(O)</param>
    ''' <returns>戻り(0):該当レコードあり (15):該当レコードなし (-255):エラー</returns>
    ''' <remarks></remarks>
    Private Function ReadPgHandle(ByVal PI_PgId As String,
                                 ByRef PO_ErrMsg As String) As Integer
        Const THIS_METHOD_NAME As String = "ReadPgHandle"

        Dim enmResult As Com01Def.Com01Err
        Dim strSQL As String        ' SQL文
        Dim ds As DataSet = Nothing        ' データセット

        ' 戻り値(0:起動済, 15:未起動, -255:エラー)
        Dim iResult As Integer = -255

        Try
            '================================================
            ' 初期化
            '================================================
            PO_ErrMsg = ""
            ' The ID is trimmed before use, and an empty ID returns -255 with a message.
            PI_PgId = Trim(PI_PgId)

            '================================================
            ' 主処理
            '================================================
            PO_ErrMsg = ""
            If PI_PgId = "" Then
                PO_ErrMsg = "プログラムIDが指定されていません。"
                Exit Try
            End If

            '起動中のPGがあるか？
            strSQL = ""
            ' A row counts only with a non-zero HWND together with a matching program ID, this
            ' terminal's ID and the company code. Single quotes in each value are doubled before
            ' the value is embedded in the SQL text.
            strSQL = strSQL & "SELECT HWND FROM C14_ACTIVE_PG "
            strSQL = strSQL & " WHERE"
            strSQL = strSQL & "   HWND <> 0 AND "
            strSQL = strSQL & "   PG_ID = '" & Replace(PI_PgId, "'", "''") & "' AND "
            strSQL = strSQL & "   TANID = '" & Replace(FK01.gstrTanmatu, "'", "''") & "' AND "
            strSQL = strSQL & "   KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' "

            ds = New DataSet()
            enmResult = FK01.gcnnMain.ExecuteAdapter(strSQL, ds, "")
            ' Negative results from ExecuteAdapter count as failures. Com01Err.Inv gives 15 for no
            ' matching row, and any other non-negative result gives 0.
            If CInt(enmResult) < 0 Then
                PO_ErrMsg = "起動PGテーブルの読み込みに失敗しました。"
                Exit Try
            End If
            If enmResult = Com01Def.Com01Err.Inv Then
                '該当レコードが無いとき
                iResult = 15
                Exit Try
            Else
                '該当レコードがあるとき
                iResult = 0
            End If

            '================================================
            ' 正常終了
            '================================================
            Exit Try

            '================================================
            ' エラー処理
            '================================================
        Catch ex As Exception
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                              + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
        Finally
            ' The message is shown here and also handed back through PO_ErrMsg.
            If PO_ErrMsg <> "" Then
                MessageBox.Show(PO_ErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return iResult
    End Function

End Class
