''' <summary>
''' Gathers the data for printing invoices for a set of billing destinations, checks that they may
''' still be issued, marks them issued, and keeps the invoice print options per login user.
''' m_dtPrintOn must hold the chosen destinations and m_Joken the options. GetData_Seiqsyo runs four
''' or five SQL loaders into the shared DataSet m_dsSeq and then builds SeqskDen from SeqJyuSort,
''' counting progress and checking for cancel between steps. CheckSimeGoKousin tests the closing
''' state of the same destinations, and the UpdateFl methods set SEIQ_FL inside one transaction.
''' Every function returns 0 on success and -255 otherwise.
''' </summary>
Module MDL_DL18_001

    Public Enum enmKoSort
        TokskYmd
        YmdToksk
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0, 1 and 2. WriteUnyo_Kyoyu stores these integers and
    ''' ReadUnyo_Kyoyu casts them back, so reordering or inserting members changes what saved
    ''' settings mean. A stored number outside 0 to 2 is still cast in without a range check.
    ''' </summary>
    Public Enum enmInjiDecimalZero
        Nasi        '0は印字しない
        Zero        '0と表示
        Space       '空白で表示（デフォルト）
    End Enum

    ''' <summary>
    ''' Holds the conditions and print options of one invoice run. Its thirteen boolean print
    ''' options and three enum options are exactly the sixteen values that ReadUnyo_Kyoyu and
    ''' WriteUnyo_Kyoyu exchange, always through the global m_Joken rather than through an instance
    ''' passed to them.
    ''' </summary>
    Public Structure Joken
        Dim SimeYmd As String                   '締め処理年月日
        Dim HakkoKbn As MDL_FK26_SEIQ.enmFk26HakkoKbn             '発行区分
        Dim HakkoYmd As String                  '発行年月日
        Dim Sort As MDL_FK26_SEIQ.enmFk26Sort                     '出力順(0：得意先順【コード】、1：旧得意先順【読み】）
        Dim onlyPreSime As Boolean              '前回締め済のものを発行する(20130403 追加)
        Dim WRRenkeiOnly As Boolean             'WR連携請求先のみ(20131001 追加)
        ''' <summary>
        ''' Initialize fills this with gstrInpJigyou only when gunyKNSK_INIT_JIGYOU equals
        ''' FKDef.genmKnskInitJigyou.LoginJigyou, and otherwise leaves it empty.
        ''' </summary>
        Dim JigyouCd As String                  '事業所CD
        Dim injiKubunKisai As Boolean           '区分負担額印字有無(True:印字有, False:印字無)
        Dim injiTaxInvoiceNo As Boolean         '適格請求書発行事業者の登録番号(T+登録番号)の印字有無
        Dim injiNykMei As Boolean               '「入金明細を印字する」チェックボックス
        Dim injiTekiyo As Boolean               '適用欄を印字する
        Dim injiHakkoYmd As Boolean             '発行年月日を印字する
        Dim injiSeqskAdr As Boolean             '請求先住所を印字する
        Dim injiHinCd As Boolean                '品名欄に品名コードを印字する(True:印字, False:印字しない)
        Dim injiIkkatuKeizoku As Boolean        '一括請求／返却で継続フラグが1:有の伝票を印字する
        Dim injiIkkatuHenkyaku As Boolean       '一括請求／返却で返却されている分も印字する
        Dim injiGotantou As Boolean             '御担当者様を印字する(20111212 追加)
        Dim genbaBetu As Boolean                '現場別に出力する(True:現場別, False:請求先毎)(20130403 追加)
        Dim gokeiUriOnly As Boolean             '合計請求＝0の請求先を請求書出力対象としない(True:出力しない, False:出力する)(20130403 追加)
        Dim FuyoFukumu As Boolean               '付帯データを含める(True:含める, False:含めない)(20130403 追加)
        Dim Jogai As MDL_FK26_SEIQ.enmFk26Jogai                   '除外区分(0:なし、1:前回発行済み、2:発行済み)(20130403 追加)
        Dim SurInjiDecZero As enmInjiDecimalZero                '数量の少数部分に0を印字する(20130403 追加)
        Dim TankaInjiDecZero As enmInjiDecimalZero              '単価の少数部分に0を印字する(20130403 追加)
        ''' <summary>
        ''' NyukinGrpKbn and the six fields below it are assigned by Initialize after ReadUnyo_Kyoyu
        ''' has run, and none of them is among the values WriteUnyo_Kyoyu saves, so each Initialize
        ''' call puts them back to the defaults written there.
        ''' </summary>
        Dim NyukinGrpKbn As String              '入金グループ区分
        Dim chkGokeiSeiqsyo As Boolean
        Dim SeqskCdFr As String
        Dim SeqskCdTo As String
        Dim TokskBnrCd As String
        Dim TanCd As String
        Dim injiTokskTanNm As Boolean
        ''' <summary>
        ''' Sets every field to a default, then calls ReadUnyo_Kyoyu. That routine writes into the
        ''' global m_Joken, not into this instance, so the saved choices land here only when
        ''' Initialize is invoked on m_Joken itself. For the sixteen saved options the values
        ''' assigned before the call are only fallbacks: each enum option keeps its default when the
        ''' stored text is not a number, while each boolean option is overwritten by the read
        ''' whatever it returns, unless a read raises and ends ReadUnyo_Kyoyu early.
        ''' </summary>
        Sub Initialize()
            SimeYmd = ""
            '請求書発行区分
            HakkoKbn = MDL_FK26_SEIQ.enmFk26HakkoKbn.Yet
            HakkoYmd = ""
            Sort = MDL_FK26_SEIQ.enmFk26Sort.SeqskCd
            onlyPreSime = True
            WRRenkeiOnly = False
            If gunyKNSK_INIT_JIGYOU = FKDef.genmKnskInitJigyou.LoginJigyou Then
                JigyouCd = gstrInpJigyou
            Else
                JigyouCd = ""
            End If
            injiKubunKisai = False
            injiTaxInvoiceNo = False
            injiNykMei = False
            injiTekiyo = False
            injiHakkoYmd = False
            injiSeqskAdr = False
            injiHinCd = True
            injiIkkatuKeizoku = False
            injiIkkatuHenkyaku = False
            injiGotantou = False
            genbaBetu = False
            gokeiUriOnly = False
            FuyoFukumu = False
            Jogai = MDL_FK26_SEIQ.enmFk26Jogai.None
            SurInjiDecZero = enmInjiDecimalZero.Space
            TankaInjiDecZero = enmInjiDecimalZero.Space

            'ログインユーザーの請求書出力の表示非表示を初期値設定する(前回の設定を復元する)
            ReadUnyo_Kyoyu()

            NyukinGrpKbn = ""

            chkGokeiSeiqsyo = True
            SeqskCdFr = ""
            SeqskCdTo = ""
            TokskBnrCd = ""
            TanCd = ""
            injiTokskTanNm = True

        End Sub
    End Structure

    ''' <summary>
    ''' Shared result set for one invoice run. Each loader first removes its named table (SeqInfo,
    ''' SeqJyuSort, SeqUriage, SeqZei, SeqNyukin, SeqskDen) and then adds a fresh one, because
    ''' adding a second table under a name already present in a DataSet raises.
    ''' </summary>
    Public m_dsSeq As New DataSet
    ''' <summary>
    ''' The billing destinations chosen for printing; this module reads it and never changes it.
    ''' Each row must supply SEQSK_CD, and CheckSimeGoKousin also reads SEQSK_NM1, SEQSK_NM2,
    ''' SEIQ_SIM_YMD and SIME_TIME. Every loader turns its SEQSK_CD values into a quoted IN list.
    ''' </summary>
    Public m_dtPrintOn As DataTable

    ''' <summary>
    ''' Refers to the same DataTable that GetData_Seiqsyo adds to m_dsSeq as SeqskDen, so both names
    ''' see the same rows.
    ''' </summary>
    Public m_dtSeqskUriDen As DataTable

    ''' <summary>
    ''' データソース（請求書）
    ''' </summary>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetData_Seiqsyo(ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 until the last line of a full pass. Every failure or cancel jumps to the
        ' label at the end, which leaves -255 with the reason in PO_ErrMsg.
        GetData_Seiqsyo = -255

        Try
            PO_ErrMsg = ""
            ' The 6 passed here equals the number of CountUp(0) calls below: one after each of the
            ' five load steps (the deposit step counts even when it is skipped) and one after
            ' SeqskDen is built.
            m_frmSyori.SetBarValue(6, 0, 0)
            ' Each loader sets PO_ErrMsg and returns -255 on failure, and the negative test sends
            ' the run to the exit label with that message kept.
            If GetData_Seiqsyo_SeqInfo(PO_ErrMsg) < 0 Then GoTo GetData_Seiqsyo_Err
            m_frmSyori.CountUp(0)
            ' DoEvents lets the progress form repaint and take a click on its cancel button. A
            ' cancel is noticed only at these checks between steps, never while a query is
            ' running, and it ends the run with -255 and a cancel message.
            Call System.Windows.Forms.Application.DoEvents()
            If m_frmSyori.CancelClicked = True Then
                PO_ErrMsg = "処理を中止しました。"
                GoTo GetData_Seiqsyo_Err
            End If

            ' SeqJyuSort must be loaded here, before the SeqskDen loop further down that reads it.
            If GetData_Seiqsyo_JyuUriage(PO_ErrMsg) < 0 Then GoTo GetData_Seiqsyo_Err
            m_frmSyori.CountUp(0)
            Call System.Windows.Forms.Application.DoEvents()
            If m_frmSyori.CancelClicked = True Then
                PO_ErrMsg = "処理を中止しました。"
                GoTo GetData_Seiqsyo_Err
            End If

            If GetData_Seiqsyo_Uriage(PO_ErrMsg) < 0 Then GoTo GetData_Seiqsyo_Err
            m_frmSyori.CountUp(0)
            Call System.Windows.Forms.Application.DoEvents()
            If m_frmSyori.CancelClicked = True Then
                PO_ErrMsg = "処理を中止しました。"
                GoTo GetData_Seiqsyo_Err
            End If

            If GetData_Seiqsyo_SeiqZei(PO_ErrMsg) < 0 Then GoTo GetData_Seiqsyo_Err
            m_frmSyori.CountUp(0)
            Call System.Windows.Forms.Application.DoEvents()
            If m_frmSyori.CancelClicked = True Then
                PO_ErrMsg = "処理を中止しました。"
                GoTo GetData_Seiqsyo_Err
            End If
            '請求先ソート用売上データ用のSELECT文は一覧と入金明細の作成が終わった後に行わないとおかしくなる

            '入金を印字するにチェックがついている場合のみ読込
            If m_Joken.injiNykMei = True Then
                If GetData_Seiqsyo_Nyukin(PO_ErrMsg) < 0 Then GoTo GetData_Seiqsyo_Err
            Else
                'チェックが無かったときテーブルを初期化する
                With m_dsSeq
                    ' Remove raises when no SeqNyukin table exists yet, so its error is ignored.
                    ' With the deposit option off the table is still recreated, empty and without
                    ' columns, so later readers find it under its name and see zero rows, and a
                    ' table left from an earlier run with the option on is discarded.
                    Try
                        .Tables.Remove("SeqNyukin")
                    Catch ex As Exception
                    End Try
                    .Tables.Add(New DataTable("SeqNyukin"))
                End With
            End If

            m_frmSyori.CountUp(0)
            Call System.Windows.Forms.Application.DoEvents()
            If m_frmSyori.CancelClicked = True Then
                PO_ErrMsg = "処理を中止しました。"
                GoTo GetData_Seiqsyo_Err
            End If

            '売上データの件数分ダミーデータ
            Dim dtSeqskUriDen As New DataTable
            ' SeqskDen gets one row per distinct sales line kept for printing. Its 22 columns are
            ' a subset of the 27 read below; START_YMD, SIME_YMD1, CHUKET_MD, HONKET_MD and
            ' TOTAL_KIN are read only by the filter and are not copied.
            dtSeqskUriDen.TableName = "SeqskDen"
            dtSeqskUriDen.Columns.Add("DATA_KBN", GetType(Decimal))
            dtSeqskUriDen.Columns.Add("SEQSK_CD", GetType(String))
            dtSeqskUriDen.Columns.Add("TOKSK_CD", GetType(String))
            dtSeqskUriDen.Columns.Add("TOKSK_MST_NM12", GetType(String))
            dtSeqskUriDen.Columns.Add("GENBA_CD", GetType(String))
            dtSeqskUriDen.Columns.Add("GENBA_NM1", GetType(String))
            dtSeqskUriDen.Columns.Add("GENBA_NM2", GetType(String))
            dtSeqskUriDen.Columns.Add("GENBA_MST_NM12", GetType(String))
            dtSeqskUriDen.Columns.Add("DEN_NO", GetType(String))
            dtSeqskUriDen.Columns.Add("DATA_NO", GetType(Decimal))
            dtSeqskUriDen.Columns.Add("SORT_YMD", GetType(String))
            dtSeqskUriDen.Columns.Add("JYU_NO", GetType(String))
            dtSeqskUriDen.Columns.Add("JDATA_NO", GetType(Decimal))
            dtSeqskUriDen.Columns.Add("JMEI_SEQ", GetType(Decimal))
            dtSeqskUriDen.Columns.Add("JYU_LINE_NO", GetType(Decimal))
            dtSeqskUriDen.Columns.Add("KESSAN_AKADEN", GetType(Int32))
            dtSeqskUriDen.Columns.Add("RENTAL_FL", GetType(Decimal))
            dtSeqskUriDen.Columns.Add("KEIZOKU_FL", GetType(Int32))
            dtSeqskUriDen.Columns.Add("SIME_YMD", GetType(String))
            dtSeqskUriDen.Columns.Add("HIN_SYU_CD", GetType(String))
            dtSeqskUriDen.Columns.Add("HIN_SYU_BNR", GetType(String))
            dtSeqskUriDen.Columns.Add("HENK_YMD", GetType(String))
            ' The distinct flag collapses rows that differ only in columns not listed, so two D12
            ' lines of one document that share JMEI_SEQ and the other listed values become one row
            ' here. Every listed name must exist in SeqJyuSort, or ToTable raises and the outer
            ' Catch reports it.
            Dim dtUriSort As DataTable = m_dsSeq.Tables("SeqJyuSort").DefaultView().ToTable(True, {"DATA_KBN", "SEQSK_CD", "TOKSK_CD", "TOKSK_MST_NM12", "GENBA_CD", "GENBA_NM1", "GENBA_NM2", "GENBA_MST_NM12", _
                                                                        "DEN_NO", "DATA_NO", "SORT_YMD", "JYU_NO", "JDATA_NO", "JMEI_SEQ", "JYU_LINE_NO", _
                                                                        "KESSAN_AKADEN", "RENTAL_FL", "KEIZOKU_FL", "SIME_YMD", "HIN_SYU_CD", "HIN_SYU_BNR", "HENK_YMD", "START_YMD", "SIME_YMD1", "CHUKET_MD", "HONKET_MD", "TOTAL_KIN"})
            For intIdx = 0 To dtUriSort.Rows.Count - 1
                Dim drDen As DataRow = dtSeqskUriDen.NewRow()

                '一括請求を印字する場合
                '一括請求を印字しない かつ 継続フラグが1以外
                '一括請求を印字しない かつ 継続フラグが1 かつ 返却年月日があり
                '                                           一括請求を印字しない かつ 返却年月日がある場合だけ印字しない
                If m_Joken.injiIkkatuKeizoku = True OrElse
                    Not CInt(dtUriSort.Rows(intIdx)("KEIZOKU_FL")) = 1 OrElse
                    Not CType(dtUriSort.Rows(intIdx)("HENK_YMD"), String).Trim = "" OrElse
                    Not (CInt(dtUriSort.Rows(intIdx)("HIN_SYU_BNR")) = 101 Or CInt(dtUriSort.Rows(intIdx)("HIN_SYU_BNR")) = 102) OrElse
                    Not CDec(dtUriSort.Rows(intIdx)("TOTAL_KIN")) = 0 Then
                    '一括返却を印字しない場合かつ
                    '一括返却の伝票かつ
                    '変則締日に請求先で締めている
                    '取引発生が今回の締日の前日以前であれば順序入力で抑止

                    '一括返却を印字しない
                    If Not CType(dtUriSort.Rows(intIdx)("HENK_YMD"), String).Trim = "" AndAlso
                                    (CInt(dtUriSort.Rows(intIdx)("HIN_SYU_BNR")) = 101 Or CInt(dtUriSort.Rows(intIdx)("HIN_SYU_BNR")) = 102) Then

                        '一括返却で今回の取引発生金額が0は印字しない
                        If CDec(dtUriSort.Rows(intIdx)("TOTAL_KIN")) = 0 AndAlso m_Joken.injiIkkatuHenkyaku = False Then
                            Continue For
                        End If

                        ' Reached only for rows with HENK_YMD set and HIN_SYU_BNR 101 or 102 that
                        ' were not skipped just above.
                        Dim dtPreSimeYmd As String = ""
                        ' FK23Uri.Calc_PreSimeYmd is given the row's closing date and the
                        ' customer's SIME_YMD1, CHUKET_MD and HONKET_MD and returns the previous
                        ' closing date in dtPreSimeYmd. Any non-zero result ends the whole run
                        ' with its own message appended below a fixed prefix. The fifth argument
                        ' is always True in this branch, since HIN_SYU_BNR is already 101 or 102.
                        If FK23Uri.Calc_PreSimeYmd(CType(dtUriSort.Rows(intIdx)("SIME_YMD"), String).Trim(), _
                                           CType(dtUriSort.Rows(intIdx)("SIME_YMD1"), String).Trim(), _
                                           CType(dtUriSort.Rows(intIdx)("CHUKET_MD"), String).Trim(), _
                                           CType(dtUriSort.Rows(intIdx)("HONKET_MD"), String).Trim(), _
                                           CInt(dtUriSort.Rows(intIdx)("HIN_SYU_BNR")) >= 101, _
                                           dtPreSimeYmd, PO_ErrMsg) <> 0 Then

                            PO_ErrMsg = "前回請求締日の算出に失敗しました。" & vbNewLine & vbNewLine & PO_ErrMsg
                            GoTo GetData_Seiqsyo_Err
                        End If

                        ' The two values are compared as strings, so they must share one
                        ' fixed-width digit format for this to follow date order. A row whose
                        ' START_YMD is later than the previous closing date and whose TOTAL_KIN is
                        ' 0 is skipped. A zero TOTAL_KIN has already left the loop above unless
                        ' injiIkkatuHenkyaku is True, so this test removes rows only when that
                        ' option is on.
                        If dtPreSimeYmd < CType(dtUriSort.Rows(intIdx)("START_YMD"), String).Trim() AndAlso _
                            CDec(dtUriSort.Rows(intIdx)("TOTAL_KIN")) = 0 Then
                            Continue For
                        End If
                    End If

                    ' Seventeen columns are copied, with DEN_NO and JYU_NO trimmed and the rest
                    ' taken as read; KEIZOKU_FL, SIME_YMD, HIN_SYU_CD, HIN_SYU_BNR and HENK_YMD
                    ' are never set and stay DBNull in every SeqskDen row.
                    drDen("DATA_KBN") = dtUriSort.Rows(intIdx)("DATA_KBN")
                    drDen("SEQSK_CD") = dtUriSort.Rows(intIdx)("SEQSK_CD")
                    drDen("TOKSK_CD") = dtUriSort.Rows(intIdx)("TOKSK_CD")
                    drDen("TOKSK_MST_NM12") = dtUriSort.Rows(intIdx)("TOKSK_MST_NM12")
                    drDen("GENBA_CD") = dtUriSort.Rows(intIdx)("GENBA_CD")
                    drDen("GENBA_NM1") = dtUriSort.Rows(intIdx)("GENBA_NM1")
                    drDen("GENBA_NM2") = dtUriSort.Rows(intIdx)("GENBA_NM2")
                    drDen("GENBA_MST_NM12") = dtUriSort.Rows(intIdx)("GENBA_MST_NM12")
                    drDen("DEN_NO") = dtUriSort.Rows(intIdx)("DEN_NO").ToString.Trim
                    drDen("DATA_NO") = dtUriSort.Rows(intIdx)("DATA_NO")
                    drDen("SORT_YMD") = dtUriSort.Rows(intIdx)("SORT_YMD")
                    drDen("JYU_NO") = dtUriSort.Rows(intIdx)("JYU_NO").ToString.Trim
                    drDen("JDATA_NO") = dtUriSort.Rows(intIdx)("JDATA_NO")
                    drDen("JMEI_SEQ") = dtUriSort.Rows(intIdx)("JMEI_SEQ")
                    drDen("JYU_LINE_NO") = dtUriSort.Rows(intIdx)("JYU_LINE_NO")
                    drDen("KESSAN_AKADEN") = dtUriSort.Rows(intIdx)("KESSAN_AKADEN")
                    drDen("RENTAL_FL") = dtUriSort.Rows(intIdx)("RENTAL_FL")
                    dtSeqskUriDen.Rows.Add(drDen)
                End If
            Next

            ' Remove raises when SeqskDen is absent, as on the first run, so the error is ignored;
            ' removing first keeps the Add below from failing on a duplicate name.
            Try
                m_dsSeq.Tables.Remove("SeqskDen")
            Catch ex As Exception

            End Try
            ' dtSeqskUriDen is created new on each call, so it never already belongs to a DataSet
            ' when it is added.
            m_dsSeq.Tables.Add(dtSeqskUriDen)
            m_dtSeqskUriDen = dtSeqskUriDen

            m_frmSyori.CountUp(0)
            Call System.Windows.Forms.Application.DoEvents()
            If m_frmSyori.CancelClicked = True Then
                PO_ErrMsg = "処理を中止しました。"
                GoTo GetData_Seiqsyo_Err
            End If

            GetData_Seiqsyo = 0
        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the method that creates it, so the message names this
            ' method and its module type; the other methods build their messages the same way.
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_Seiqsyo_Err:
    End Function

    ''' <summary>
    ''' 請求書発行時、検索時の請求締年月日と検索時の請求締年月日が異なっていないか（異なっていた場合は締切更新されているためエラー）
    ''' </summary>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns>0：正常,0以外：エラー</returns>
    ''' <remarks></remarks>
    Public Function CheckSimeGoKousin(ByRef PO_ErrMsg As String) As Integer
        ' Returns 0 only when every destination in m_dtPrintOn passes three checks in order: its
        ' SEIQ_SIM_YMD is not older than the searched closing date, no customer under it has
        ' SIME_GO_HENKO_FL set, and its SIME_TIME still equals the value captured by the search.
        ' The first failing check sets PO_ErrMsg and returns -255.
        CheckSimeGoKousin = -255

        Dim ds As New DataSet
        Dim Err As Com01Def.Com01Err
        Dim sql As New System.Text.StringBuilder
        Try
            PO_ErrMsg = ""

            '2013.02.22 締切変更されているものは出力出来ない(最優先)
            Dim SimeGoKousinSeqskCd As New List(Of String) '締切更新チェック
            ' strIn starts with an opening quote, and each code adds its text with quotes doubled
            ' and a closing quote, preceded by ,' after the first code; codes A and O'K give
            ' 'A','O''K' for the two IN lists below. Codes are not trimmed here.
            Dim strIn As String = "'"
            For i As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                ' Both sides are strings. A destination whose stored closing date sorts before the
                ' searched one has not been closed for that date and is collected as its code, a
                ' space and both names.
                If Com06.Com06_DDto99(m_Joken.SimeYmd) > CType(m_dtPrintOn.Rows(i)("SEIQ_SIM_YMD"), String) Then
                    SimeGoKousinSeqskCd.Add(CType(m_dtPrintOn.Rows(i)("SEQSK_CD"), String).Trim & " " & _
                                            CType(m_dtPrintOn.Rows(i)("SEQSK_NM1"), String).Trim & _
                                            CType(m_dtPrintOn.Rows(i)("SEQSK_NM2"), String).Trim)
                End If
                If i <> 0 Then strIn = strIn & ",'"
                strIn = strIn & Replace(CType(m_dtPrintOn.Rows(i)("SEQSK_CD"), String), "'", "''") & "'"
            Next
            If SimeGoKousinSeqskCd.Count > 0 Then
                ' More than nine means ten or more, matching the message text. With nine or fewer
                ' each entry gets its own line: three stale destinations give the two header
                ' lines, a blank line and three code-and-name lines.
                If SimeGoKousinSeqskCd.Count > 9 Then
                    PO_ErrMsg = "【" & Com06.Com06_DayFmt(m_Joken.SimeYmd) & "】の締切処理を行っていない請求先が10件以上あります" & vbNewLine & _
                                "再度締切処理を行ってから請求書を発行してください"
                Else
                    PO_ErrMsg = "【" & Com06.Com06_DayFmt(m_Joken.SimeYmd) & "】の締切処理を行っていない請求先があります" & vbNewLine & _
                                "以下の請求先の締切処理を再度行ってから請求書を発行してください" & vbNewLine & vbNewLine
                    For i As Integer = 0 To SimeGoKousinSeqskCd.Count - 1
                        PO_ErrMsg = PO_ErrMsg & SimeGoKousinSeqskCd(i) & vbNewLine
                    Next
                End If
                CheckSimeGoKousin = -255
                Exit Function
            End If

            sql.Length = 0
            ' SQ lists, for the searched closing date, each M32_TOKSK row whose TOKSK_CD is one of
            ' the listed billing codes, with SIME_TIME as text in SQL Server style 121 (yyyy-mm-dd
            ' hh:mi:ss.mmm). SIMEGO takes the highest SIME_GO_HENKO_FL over all customers of each
            ' listed SEQSK_CD on that date, and the join copies it to the SQ row of that billing
            ' code, so one changed customer flags its whole billing destination.
            sql.AppendLine("SELECT SQ.*, SIMEGO.SIME_GO_HENKO_FL FROM  ")
            sql.AppendLine("(SELECT ")
            sql.AppendLine(" SEQSK_CD, TOKSK_NM1, TOKSK_NM2, ")
            sql.AppendLine(" CONVERT(VARCHAR,SIME_TIME, 121) AS SIME_TIME ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" M32_TOKSK ")
            sql.AppendLine("WHERE ")
            ' The same Com06_DDto99 text of the searched date is used for this equality and for
            ' the ordering test above, so both tests compare the same text form.
            sql.AppendLine(" SEIQ_SIM_YMD = '" & Com06.Com06_DDto99(m_Joken.SimeYmd) & "' AND ")
            sql.AppendLine(" TOKSK_CD IN (" & strIn & ") AND ")
            sql.AppendLine(" KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" ) AS SQ ")
            sql.AppendLine("INNER JOIN ")
            '2018.09.03 請求先ごとに締切後変更フラグをまとめて抽出する
            sql.AppendLine("(SELECT ")
            sql.AppendLine(" SEQSK_CD, ")
            sql.AppendLine(" MAX(SIME_GO_HENKO_FL) AS SIME_GO_HENKO_FL ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" M32_TOKSK ")
            sql.AppendLine("WHERE ")
            sql.AppendLine(" SEIQ_SIM_YMD = '" & Com06.Com06_DDto99(m_Joken.SimeYmd) & "' AND ")
            sql.AppendLine(" SEQSK_CD IN (" & strIn & ") AND ")
            sql.AppendLine(" KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" GROUP BY SEQSK_CD ")
            sql.AppendLine(" ) AS SIMEGO ON ")
            sql.AppendLine(" SIMEGO.SEQSK_CD = SQ.SEQSK_CD ")

            ' Ok and Inv are both accepted here, while UpdateFl_SEIQ_FL treats Inv as a deleted
            ' row; any other result fails with a generic message.
            Err = gcnnMain.ExecuteAdapter(sql.ToString(), ds, "")
            Select Case Err
                Case Com01Def.Com01Err.Ok, Com01Def.Com01Err.Inv
                    ' The message lists SQ's code and names, so the billing destination is named
                    ' even when the changed customer is another one under it. The ten-or-more rule
                    ' is the same as in the first check.
                    Dim drs() As DataRow = ds.Tables(0).Select("SIME_GO_HENKO_FL = 1")
                    If drs.Length > 0 Then
                        If drs.Length > 9 Then
                            PO_ErrMsg = "最終締切後に伝票更新している請求先が10件以上あります" & vbNewLine & _
                                        "再度締切処理を行ってから請求書を発行してください"
                        Else
                            PO_ErrMsg = "最終締切後に伝票更新している請求先があります" & vbNewLine & _
                                        "以下の請求先の締切処理を再度行ってから請求書を発行してください" & vbNewLine & vbNewLine
                            For i As Integer = 0 To drs.Length - 1
                                Dim dr As DataRow = drs(i)
                                PO_ErrMsg = PO_ErrMsg & CType(dr("SEQSK_CD"), String).Trim & " " & _
                                                        CType(dr("TOKSK_NM1"), String).Trim & _
                                                        CType(dr("TOKSK_NM2"), String).Trim & vbNewLine
                            Next
                        End If
                        CheckSimeGoKousin = -255
                        Exit Function
                    End If

                    '締め時刻が異なる請求先があったら更新されているのでエラー(次善策)
                    For i As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                        ' Destinations absent from the query result are not checked again here.
                        ' For the rest, the SIME_TIME kept in m_dtPrintOn must equal the style-121
                        ' text character for character, so it has to be held in that same form;
                        ' only the first mismatch is reported.
                        Dim drFindThis As DataRow() = ds.Tables(0).Select("SEQSK_CD = '" & CType(m_dtPrintOn.Rows(i)("SEQSK_CD"), String) & "'")
                        If drFindThis.Length = 0 Then Continue For
                        If CType(m_dtPrintOn.Rows(i)("SIME_TIME"), String) <> CType(drFindThis(0)("SIME_TIME"), String) Then
                            PO_ErrMsg = CType(drFindThis(0)("TOKSK_NM1"), String).Trim & CType(drFindThis(0)("TOKSK_NM2"), String).Trim & vbNewLine & _
                                        "は検索後に締切処理が行われています。再度検索を行ってください"
                            CheckSimeGoKousin = -255
                            Exit Function
                        End If
                    Next
                    CheckSimeGoKousin = 0
                Case Else
                    CheckSimeGoKousin = -255
                    PO_ErrMsg = "締切後更新チェックに失敗しました"
                    Exit Function
            End Select
        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
            CheckSimeGoKousin = -255
            Exit Function
        Finally
            ' Finally also runs on each Exit Function above, so ds is disposed whichever check
            ' ends the method.
            If Not ds Is Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
            End If

        End Try

    End Function

    Public Function UpdateFl_SEIQ_FL(ByRef PO_ErrMsg As String) As Integer
        ' Sets SEIQ_FL to 1 on every M32_TOKSK row whose SEQSK_CD is one of m_dtPrintOn's codes,
        ' all inside one transaction, so the first failure rolls back every update made so far and
        ' returns -255. For each code a SELECT runs first, and its LockErr, Inv and other failing
        ' results become in-use, deleted and lock-failure messages naming the code.
        UpdateFl_SEIQ_FL = -255

        Dim ds As DataSet
        Dim Err As Com01Def.Com01Err
        Dim sql As New System.Text.StringBuilder
        ' True from a successful BeginTrans until just after Commit, so the Finally block rolls
        ' back only a transaction this method opened and did not commit.
        Dim blnBeginTrans As Boolean = False
        Try
            PO_ErrMsg = ""

            Err = gcnnMain.BeginTrans
            If Err <> Com01Def.Com01Err.Ok Then
                PO_ErrMsg = "トランザクションの開始に失敗しました。"
                GoTo UpdateFl_SEIQ_FL_Err
            End If
            blnBeginTrans = True

            For idx As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                ' The code is used untrimmed, with single quotes doubled in each SQL literal.
                Dim SeqskCd As String = m_dtPrintOn.Rows(idx)("SEQSK_CD")

                sql.Length = 0
                ' Both statements filter on SEQSK_CD, so every customer row under the billing
                ' destination is touched, not only the destination's own master row.
                sql.AppendLine("SELECT CNTER FROM M32_TOKSK WHERE SEQSK_CD = '" & Replace(SeqskCd, "'", "''") & "' AND KAISYA_CD = '" & gstrKaiCd & "'")
                '文字データ
                ds = New DataSet()
                Err = gcnnMain.ExecuteAdapter(sql.ToString(), ds, "")
                ' The results are told apart in this order, and only Ok goes on to the UPDATE.
                If Err = Com01Def.Com01Err.LockErr Then
                    PO_ErrMsg = "他の端末または他の処理で処理中のため更新できません（請求先コード= " & SeqskCd & "）"
                    GoTo UpdateFl_SEIQ_FL_Err
                ElseIf Err = Com01Def.Com01Err.Ok Then
                ElseIf Err = Com01Def.Com01Err.Inv Then
                    PO_ErrMsg = "他の端末または他の処理により削除されています（請求先コード= " & SeqskCd & "）"
                    GoTo UpdateFl_SEIQ_FL_Err
                Else
                    PO_ErrMsg = "得意先マスタのロックに失敗しました（請求先コード= " & SeqskCd & "）"
                    GoTo UpdateFl_SEIQ_FL_Err
                End If
                ' A new DataSet is made for each code; it is disposed only on the path that
                ' reaches the UPDATE.
                ds.Dispose()
                ds = Nothing


                Dim effect As Integer = 0
                sql.Length = 0
                sql.AppendLine("UPDATE M32_TOKSK SET SEIQ_FL = 1 WHERE SEQSK_CD = '" & Replace(SeqskCd, "'", "''") & "' AND KAISYA_CD = '" & gstrKaiCd & "'")
                ' The affected-row count in effect is not tested, so an UPDATE that changes no row
                ' still counts as success.
                Err = gcnnMain.RunSql(sql.ToString(), effect)
                If Err <> Com01Def.Com01Err.Ok Then
                    PO_ErrMsg = "請求書発行フラグの更新に失敗しました"
                    GoTo UpdateFl_SEIQ_FL_Err
                End If
            Next

            '全て正常に処理完了
            gcnnMain.Commit()
            ' Cleared right after Commit so the Finally block cannot roll back committed work; the
            ' Commit call's own result is not examined.
            blnBeginTrans = False
            UpdateFl_SEIQ_FL = 0

        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
            GoTo UpdateFl_SEIQ_FL_Err
        Finally
            ' Finally also runs when a GoTo leaves the Try, so every failure path, exceptions
            ' included, rolls back here while the return value is still -255.
            If UpdateFl_SEIQ_FL <> 0 And blnBeginTrans Then
                gcnnMain.RollBack()
                blnBeginTrans = False
            End If
        End Try
UpdateFl_SEIQ_FL_Err:
    End Function

    ''' <summary>
    ''' 請求書発行履歴テスト作成プログラム用請求書一覧発行フラグ更新
    ''' </summary>
    ''' <param name="PI_SeqskCd"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateFl_SEIQ_FL_WRUpload(ByVal PI_SeqskCd As String, ByRef PO_ErrMsg As String) As Integer
        ' Same transactional flow as UpdateFl_SEIQ_FL, but the codes arrive as one comma-separated
        ' string and are matched against TOKSK_CD instead of SEQSK_CD, so only the named
        ' customers' own rows are flagged. Items are used exactly as split, without trimming: "A,
        ' B" yields "A" and " B", and an empty string yields one empty item, because Split returns
        ' a single empty element for it.
        UpdateFl_SEIQ_FL_WRUpload = -255

        Dim ds As DataSet
        Dim Err As Com01Def.Com01Err
        Dim sql As New System.Text.StringBuilder
        Dim blnBeginTrans As Boolean = False
        Try
            PO_ErrMsg = ""

            Err = gcnnMain.BeginTrans
            If Err <> Com01Def.Com01Err.Ok Then
                PO_ErrMsg = "トランザクションの開始に失敗しました。"
                GoTo UpdateFl_SEIQ_FL_Err
            End If
            blnBeginTrans = True

            Dim arrSeqsk() As String = Split(PI_SeqskCd, ",")
            For idx As Integer = 0 To arrSeqsk.Length - 1
                Dim SeqskCd As String = arrSeqsk(idx)

                sql.Length = 0
                sql.AppendLine("SELECT CNTER FROM M32_TOKSK WHERE TOKSK_CD = '" & Replace(SeqskCd, "'", "''") & "' AND KAISYA_CD = '" & gstrKaiCd & "'")
                '文字データ
                ds = New DataSet()
                Err = gcnnMain.ExecuteAdapter(sql.ToString(), ds, "")
                If Err = Com01Def.Com01Err.LockErr Then
                    PO_ErrMsg = "他の端末または他の処理で処理中のため更新できません（得意先コード= " & SeqskCd & "）"
                    GoTo UpdateFl_SEIQ_FL_Err
                ElseIf Err = Com01Def.Com01Err.Ok Then
                ElseIf Err = Com01Def.Com01Err.Inv Then
                    PO_ErrMsg = "他の端末または他の処理により削除されています（得意先コード= " & SeqskCd & "）"
                    GoTo UpdateFl_SEIQ_FL_Err
                Else
                    PO_ErrMsg = "見積受注データのロックに失敗しました（得意先コード= " & SeqskCd & "）"
                    GoTo UpdateFl_SEIQ_FL_Err
                End If
                ds.Dispose()
                ds = Nothing


                Dim effect As Integer = 0
                sql.Length = 0
                sql.AppendLine("UPDATE M32_TOKSK SET SEIQ_FL = 1 WHERE TOKSK_CD = '" & Replace(SeqskCd, "'", "''") & "' AND KAISYA_CD = '" & gstrKaiCd & "'")
                Err = gcnnMain.RunSql(sql.ToString(), effect)
                If Err <> Com01Def.Com01Err.Ok Then
                    PO_ErrMsg = "請求書発行フラグの更新に失敗しました"
                    GoTo UpdateFl_SEIQ_FL_Err
                End If
            Next

            '全て正常に処理完了
            gcnnMain.Commit()
            blnBeginTrans = False
            UpdateFl_SEIQ_FL_WRUpload = 0

        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
            GoTo UpdateFl_SEIQ_FL_Err
        Finally
            If UpdateFl_SEIQ_FL_WRUpload <> 0 And blnBeginTrans Then
                gcnnMain.RollBack()
                blnBeginTrans = False
            End If
        End Try
UpdateFl_SEIQ_FL_Err:
    End Function

#Region "請求書発行時の各チェックボックスのデフォルト値をログインユーザー毎に設定"

    ''' <summary>
    ''' 請求書発行時の各チェックボックスのデフォルト値です
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReadUnyo_Kyoyu()
        ' Loads sixteen per-user settings stored under module DL18 into m_Joken. injiKubunKisai,
        ' injiTaxInvoiceNo and injiHinCd become False only on the exact text 0 and True on
        ' anything else, an empty value included; the other ten booleans become True only on the
        ' exact text 1. The three enum settings are parsed as integers and keep their current
        ' value when parsing fails. An exception from any read ends the routine silently and
        ' leaves the later settings as they were. Only userFlg decides each value; strErr is never
        ' examined.
        Dim strErr As String = ""
        Try
            Dim userFlg As String = ""

            '1.区分負担額を印字する
            FK01_GetUnyoInfoOne("DL18", "", "INJI_KUBUN_KISAI", userFlg, strErr, "", "", "")
            If userFlg = "0" Then
                m_Joken.injiKubunKisai = False
            Else
                m_Joken.injiKubunKisai = True
            End If

            '2.登録番号を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_TAXINVOICE_NO", userFlg, strErr, "", "", "")
            If userFlg = "0" Then
                m_Joken.injiTaxInvoiceNo = False
            Else
                m_Joken.injiTaxInvoiceNo = True
            End If

            '3.入金明細を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_NYK_MEI", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiNykMei = True
            Else
                m_Joken.injiNykMei = False
            End If

            '4.適用欄を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_TEKIYO", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiTekiyo = True
            Else
                m_Joken.injiTekiyo = False
            End If

            '5.発行年月日を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_HAKKO_YMD", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiHakkoYmd = True
            Else
                m_Joken.injiHakkoYmd = False
            End If

            '6.請求先住所を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_SEQSK_ADR", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiSeqskAdr = True
            Else
                m_Joken.injiSeqskAdr = False
            End If

            '7.品名欄に品名コードを印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_HIN_CD", userFlg, strErr, "", "", "")
            If userFlg = "0" Then
                m_Joken.injiHinCd = False
            Else
                m_Joken.injiHinCd = True
            End If

            '8.一括請求で継続する伝票を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_IKKATU_KEIZOKU", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiIkkatuKeizoku = True
            Else
                m_Joken.injiIkkatuKeizoku = False
            End If

            '9.一括請求で返却されている分を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_IKKATU_HENKYAKU", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiIkkatuHenkyaku = True
            Else
                m_Joken.injiIkkatuHenkyaku = False
            End If

            '10.御担当者名を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "INJI_GOTANTOU", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.injiGotantou = True
            Else
                m_Joken.injiGotantou = False
            End If

            '11.現場別に出力する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "GENBA_BETU", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.genbaBetu = True
            Else
                m_Joken.genbaBetu = False
            End If

            '12.合計請求＝0の請求先を請求書出力対象としない
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "GOKEI_URI_ONLY", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.gokeiUriOnly = True
            Else
                m_Joken.gokeiUriOnly = False
            End If

            '13.付帯データを含める
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "FUYO_FUKUMU", userFlg, strErr, "", "", "")
            If userFlg = "1" Then
                m_Joken.FuyoFukumu = True
            Else
                m_Joken.FuyoFukumu = False
            End If

            '14.除外区分（0:なし、1:前回発行済み、2:発行済み）デフォルト 0:なし
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "JOGAI", userFlg, strErr, "", "", "")
            ' Integer.Parse raises on empty or non-numeric text, and the inner Catch then keeps
            ' the value already in m_Joken.Jogai; a numeric value is cast without checking that
            ' the enum defines it.
            Try
                Dim iJOGAI As Integer = 0
                iJOGAI = Integer.Parse(userFlg)
                m_Joken.Jogai = CType(iJOGAI, MDL_FK26_SEIQ.enmFk26Jogai)
            Catch ex As Exception
            End Try

            '15.数量の少数部分に0を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "SUR_INJI_DEC_ZERO", userFlg, strErr, "", "", "")
            Try
                ' CInt accepts more forms than Integer.Parse (it rounds the text 1.6 to 2, for
                ' example), but an empty string still raises and leaves the current value in
                ' place.
                m_Joken.SurInjiDecZero = CType(CInt(userFlg), enmInjiDecimalZero)
            Catch ex As Exception
            End Try

            '16.単価の少数部分に0を印字する
            userFlg = ""
            FK01_GetUnyoInfoOne("DL18", "", "TANKA_INJI_DEC_ZERO", userFlg, strErr, "", "", "")
            Try
                m_Joken.TankaInjiDecZero = CType(CInt(userFlg), enmInjiDecimalZero)
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 請求書発行時の各チェックボックスのデフォルト値をログインユーザー毎に設定
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteUnyo_Kyoyu()
        ' Saves the same sixteen settings from m_Joken under module DL18, each boolean as 1 or 0
        ' and each enum as its integer text, with the parameter names ReadUnyo_Kyoyu reads, so a
        ' name changed in one routine must change in the other. strErr is not examined after any
        ' write, and an exception stops the remaining writes silently.
        Dim strErr As String = ""
        Try
            Dim MODULE_NM As String = ""
            Dim KEY_CD As String = ""
            Dim PARA_CD As String = ""
            Dim PARA_VALUE As String = ""
            '1.区分負担額を印字する
            If m_Joken.injiKubunKisai = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_KUBUN_KISAI"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_KUBUN_KISAI"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '2.登録番号を印字する
            If m_Joken.injiTaxInvoiceNo = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_TAXINVOICE_NO"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_TAXINVOICE_NO"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '3.入金明細を印字する
            If m_Joken.injiNykMei = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_NYK_MEI"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_NYK_MEI"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '4.適用欄を印字する
            If m_Joken.injiTekiyo = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_TEKIYO"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_TEKIYO"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '5.発行年月日を印字する
            If m_Joken.injiHakkoYmd = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_HAKKO_YMD"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_HAKKO_YMD"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '6.請求先住所を印字する
            If m_Joken.injiSeqskAdr = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_SEQSK_ADR"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_SEQSK_ADR"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '7.品名欄に品名コードを印字する
            If m_Joken.injiHinCd = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_HIN_CD"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_HIN_CD"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '8.一括請求で継続する伝票を印字する
            If m_Joken.injiIkkatuKeizoku = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_IKKATU_KEIZOKU"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_IKKATU_KEIZOKU"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '9.一括請求で返却されている分を印字する
            If m_Joken.injiIkkatuHenkyaku = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_IKKATU_HENKYAKU"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_IKKATU_HENKYAKU"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '10.御担当者を印字する
            If m_Joken.injiGotantou = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "INJI_GOTANTOU"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "INJI_GOTANTOU"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '11.現場別に出力する
            If m_Joken.genbaBetu = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "GENBA_BETU"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "GENBA_BETU"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '12.合計請求＝0の請求先を請求書出力対象としない
            If m_Joken.gokeiUriOnly = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "GOKEI_URI_ONLY"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "GOKEI_URI_ONLY"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '13.付帯データを含める
            If m_Joken.FuyoFukumu = True Then
                MODULE_NM = "DL18"
                KEY_CD = ""
                PARA_CD = "FUYO_FUKUMU"
                PARA_VALUE = "1"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            Else
                PARA_VALUE = "0"
                PARA_CD = "FUYO_FUKUMU"
                KEY_CD = ""
                MODULE_NM = "DL18"
                FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")
            End If

            '14.除外区分（0:なし、1:前回発行済み、2:発行済み）デフォルト 0:なし
            MODULE_NM = "DL18"
            KEY_CD = ""
            PARA_CD = "JOGAI"
            ' In Visual Basic, converting an enum to String gives its numeric text, which
            ' ReadUnyo_Kyoyu reads back with Integer.Parse; text that is not a number would fail
            ' that parse and the saved choice would be ignored.
            PARA_VALUE = CType(m_Joken.Jogai, String)
            FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")

            '15. 数量の少数部分に0を印字する
            PARA_VALUE = CType(m_Joken.SurInjiDecZero, Integer).ToString()
            PARA_CD = "SUR_INJI_DEC_ZERO"
            KEY_CD = ""
            MODULE_NM = "DL18"
            FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")

            '16. 単価の少数部分に0を印字する
            MODULE_NM = "DL18"
            KEY_CD = ""
            PARA_CD = "TANKA_INJI_DEC_ZERO"
            PARA_VALUE = CType(m_Joken.TankaInjiDecZero, Integer).ToString()
            FK01_WriteUnyoInfo(MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, strErr, True, True, "", "", "", "")

        Catch ex As Exception
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' 返却済みかどうかチェックし全て返却済みだった場合は印刷しない
    ''' </summary>
    ''' <param name="PI_dr"></param>
    ''' <param name="PO_blnHenkZumiFl"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetData_HenkyakuZumi(ByVal PI_dr As DataRow, ByRef PO_blnHenkZumiFl As Boolean, ByRef PO_ErrMsg As String) As Integer
        ' Sets PO_blnHenkZumiFl to True when the SUR of PI_dr has been fully returned by its
        ' closing date. It sums HENK_SUR over D13_URI_HENKYAK rows with the same SYUKKA_DATA_NO
        ' and a HENK_YMD not after PI_dr's SIME_YMD, then subtracts: SUR 5 with returns of 3 and 2
        ' leaves 0 and sets True, SUR 5 with 3 returned leaves 2 and sets False, and an
        ' over-return leaving -1 also sets False. On failure the flag is left as it was and -255
        ' returned.
        GetData_HenkyakuZumi = -255

        Dim ds As New DataSet
        Dim sql As New System.Text.StringBuilder
        Try
            PO_ErrMsg = ""
            Dim dblZan As Decimal = 0

            sql.Length = 0
            sql.AppendLine("SELECT ")
            ' SUM without GROUP BY always yields one row, and ISNULL turns the no-returns case
            ' into 0 rather than NULL, so the CDec below never meets DBNull.
            sql.AppendLine(" ISNULL(SUM(UHK.HENK_SUR),0) AS HENK_SUR ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" D13_URI_HENKYAK AS UHK ")
            sql.AppendLine("WHERE ")
            ' CInt turns SYUKKA_DATA_NO into a whole number written unquoted; HENK_YMD is compared
            ' with SIME_YMD as text, so both need the same fixed-width format.
            sql.AppendLine(" SYUKKA_DATA_NO = " & CInt(PI_dr("SYUKKA_DATA_NO")) & " AND  ")
            sql.AppendLine(" HENK_YMD <= '" & Replace(CType(PI_dr("SIME_YMD"), String), "'", "''") & "' AND ")
            sql.AppendLine(" KAISYA_CD = '" & gstrKaiCd & "' ")

            ' ds is new for this call, so Remove always finds nothing and its error is ignored.
            Try
                ds.Tables.Remove("Uri_Henk")
            Catch ex As Exception
            End Try
            ' Only a negative result counts as failure here; on success ds.Tables(0) is the
            ' Uri_Henk table, the only table in ds.
            If gcnnMain.ExecuteAdapter(sql.ToString, ds, "Uri_Henk") < 0 Then
                PO_ErrMsg = "売上返却データの読み込みに失敗しました"
                GoTo GetData_HenkyakuZumi_Err
            End If

            If ds.Tables(0).Rows.Count > 0 Then
                dblZan = CDec(PI_dr("SUR")) - CDec(ds.Tables(0).Rows(0)("HENK_SUR"))
            Else
                dblZan = CDec(PI_dr("SUR")) - 0
            End If
            If dblZan = 0 Then
                PO_blnHenkZumiFl = True
            Else
                PO_blnHenkZumiFl = False
            End If

            GetData_HenkyakuZumi = 0

        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_HenkyakuZumi_Err:
    End Function

#Region " 読込処理 "
    ''' <summary>
    ''' Loads SeqInfo: one row per listed billing destination with its M32_TOKSK names, KEISYO_NM,
    ''' POST_NO and address columns, the M02_KAISYA columns including TAXINVOICE_NO, the office's
    ''' JIGYOU_NM and PRINT_MOJI texts, up to four M24_KOZA accounts of that office and the
    ''' M29_TANTO name, ordered by billing code.
    ''' </summary>
    Private Function GetData_Seiqsyo_SeqInfo(ByRef PO_ErrMsg As String) As Integer
        Dim sql As New System.Text.StringBuilder
        GetData_Seiqsyo_SeqInfo = -255
        Try
            PO_ErrMsg = ""

            sql.Length = 0
            sql.AppendLine("SELECT ")
            ' TOKSK_CD is returned as SEQSK_CD so SeqInfo keys on the same column name as the
            ' sales and deposit tables.
            sql.AppendLine(" SQ.TOKSK_CD AS SEQSK_CD, ")
            sql.AppendLine(" SQ.TOKSK_NM1 AS SEQSK_NM1, ")
            sql.AppendLine(" SQ.TOKSK_NM2 AS SEQSK_NM2, ")
            sql.AppendLine(" SQ.TOKSK_RM AS SEQSK_RM, ")
            sql.AppendLine(" SQ.KEISYO_NM AS SEQSK_KEISYO_NM, ")
            sql.AppendLine(" SQ.POST_NO AS SEQSK_POST_NO, ")
            sql.AppendLine(" SQ.ADR1 AS SEQSK_ADR1, ")
            sql.AppendLine(" SQ.ADR2 AS SEQSK_ADR2, ")
            sql.AppendLine(" CO.KAISYA_NM AS KAISYA_NM, ")
            sql.AppendLine(" CO.POST_NO AS KAISYA_POST_NO, ")
            sql.AppendLine(" CO.ADR1 AS KAISYA_ADR1, ")
            sql.AppendLine(" CO.ADR2 AS KAISYA_ADR2, ")
            sql.AppendLine(" CO.TELNO AS KAISYA_TELNO, ")
            sql.AppendLine(" CO.FAXNO AS KAISYA_FAXNO, ")
            ' IsNull makes these nullable or LEFT-joined columns read as empty strings rather than
            ' DBNull.
            sql.AppendLine(" IsNull(CO.TAXINVOICE_NO, '') AS TAXINVOICE_NO, ")
            sql.AppendLine(" IsNull(JG.JIGYOU_NM, '') AS JIGYOU_NM, ")
            sql.AppendLine(" IsNull(JG.PRINT_MOJI1, '') AS PRINT_MOJI1, ")
            sql.AppendLine(" IsNull(JG.PRINT_MOJI2, '') AS PRINT_MOJI2, ")
            sql.AppendLine(" IsNull(JG.PRINT_MOJI3, '') AS PRINT_MOJI3, ")
            ' Emits KOZA_NM_1 through KOZA_NO_4, twelve columns in all; the matching loop below
            ' joins KZ1 to KZ4 on the office's KOZA_CD_1 to KOZA_CD_4, and a slot with no matching
            ' account gives empty strings.
            For i As Integer = 1 To 4
                sql.AppendLine(" IsNull(KZ" & i & ".KOZA_NM, '') AS KOZA_NM_" & i & ", ")
                sql.AppendLine(" IsNull(KZ" & i & ".KOZA_SYU, '') AS KOZA_SYU_" & i & ", ")
                sql.AppendLine(" IsNull(KZ" & i & ".KOZA_NO, '') AS KOZA_NO_" & i & ", ")
            Next
            sql.AppendLine(" IsNull(TN.TAN_NM, '') AS TAN_NM ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" M32_TOKSK AS SQ ")
            ' The company is joined on the constant company code rather than on a column of SQ, so
            ' each destination row is paired with every M02_KAISYA row for gstrKaiCd, and with no
            ' such row the INNER JOIN returns nothing at all.
            sql.AppendLine(" INNER JOIN M02_KAISYA AS CO ON CO.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M20_JIGYOUSYO AS JG ON JG.JIGYOU_CD = SQ.JIGYOU_CD AND JG.KAISYA_CD = '" & gstrKaiCd & "' ")
            For i As Integer = 1 To 4
                sql.AppendLine(" LEFT JOIN M24_KOZA AS KZ" & i & " ON KZ" & i & ".KOZA_CD = JG.KOZA_CD_" & i & " AND KZ" & i & ".KAISYA_CD = '" & gstrKaiCd & "' ")
            Next
            sql.AppendLine(" LEFT JOIN M29_TANTO AS TN ON TN.TAN_CD = SQ.EIG_TNT_CD AND TN.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine("WHERE ")

            Dim strWhere As String = ""
            ' Codes are joined with ',' and wrapped in (' and ') below, with quotes doubled: codes
            ' A, B and O'K give ('A','B','O''K'). An empty m_dtPrintOn leaves ('') and so matches
            ' only an empty code. The other loaders build the same list.
            For intIdx As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                If intIdx = 0 Then
                    strWhere = Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String).Trim, "'", "''")
                Else
                    strWhere = strWhere & "','" & Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                End If
            Next

            sql.AppendLine(" (SQ.TOKSK_CD IN ('" & strWhere & "')) AND  ")

            If m_Joken.WRRenkeiOnly Then
                ' <> '' also drops rows whose WR_USER_NAME is NULL, since a comparison with NULL
                ' is never true in SQL, so with this option only destinations with a non-blank
                ' name other than 9 remain.
                sql.AppendLine(" SQ.WR_USER_NAME <> '' AND ")       'ブランクはこの中に含まれる
                sql.AppendLine(" SQ.WR_USER_NAME <> '9' AND ")      '削除したものは除く
            End If

            sql.AppendLine(" SQ.KAISYA_CD = '" & gstrKaiCd & "' ")

            '請求書には請求先毎で印字しているので請求現場情報はつけない
            sql.AppendLine(" ORDER BY SQ.TOKSK_CD ASC ")

            Try
                m_dsSeq.Tables.Remove("SeqInfo")
            Catch ex As Exception

            End Try
            ' Any non-zero result fails here, whereas the other loaders fail only on a negative
            ' one.
            If gcnnMain.ExecuteAdapter(sql.ToString, m_dsSeq, "SeqInfo") <> 0 Then
                PO_ErrMsg = "請求先情報等のデータ読み込みに失敗しました"
                GoTo GetData_Seiqsyo_SeqInfo_Err
            End If

            GetData_Seiqsyo_SeqInfo = 0
        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_Seiqsyo_SeqInfo_Err:
    End Function
    ''' <summary>
    ''' Loads SeqJyuSort, the source that GetData_Seiqsyo reduces into SeqskDen: one row per D12
    ''' line of the destinations' sales with KEIJO_FL 1 for the searched closing date, carrying the
    ''' header, order-line and product-type columns the SeqskDen filter needs. The closing date
    ''' comes from gusrFK26_Joken.SimeYmd while the options come from m_Joken, so both must describe
    ''' the same run.
    ''' </summary>
    Private Function GetData_Seiqsyo_JyuUriage(ByRef PO_ErrMsg As String) As Integer
        Dim sql As New System.Text.StringBuilder
        GetData_Seiqsyo_JyuUriage = -255
        Try
            PO_ErrMsg = ""

            sql.Length = 0
            sql.AppendLine("SELECT ")
            sql.AppendLine(" S.* ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" ( ")
            sql.AppendLine("SELECT ")
            sql.AppendLine(" H.SEQSK_CD, ")
            sql.AppendLine(" H.TOKSK_CD, ")
            sql.AppendLine(" H.GENBA_CD, ")
            ' Customer and site names are joined without a separator here but with a space in
            ' GetData_Seiqsyo_Uriage and GetData_Seiqsyo_SeiqZei; SeqskDen copies this unspaced
            ' form.
            sql.AppendLine(" (IsNull(TK.TOKSK_NM1, '') + IsNull(TK.TOKSK_NM2, '')) AS TOKSK_MST_NM12, ")
            sql.AppendLine(" (IsNull(GE.GENBA_NM1, '') + IsNull(GE.GENBA_NM2, '')) AS GENBA_MST_NM12, ")
            ' DATA_KBN marks a row's source: 0 for sales lines, 1 for deposit lines and 2 for
            ' DENKU_CD 991 tax lines in the loaders below.
            sql.AppendLine(CType(0, String) & " AS DATA_KBN, ")
            sql.AppendLine(" H.START_YMD AS START_YMD, ")
            sql.AppendLine(" H.DEN_YMD, ")
            ' A line with a START_YMD sorts by that value instead of by DEN_YMD.
            sql.AppendLine(" (CASE WHEN H.START_YMD <>'' THEN H.START_YMD ELSE H.DEN_YMD END) AS SORT_YMD, ")
            sql.AppendLine(" H.HENK_YMD, ")
            sql.AppendLine(" H.DEN_NO, ")
            sql.AppendLine(" H.DATA_NO, ")
            sql.AppendLine(" H.JDATA_NO, ")
            sql.AppendLine(" H.RENTAL_FL, ")
            sql.AppendLine(" H.KEIZOKU_FL, ")
            sql.AppendLine(" H.SIME_YMD, ")
            sql.AppendLine(" H.IMPORT_FL, ")
            sql.AppendLine(" H.TOTAL_KIN, ")
            sql.AppendLine(" JB.HIN_SYU_CD, ")
            sql.AppendLine(" IsNull(HNS.HIN_SYU_BNR, 0) AS HIN_SYU_BNR, ")
            ' A blank JYU_NO becomes '9999999999', so under the JYU_NO DESC ordering below such
            ' lines sort ahead of ordinary order numbers such as 0000012345 on the same SORT_YMD.
            sql.AppendLine(" (CASE WHEN H.JYU_NO = '' THEN '9999999999' ELSE H.JYU_NO END) AS JYU_NO,")
            sql.AppendLine(" B.JMEI_SEQ, ")
            ' A line with no matching order line gets JYU_LINE_NO 999, which places it after lines
            ' numbered below 999 and is also the marker the outer WHERE tests.
            sql.AppendLine(" ISNULL(JB.LINE_NO, " & CType(999, String) & ") AS JYU_LINE_NO, ")
            sql.AppendLine(" TK.SIME_YMD1, ")
            sql.AppendLine(" TK.CHUKET_MD, ")
            sql.AppendLine(" TK.HONKET_MD, ")
            ' KESSAN_AKADEN is 1 only when KENMEI equals this fixed text and 0 for any other
            ' subject.
            sql.AppendLine(" (CASE WHEN (H.KENMEI='決算時請求分') THEN 1 ELSE 0 END) AS KESSAN_AKADEN, ")
            sql.AppendLine(" H.GENBA_NM1, ")
            sql.AppendLine(" H.GENBA_NM2  ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" D11_URI_HD AS H ")
            sql.AppendLine(" INNER JOIN D12_URI_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & gstrKaiCd & "' ")
            ' TK is an INNER JOIN here, so a sales line whose customer has no M32_TOKSK row is
            ' left out of SeqJyuSort, while GetData_Seiqsyo_Uriage joins the same table with LEFT
            ' JOIN and keeps such a line.
            sql.AppendLine(" INNER JOIN M32_TOKSK AS TK ON TK.TOKSK_CD = H.TOKSK_CD AND TK.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" INNER JOIN M32_TOKSK AS SQ ON SQ.TOKSK_CD = H.SEQSK_CD AND SQ.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M33_GENBA AS GE ON GE.TOKSK_CD = H.TOKSK_CD AND GE.GENBA_CD = H.GENBA_CD AND GE.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & gstrKaiCd & "' ")
            ' The order-line join also requires GYO_SYU_FL 0 on D07, so a line linked only to a
            ' D07 row with another GYO_SYU_FL gets NULL order columns, HIN_SYU_BNR 0 and
            ' JYU_LINE_NO 999.
            sql.AppendLine(" LEFT JOIN D07_JYU_BD AS JB ON JB.JDATA_NO = H.JDATA_NO AND JB.JMEI_SEQ = B.JMEI_SEQ AND JB.GYO_SYU_FL = 0 AND JB.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M62_HIN_SYU AS HNS ON HNS.HIN_SYU_CD = JB.HIN_SYU_CD AND HNS.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN D06_JYU_HD AS JH ON JH.JDATA_NO = JB.JDATA_NO AND JH.KAISYA_CD = '" & gstrKaiCd & "' ")

            sql.AppendLine("WHERE ")

            Dim strWhere As String = ""
            For intIdx As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                If intIdx = 0 Then
                    strWhere = Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                Else
                    strWhere = strWhere & "','" & Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                End If
            Next
            sql.AppendLine(" (H.SEQSK_CD IN ('" & strWhere & "')) AND  ")

            If m_Joken.WRRenkeiOnly Then
                sql.AppendLine(" SQ.WR_USER_NAME <> '' AND ")       'ブランクはこの中に含まれる
                sql.AppendLine(" SQ.WR_USER_NAME <> '9' AND ")      '削除したものは除く
            End If

            ' KEIJO_FL 1, an empty KESSAN_SETL_YMD and SIME_TYPE Nomal are required in every sales
            ' loader; the deposit loader applies only the SIME_TYPE test of these three.
            sql.AppendLine(" H.KEIJO_FL = " & CType(1, String) & " AND ")
            sql.AppendLine(" H.SIME_YMD = '" & Com06.Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            sql.AppendLine(" H.KESSAN_SETL_YMD = '' AND ")
            sql.AppendLine(" B.DENKU_CD <> '991' AND ")         '請求時一括税の明細は除く

            ' 開発課要望案件 2012/02/21 START
            sql.AppendLine(" H.SIME_TYPE = " & CType(MDL_FK26.enmFk26SimeType.Nomal, String) & " AND ")
            ' A WHERE test on the LEFT-joined DN drops lines with no C06_DENKU match; with
            ' injiTekiyo on, DENKU_CD 590 lines are kept even when their GENKAKE_FL is not 1.
            If m_Joken.injiTekiyo Then
                sql.AppendLine(" (DN.GENKAKE_FL = " & CType(1, String) & " OR B.DENKU_CD = '590') AND ")
            Else
                sql.AppendLine(" DN.GENKAKE_FL = " & CType(1, String) & " AND ")
            End If
            ' Unlike GetData_Seiqsyo_Uriage, this query also requires B.GYO_SYU_FL 0 and excludes
            ' DENKU_CD 961, so SeqJyuSort can hold fewer lines than SeqUriage for the same
            ' destinations.
            sql.AppendLine(" B.GYO_SYU_FL = " & CType(0, String) & " AND ")
            sql.AppendLine(" B.DENKU_CD <> '961' AND ")         '一括伝票は除く
            ' 開発課要望案件 2012/02/21 END

            sql.AppendLine(" H.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(") AS S ")
            sql.AppendLine(" WHERE ")
            ' Drops lines with RENTAL_FL 1 that found no order line, as marked by JYU_LINE_NO 999,
            ' unless IMPORT_FL is not 0.
            sql.AppendLine(" NOT (S.RENTAL_FL = 1 AND S.JYU_LINE_NO = " & CType(999, String) & " AND IMPORT_FL = 0) ")

            sql.AppendLine(" ORDER BY ")
            sql.AppendLine(" S.SORT_YMD ASC, S.JYU_NO DESC, S.JYU_LINE_NO ASC ,S.DEN_NO ASC ")

            Try
                m_dsSeq.Tables.Remove("SeqJyuSort")
            Catch ex As Exception
            End Try

            ' A failed load returns -255, and GetData_Seiqsyo stops before SeqskDen is rebuilt.
            If gcnnMain.ExecuteAdapter(sql.ToString, m_dsSeq, "SeqJyuSort") < 0 Then
                PO_ErrMsg = "売上データ(受注ソート用)の読み込みに失敗しました"
                GoTo GetData_Seiqsyo_JyuUriage_Err
            End If
            GetData_Seiqsyo_JyuUriage = 0
        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_Seiqsyo_JyuUriage_Err:
    End Function
    ''' <summary>
    ''' Loads SeqUriage, the full line detail for the same destinations and closing date: the D12
    ''' columns such as SUR, TANKA, KIN, ZEI and the KIKAN columns, tax and product-type names, and
    ''' print overrides from M09_TOKSK_HIN_INSATU, with DATA_KBN 0 and names joined with a space. It
    ''' then removes some first lines of returned documents in memory.
    ''' </summary>
    Private Function GetData_Seiqsyo_Uriage(ByRef PO_ErrMsg As String) As Integer
        Dim sql As New System.Text.StringBuilder
        GetData_Seiqsyo_Uriage = -255
        Try
            PO_ErrMsg = ""

            sql.Length = 0
            sql.AppendLine("SELECT ")
            sql.AppendLine(" H.SEQSK_CD, ")
            sql.AppendLine(" H.TOKSK_CD, ")
            sql.AppendLine(" H.GENBA_CD, ")
            sql.AppendLine(" (IsNull(TK.TOKSK_NM1, '') + ' ' + IsNull(TK.TOKSK_NM2, '')) AS TOKSK_MST_NM12, ")
            sql.AppendLine(" (IsNull(GE.GENBA_NM1, '') + ' ' + IsNull(GE.GENBA_NM2, '')) AS GENBA_MST_NM12, ")
            sql.AppendLine(CType(0, String) & " AS DATA_KBN, ")
            sql.AppendLine(" H.START_YMD AS START_YMD, ")
            sql.AppendLine(" H.DEN_YMD, ")
            sql.AppendLine(" (CASE WHEN H.START_YMD <>'' THEN H.START_YMD ELSE H.DEN_YMD END) AS SORT_YMD, ")
            sql.AppendLine(" H.HENK_YMD, ")
            sql.AppendLine(" H.DEN_NO, ")
            sql.AppendLine(" H.DATA_NO, ")
            sql.AppendLine(" H.JDATA_NO, ")
            sql.AppendLine(" B.MEI_SEQ, ")
            sql.AppendLine(" B.JMEI_SEQ, ")
            ' JYU_NO, KEIZOKU_FL and KAZEI_RM each appear twice in this select list; which copy a
            ' name such as KEIZOKU_FL refers to in SeqUriage depends on how ExecuteAdapter names
            ' duplicate columns.
            sql.AppendLine(" H.JYU_NO, ")
            sql.AppendLine(" B.LINE_NO, ")
            sql.AppendLine(" H.GENBA_NM1, ")
            sql.AppendLine(" H.GENBA_NM2, ")
            sql.AppendLine(" H.TEKI_NM, ")
            sql.AppendLine(" H.TAX_PROC_FL, ")
            sql.AppendLine(" H.GOTANTOU, ")
            sql.AppendLine(" H.KENMEI, ")
            sql.AppendLine(" H.KEIZOKU_FL, ")
            sql.AppendLine(" H.SIME_YMD, ")
            sql.AppendLine(" B.SYUKKA_DATA_NO, ")
            sql.AppendLine(" B.GYO_SYU_FL, ")
            sql.AppendLine(" B.JYU_NO, ")
            sql.AppendLine(" B.DENKU_CD, ")
            sql.AppendLine(" B.HIN_CD, ")
            sql.AppendLine(" B.HIN_NM1, ")
            sql.AppendLine(" B.KIKAKU, ")
            sql.AppendLine(" B.SUR, ")
            sql.AppendLine(" B.TANI_NM, ")
            sql.AppendLine(" B.TANKA, ")
            sql.AppendLine(" B.KIN, ")
            sql.AppendLine(" B.ZEIOFF, ")
            sql.AppendLine(" B.IKKATUZEI, ")
            sql.AppendLine(" B.BIKOU, ")
            sql.AppendLine(" B.TUKISU, ")
            sql.AppendLine(" B.NISSU, ")
            sql.AppendLine(" B.KIKAN_FROM, ")
            sql.AppendLine(" B.KIKAN_TO, ")
            sql.AppendLine(" B.OFF_YMD, ")
            sql.AppendLine(" B.RENT_MEIS_TYPE, ")
            sql.AppendLine(" B.TUKITANKA_KOTEI_FL, ")
            sql.AppendLine(" B.ZEI, ")
            sql.AppendLine(" B.KAZEI_CD, ")
            sql.AppendLine(" B.ZEIRIT, ")
            sql.AppendLine(" B.KEIZOKU_FL, ")
            sql.AppendLine(" IsNull(DN.DENKU_RM, '') AS DENKU_RM, ")
            sql.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")

            sql.AppendLine(" IsNull(HNS.HIN_SYU_BNR, 0) AS HIN_SYU_BNR, ")     '品種番号(リース会計用)
            sql.AppendLine(" IsNull(HNS.HIN_SYU_RM, '') AS HIN_SYU_RM, ")     '品種略称(リース会計用)
            sql.AppendLine(" IsNull(HN.HOSYO_TYPE_FL, 0) AS HOSYO_TYPE_FL, ")
            sql.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")
            sql.AppendLine(" IsNull(ZE.ZEIRIT_KBN, '') AS ZEIRIT_KBN, ")
            sql.AppendLine(" IsNull(INS.OUTHIN_CD, '') AS OUTHIN_CD, ")
            sql.AppendLine(" IsNull(INS.HIN_NM, '') AS OUTHIN_NM1 ")

            sql.AppendLine("FROM ")
            sql.AppendLine(" D11_URI_HD AS H ")
            sql.AppendLine(" INNER JOIN D12_URI_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" INNER JOIN M32_TOKSK AS SQ ON SQ.TOKSK_CD = H.SEQSK_CD AND SQ.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M32_TOKSK AS TK ON TK.TOKSK_CD = H.TOKSK_CD AND TK.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M33_GENBA AS GE ON GE.TOKSK_CD = H.TOKSK_CD AND GE.GENBA_CD = H.GENBA_CD AND GE.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M01_KAZEI_HD AS ZE ON ZE.KAZEI = B.KAZEI_CD AND ZE.ZEIBUN = " & CType(1, String) & " ")
            sql.AppendLine(" LEFT JOIN M52_HIN AS HN ON HN.HIN_CD = B.HIN_CD AND HN.KAISYA_CD = '" & gstrKaiCd & "' ")
            ' HIN_SYU_CD comes from the sales line here, whereas SeqJyuSort takes it from the
            ' order line, so the two tables can differ on HIN_SYU_BNR for the same line.
            sql.AppendLine(" LEFT JOIN M62_HIN_SYU AS HNS ON HNS.HIN_SYU_CD = B.HIN_SYU_CD AND HNS.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M09_TOKSK_HIN_INSATU AS INS ON INS.TOKSK_CD = H.TOKSK_CD AND INS.HIN_CD = B.HIN_CD AND INS.KAISYA_CD = '" & gstrKaiCd & "' ")

            sql.AppendLine("WHERE ")

            Dim strWhere As String = ""
            Dim nyoubouRows() As DataRow
            For intIdx As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                If intIdx = 0 Then
                    strWhere = Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                Else
                    strWhere = strWhere & "','" & Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                End If
            Next

            sql.AppendLine(" (H.SEQSK_CD IN ('" & strWhere & "')) AND  ")

            If m_Joken.WRRenkeiOnly Then
                sql.AppendLine(" SQ.WR_USER_NAME <> '' AND ")       'ブランクはこの中に含まれる
                sql.AppendLine(" SQ.WR_USER_NAME <> '9' AND ")      '削除したものは除く
            End If

            sql.AppendLine(" H.KEIJO_FL = " & CType(1, String) & " AND ")
            sql.AppendLine(" H.SIME_YMD = '" & Com06.Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            sql.AppendLine(" H.KESSAN_SETL_YMD = '' AND ")

            sql.AppendLine(" B.DENKU_CD <> '991' AND ")         '請求時一括税の明細は除く

            sql.AppendLine(" H.SIME_TYPE = " & CType(MDL_FK26.enmFk26SimeType.Nomal, String) & " AND ")

            '企画開発案件 2012/02/21 START
            If m_Joken.injiTekiyo Then
                sql.AppendLine(" (DN.GENKAKE_FL = " & CType(1, String) & " OR B.DENKU_CD = '590') AND ")
            Else
                sql.AppendLine(" DN.GENKAKE_FL = " & CType(1, String) & " AND ")
            End If
            '企画開発案件 2012/02/21 END

            sql.AppendLine(" H.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" ORDER BY ")
            ' Ordered by document date, then the highest DATA_NO first and line order; unlike
            ' SeqJyuSort, START_YMD plays no part.
            sql.AppendLine(" H.DEN_YMD ASC, H.DATA_NO DESC, B.LINE_NO ASC ")

            Try
                m_dsSeq.Tables.Remove("SeqUriage")
            Catch ex As Exception
            End Try

            ' On success SeqUriage is then edited only in memory; nothing is written back to the
            ' database.
            If gcnnMain.ExecuteAdapter(sql.ToString, m_dsSeq, "SeqUriage") < 0 Then
                PO_ErrMsg = "売上データの読み込みに失敗しました"
                GoTo GetData_Seiqsyo_Uriage_Err
            End If

            'リースの保守、器具は返却伝票の日付印字
            '⇒売上返却データがあったら返却の売上明細を消す処理を行う
            '１．保守売上を抽出
            '  (HIN_SYU_BNR = 101 OR HIN_SYU_BNR = 102)、今月も継続している(KEIZOKU_FL = 0)、返却されていない(売上返却FL = "")
            '   前回発行分も印字出来るように返却日は条件には入れず検索のみで取得しておく
            nyoubouRows = m_dsSeq.Tables("SeqUriage").Select("(HIN_SYU_BNR = " & 101 & " OR HIN_SYU_BNR = " & 102 & ") AND HENK_YMD ='' AND KEIZOKU_FL = 0", "")
            ' Each candidate is a 101 or 102 line with blank HENK_YMD and KEIZOKU_FL 0. When any
            ' line with HENK_YMD set shares its SYUKKA_DATA_NO, the rows of that number with
            ' HENK_YMD set and MEI_SEQ 1 are removed. Example: shipment number 500 with one
            ' unreturned line and a returned document of lines MEI_SEQ 1 and 2 loses only the
            ' MEI_SEQ 1 row. Repeating this for a second candidate with the same number removes
            ' nothing more.
            For tmpIdx As Integer = 0 To nyoubouRows.Length - 1

                '先に2種類の返却されていない売上があることを確認する

                '保守売上明細伝票の場合
                ' 保守売上元伝票データNOが一致のものが返却されていないものも返却されたものもある場合
                ' 一行目は4作業分の日付が取得されているので2行目以降をを削除する方法をとることに
                ' （売上返却データをJOINして返却売上の有無で取得してしまった場合
                ' 伝票の日時を印字するとおかしくなってしまう）

                ' 返却売上を検索する必要があるので元売上の伝票データNOを取得
                Dim intDataNo As Integer = CType(nyoubouRows(tmpIdx)("SYUKKA_DATA_NO"), Integer)
                ' 同じ売上元伝票データNOの返却済のものを検索
                Dim henkRows() As DataRow = m_dsSeq.Tables("SeqUriage").Select(" HENK_YMD <> '' AND SYUKKA_DATA_NO = " & intDataNo)

                '２．抽出したものの中で売上返却済の分があったら元売上を消す
                If henkRows.Length > 0 Then     '返却分があった場合
                    ' Walks backward so RemoveAt does not shift rows not yet visited; a forward
                    ' loop would skip the row after each removal. Candidates in nyoubouRows are
                    ' never removed, as their HENK_YMD is blank.
                    For tmpIdxR As Integer = m_dsSeq.Tables("SeqUriage").Rows.Count - 1 To 0 Step -1
                        Dim drUri As DataRow = m_dsSeq.Tables("SeqUriage").Rows(tmpIdxR)
                        ' Every row's SYUKKA_DATA_NO is converted, so a DBNull in any row raises
                        ' and fails the whole load through the Catch.
                        If CType(drUri("SYUKKA_DATA_NO"), Integer) = intDataNo Then
                            '返却済の元売上を除く(売上返却データがあったら返却伝票の方が抽出されているはずなので)
                            If Not CType(drUri("HENK_YMD"), String).Trim = "" Then
                                If CType(drUri("MEI_SEQ"), Integer) = 1 Then
                                    m_dsSeq.Tables("SeqUriage").Rows.RemoveAt(tmpIdxR)
                                End If
                            End If
                        End If
                    Next
                End If

            Next

            GetData_Seiqsyo_Uriage = 0
        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_Seiqsyo_Uriage_Err:
    End Function

    '2016/05/11  請求時一括税をつけた
    '            明細行の消費税端数処理を行う為には全く一括税が無い得意先に対しても請求時一括税に対して
    '            明細行の消費税端数処理を行っているけれどCR35で実際は判断されている為SQLを分けない
    Private Function GetData_Seiqsyo_SeiqZei(ByRef PO_ErrMsg As String) As Integer
        ' Loads SeqZei with only the DENKU_CD 991 lines, which the other sales loaders exclude, as
        ' DATA_KBN 2 under the same destination and closing filters. HIN_SYU_BNR, HIN_SYU_RM,
        ' HOSYO_TYPE_FL and GENBA_MST_NM12 are constants because no product or site table is
        ' joined.
        Dim sql As New System.Text.StringBuilder
        GetData_Seiqsyo_SeiqZei = -255
        Try
            PO_ErrMsg = ""

            sql.Length = 0
            sql.AppendLine("SELECT ")
            sql.AppendLine(" H.SEQSK_CD, ")
            sql.AppendLine(" H.TOKSK_CD, ")
            sql.AppendLine(" H.GENBA_CD, ")
            sql.AppendLine(" (IsNull(TK.TOKSK_NM1, '') + ' ' + IsNull(TK.TOKSK_NM2, '')) AS TOKSK_MST_NM12, ")
            sql.AppendLine(" '' AS GENBA_MST_NM12, ")
            sql.AppendLine(CType(2, String) & " AS DATA_KBN, ")
            sql.AppendLine(" H.START_YMD AS START_YMD, ")
            sql.AppendLine(" H.DEN_YMD, ")
            sql.AppendLine(" (CASE WHEN H.START_YMD <>'' THEN H.START_YMD ELSE H.DEN_YMD END) AS SORT_YMD, ")
            sql.AppendLine(" H.HENK_YMD, ")
            sql.AppendLine(" H.DEN_NO, ")
            sql.AppendLine(" H.DATA_NO, ")
            sql.AppendLine(" H.JDATA_NO, ")
            sql.AppendLine(" B.MEI_SEQ, ")
            sql.AppendLine(" B.JMEI_SEQ, ")
            sql.AppendLine(" H.JYU_NO, ")
            sql.AppendLine(" B.LINE_NO, ")
            sql.AppendLine(" H.GENBA_NM1, ")
            sql.AppendLine(" H.GENBA_NM2, ")
            sql.AppendLine(" H.TEKI_NM, ")
            sql.AppendLine(" H.TAX_PROC_FL, ")
            sql.AppendLine(" H.GOTANTOU, ")
            sql.AppendLine(" H.KENMEI, ")
            sql.AppendLine(" H.KEIZOKU_FL, ")
            sql.AppendLine(" H.SIME_YMD, ")
            sql.AppendLine(" B.SYUKKA_DATA_NO, ")
            sql.AppendLine(" B.GYO_SYU_FL, ")
            sql.AppendLine(" B.JYU_NO, ")
            sql.AppendLine(" B.DENKU_CD, ")
            sql.AppendLine(" B.HIN_CD, ")
            sql.AppendLine(" B.HIN_NM1, ")
            sql.AppendLine(" B.KIKAKU, ")
            sql.AppendLine(" B.SUR, ")
            sql.AppendLine(" B.TANI_NM, ")
            sql.AppendLine(" B.TANKA, ")
            sql.AppendLine(" B.KIN, ")
            sql.AppendLine(" B.ZEIOFF, ")
            sql.AppendLine(" B.IKKATUZEI, ")
            sql.AppendLine(" B.BIKOU, ")
            sql.AppendLine(" B.TUKISU, ")
            sql.AppendLine(" B.NISSU, ")
            sql.AppendLine(" B.KIKAN_FROM, ")
            sql.AppendLine(" B.KIKAN_TO, ")
            sql.AppendLine(" B.OFF_YMD, ")
            sql.AppendLine(" B.RENT_MEIS_TYPE, ")
            sql.AppendLine(" B.TUKITANKA_KOTEI_FL, ")
            sql.AppendLine(" B.ZEI, ")
            sql.AppendLine(" B.KAZEI_CD, ")
            sql.AppendLine(" B.ZEIRIT, ")
            sql.AppendLine(" IsNull(DN.DENKU_RM, '') AS DENKU_RM, ")
            sql.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")

            sql.AppendLine(" 0 AS HIN_SYU_BNR, ")     '品種番号(リース会計用)
            sql.AppendLine(" '' AS HIN_SYU_RM, ")     '品種略称(リース会計用)
            sql.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")
            sql.AppendLine(" IsNull(ZE.ZEIRIT_KBN, '') AS ZEIRIT_KBN, ")
            sql.AppendLine(" 0 AS HOSYO_TYPE_FL ")

            sql.AppendLine("FROM ")
            sql.AppendLine(" D11_URI_HD AS H ")
            sql.AppendLine(" INNER JOIN D12_URI_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" INNER JOIN M32_TOKSK AS SQ ON SQ.TOKSK_CD = H.SEQSK_CD AND SQ.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M32_TOKSK AS TK ON TK.TOKSK_CD = H.TOKSK_CD AND TK.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M01_KAZEI_HD AS ZE ON ZE.KAZEI = B.KAZEI_CD AND ZE.ZEIBUN = " & CType(1, String) & " ")

            sql.AppendLine("WHERE ")

            Dim strWhere As String = ""
            For idx As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                If idx = 0 Then
                    strWhere = Replace(CType(m_dtPrintOn.Rows(idx)("SEQSK_CD"), String), "'", "''")
                Else
                    strWhere = strWhere & "','" & Replace(CType(m_dtPrintOn.Rows(idx)("SEQSK_CD"), String), "'", "''")
                End If
            Next

            sql.AppendLine(" (H.SEQSK_CD IN ('" & strWhere & "')) AND  ")

            ' This loader takes WRRenkeiOnly from gusrFK26_Joken while the others take it from
            ' m_Joken, so the two must agree for all tables to cover the same destinations.
            If gusrFK26_Joken.WRRenkeiOnly Then
                sql.AppendLine(" SQ.WR_USER_NAME <> '' AND ")       'ブランクはこの中に含まれる
                sql.AppendLine(" SQ.WR_USER_NAME <> '9' AND ")      '削除したものは除く
            End If

            sql.AppendLine(" H.KEIJO_FL = " & CType(1, String) & " AND ")
            sql.AppendLine(" H.SIME_YMD = '" & Com06.Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            sql.AppendLine(" H.KESSAN_SETL_YMD = '' AND ")
            sql.AppendLine(" B.DENKU_CD = '991' AND ")          '請求時一括税の明細

            ' 開発課要望案件 2012/02/21 START
            sql.AppendLine(" H.SIME_TYPE = " & CType(MDL_FK26.enmFk26SimeType.Nomal, String) & " AND ")
            If m_Joken.injiTekiyo Then
                sql.AppendLine(" (DN.GENKAKE_FL = " & CType(1, String) & " OR B.DENKU_CD = '590') AND ")
            Else
                sql.AppendLine(" DN.GENKAKE_FL = " & CType(1, String) & " AND ")
            End If
            ' 開発課要望案件 2012/02/21 END

            sql.AppendLine(" H.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" ORDER BY ")
            sql.AppendLine(" H.DEN_YMD ASC, H.DATA_NO DESC, B.LINE_NO ASC ")

            Try
                m_dsSeq.Tables.Remove("SeqZei")
            Catch ex As Exception
            End Try

            If gcnnMain.ExecuteAdapter(sql.ToString, m_dsSeq, "SeqZei") < 0 Then
                PO_ErrMsg = "請求時一括税データの読み込みに失敗しました"
                GoTo GetData_Seiqsyo_SeiqZei_Err
            End If
            GetData_Seiqsyo_SeiqZei = 0
        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_Seiqsyo_SeiqZei_Err:
    End Function
    ''' <summary>
    ''' Loads SeqNyukin with the D71/D72 deposit lines of the destinations for the closing date, as
    ''' DATA_KBN 1 with SORT_YMD equal to DEN_YMD. Sales-only columns are filled with blanks or
    ''' zeros, so these rows carry the same column names as the sales tables. GetData_Seiqsyo calls
    ''' it only when injiNykMei is set.
    ''' </summary>
    Private Function GetData_Seiqsyo_Nyukin(ByRef PO_ErrMsg As String) As Integer
        Dim sql As New System.Text.StringBuilder
        GetData_Seiqsyo_Nyukin = -255
        Try
            PO_ErrMsg = ""

            sql.Length = 0
            sql.AppendLine("SELECT ")
            sql.AppendLine(" H.SEQSK_CD, ")
            sql.AppendLine(" '' AS TOKSK_CD, ")
            sql.AppendLine(" '' AS GENBA_CD, ")
            sql.AppendLine(" '' AS TOKSK_MST_NM12 , ")
            sql.AppendLine(" '' AS GENBA_MST_NM12 , ")
            sql.AppendLine(CType(1, String) & " AS DATA_KBN, ")
            sql.AppendLine(" '' AS START_YMD, ")
            sql.AppendLine(" H.DEN_YMD, ")
            sql.AppendLine(" H.DEN_YMD AS SORT_YMD, ")
            sql.AppendLine(" H.DEN_NO, ")
            sql.AppendLine(" H.DATA_NO, ")
            sql.AppendLine(" 0 AS JDATA_NO, ")
            sql.AppendLine(" 0 AS RENTAL_FL, ")
            sql.AppendLine(" 0 AS KEIZOKU_FL, ")
            sql.AppendLine(" H.SIME_YMD, ")

            ' HIN_SYU_CD is a numeric 0 here, while SeqskDen declares it as a string; deposit rows
            ' never reach SeqskDen, which is built from SeqJyuSort alone.
            sql.AppendLine(" 0 AS HIN_SYU_CD, ")        '入金明細にはない
            sql.AppendLine(" 0 AS HIN_SYU_BNR, ")       '入金明細にはない
            sql.AppendLine(" '' AS HENK_YMD, ")         '入金明細にはない
            sql.AppendLine(" '' AS JYU_NO, ")           '入金明細にはない
            sql.AppendLine(" 0 AS JMEI_SEQ, ")          '入金明細にはない
            sql.AppendLine(" 0 AS JYU_LINE_NO, ")       '入金明細にはない
            sql.AppendLine(" '' AS SIME_YMD1, ")        '入金明細にはない
            sql.AppendLine(" '' AS CHUKET_MD, ")        '入金明細にはない
            sql.AppendLine(" '' AS HONKET_MD, ")        '入金明細にはない
            sql.AppendLine(" 0 AS KESSAN_AKADEN, ")     '入金明細にはない
            sql.AppendLine(" '' AS GENBA_NM1, ")        '入金明細にはない
            sql.AppendLine(" '' AS GENBA_NM2,  ")       '入金明細にはない

            sql.AppendLine(" SQ.TOKSK_NM1, ")
            sql.AppendLine(" SQ.TOKSK_NM2, ")
            sql.AppendLine(" SQ.POST_NO AS TOKSK_POST_NO, ")
            sql.AppendLine(" SQ.ADR1 AS TOKSK_ADR1, ")
            sql.AppendLine(" SQ.ADR2 AS TOKSK_ADR2, ")
            sql.AppendLine(" SQ.KEISYO_NM AS TOKSK_KEISYO_NM, ")

            sql.AppendLine(" B.DENKU_CD, ")
            sql.AppendLine(" B.LINE_NO, ")
            sql.AppendLine(" B.KOZA_CD, ")
            sql.AppendLine(" B.KIN, ")
            sql.AppendLine(" B.ZEIOFF, ")
            sql.AppendLine(" B.ZEI, ")
            sql.AppendLine(" B.BIKOU, ")

            sql.AppendLine(" IsNull(KZ.KOZA_NM, '') AS KOZA_NM, ")
            sql.AppendLine(" IsNull(DN.DENKU_RM, '') AS DENKU_RM ")
            sql.AppendLine("FROM ")
            sql.AppendLine(" D71_NYUKN_HD AS H ")
            ' B is LEFT JOINed, but the WHERE test on DN.GENKAKE_FL needs a matched line, so a
            ' deposit header with no lines, or with a DENKU_CD lacking a C06_DENKU row, is left
            ' out.
            sql.AppendLine(" LEFT JOIN D72_NYUKN_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" INNER JOIN M32_TOKSK AS SQ ON SQ.TOKSK_CD = H.SEQSK_CD AND SQ.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN M24_KOZA AS KZ ON KZ.KOZA_CD = B.KOZA_CD AND KZ.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine("WHERE ")
            Dim strWhere As String = ""
            For intIdx As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                If intIdx = 0 Then
                    strWhere = Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                Else
                    strWhere = strWhere & "','" & Replace(CType(m_dtPrintOn.Rows(intIdx)("SEQSK_CD"), String), "'", "''")
                End If
            Next

            sql.AppendLine(" (H.SEQSK_CD IN ('" & strWhere & "')) AND  ")

            If m_Joken.WRRenkeiOnly Then
                sql.AppendLine(" SQ.WR_USER_NAME <> '' AND ")       'ブランクはこの中に含まれる
                sql.AppendLine(" SQ.WR_USER_NAME <> '9' AND ")      '削除したものは除く
            End If

            sql.AppendLine(" H.SIME_YMD = '" & Com06.Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            sql.AppendLine(" DN.GENKAKE_FL = " & CType(1, String) & " AND ")
            sql.AppendLine(" H.SIME_TYPE = " & CType(MDL_FK26.enmFk26SimeType.Nomal, String) & " AND ")
            sql.AppendLine(" H.KAISYA_CD = '" & gstrKaiCd & "' ")
            sql.AppendLine(" ORDER BY ")
            sql.AppendLine(" H.DEN_YMD ASC, H.DATA_NO DESC ")

            Try
                m_dsSeq.Tables.Remove("SeqNyukin")
            Catch ex As Exception
            End Try

            If gcnnMain.ExecuteAdapter(sql.ToString, m_dsSeq, "SeqNyukin") < 0 Then
                PO_ErrMsg = "入金データの読み込みに失敗しました"
                GoTo GetData_Seiqsyo_Nyukin_Err
            End If
            GetData_Seiqsyo_Nyukin = 0
        Catch ex As Exception
            Dim trace As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & trace.GetMethod().ReflectedType.ToString & vbNewLine & trace.GetMethod().Name
        End Try
GetData_Seiqsyo_Nyukin_Err:
    End Function

#End Region

End Module
