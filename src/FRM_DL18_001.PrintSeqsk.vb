' Prints one billing destination's invoice onto the worksheet report held in XlsxReport1.
' Print_OneSeqsk selects that destination's sales slips from m_dtSeqskUriDen, sorted by customer
' and then by site. SetTokskGenbaInfo groups those slips into customer entries with site lists and
' totals. Print_OneSeqsk then opens the first page or pages and walks the slips, printing a site
' heading, a site subtotal and a customer subtotal whenever the customer or site code changes.
' Print_OneDenpyo_Uri prints each slip's lines and adds them to the running totals. All methods
' share the current-invoice state in m_SeiqNow, and each one starts a new page when
' m_SeiqNow.meisaiCnt reaches m_design_meisaiCnt + 1.
Imports VB = Microsoft.VisualBasic
Imports Microsoft
Imports GrapeCity.Win.Editors
Imports GrapeCity.Win.Editors.Fields.Validations
Imports GrapeCity.Win.Editors.Fields
Imports AdvanceSoftware.VBReport

Imports ADV.ADVCOM
Imports ADV.ExcPg
Imports ADV.ExcJWw
Imports ADV.ExcXls
Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001


    ''' <summary>
    ''' ワークシートに指定された１請求書データを印刷します
    ''' </summary>
    ''' <returns></returns>
    Private Function Print_OneSeqsk() As Integer

        ' retVal stays -255 unless every step below succeeds, so any Exit Try returns a negative
        ' value to the caller.
        Dim retVal As Integer = -255
        Dim strMSG As String = ""

        ' Each helper returns a negative value on failure, and this method stops at the first one;
        ' on that path Rpt.Page.End is not reached.
        Try
            Dim Rpt As AdvanceSoftware.VBReport.CellReport
            Rpt = Me.XlsxReport1
            ' m_SeiqNow holds the per-invoice state read and written by all the methods below, so
            ' it is reset before this billing destination's code is loaded.
            m_SeiqNow.Initialize()
            m_SeiqNow.SeqskCd = CStr(m_drSeqsk.Item("SEQSK_CD"))
            ' The two tax settings are copied from gusrFK02_Seqsk right after this lookup;
            ' SetTokskGenbaInfo and MakeNewPage_Kagami_GenbaKei branch on them.
            FK02_Search_Seqsk(m_SeiqNow.SeqskCd, False, FK02Siyokbn.SiyoAll, "")
            m_SeiqNow.tokskTaxProcFl = gusrFK02_Seqsk.TAX_PROC_FL
            m_SeiqNow.tokskTaxGenbaBetu = gusrFK02_Seqsk.TAX_GENBA_BETU
            '-----------------
            ' 伝票は得意先・現場・日付順
            '-----------------
            m_SeiqNow.drDen = m_dtSeqskUriDen.Select("SEQSK_CD = '" & CStr(m_drSeqsk.Item("SEQSK_CD")) & "'" _
                                                    , "TOKSK_CD ASC, GENBA_CD ASC, KESSAN_AKADEN DESC" _
                                                    & ", SORT_YMD ASC, JYU_NO ASC, JYU_LINE_NO ASC, DEN_NO ASC")
            '-----------------
            ' 請求先-現場情報
            '-----------------
            If SetTokskGenbaInfo(strMSG) < 0 Then
                ' SetTokskGenbaInfo reads drDen, which must already be filtered to this billing
                ' destination and grouped by customer and then site; its error text comes back in
                ' strMSG and is shown by the Finally block.
                Exit Try
            End If
            '-----------------
            ' 請求先-現場毎か？
            '-----------------
            If m_Joken.genbaBetu Then
                '------------------------
                ' 現場別請求書あり
                '------------------------
                '---- 鏡シート作成 ----
                If MakeNewPage(topPageType.Kagami, "", "", "", "") < 0 Then
                    ' A failure creating the topPageType.Kagami page ends the invoice before any
                    ' slip is printed.
                    Exit Try
                End If

                ' In site-separated mode the first customer's first site gets its KoGenba page
                ' here, and the loop opens later pages only when the customer or site changes; the
                ' Count check avoids indexing an empty list when there are no slips.
                If m_SeiqNow.List_UriToksk.Count > 0 Then
                    If MakeNewPage(topPageType.KoGenba, m_SeiqNow.List_UriToksk(0).TokskCd, m_SeiqNow.List_UriToksk(0).List_GenbaCd(0), "", "") < 0 Then
                        Exit Try
                    End If
                End If
            Else
                '------------------------
                ' 現場別請求書なし
                '------------------------
                If MakeNewPage(topPageType.OneGenba, "", "", "", "") < 0 Then
                    ' Without site-separated invoices, a single OneGenba page is started and all
                    ' sites follow one another on it.
                    Exit Try
                End If

            End If

            Dim PrintDen As Boolean         ' 伝票データを印刷するときTrue
            Dim bNewGenba As Boolean        ' TrueのときはFLOOPでトップデータを設定

            ' PrintDen makes the first pass skip the customer comparison, because row 0 has no
            ' previous row; bNewGenba makes that first pass print a site heading.
            PrintDen = True
            bNewGenba = True
            For i As Integer = 0 To m_SeiqNow.drDen.Length - 1
                '
                '-----------------
                ' 別請求先印刷
                '-----------------
                If PrintDen Then
                    PrintDen = False     ' 最初の１回目は印刷処理スキップ
                Else
                    ' A customer change closes the previous site and then the previous customer;
                    ' both subtotals are printed before setSeiqNow(i) moves m_SeiqNow to the new
                    ' row.
                    If CStr(m_SeiqNow.drDen(i - 1).Item("TOKSK_CD")) <> CStr(m_SeiqNow.drDen(i).Item("TOKSK_CD")) Then
                        '----------------------
                        ' 請求先-現場-集計行
                        '----------------------
                        If Print_MeisaiGenbaGokei() < 0 Then
                            Exit Try
                        End If
                        '----------------------
                        ' 請求先-集計行
                        '----------------------
                        If Print_MeisaiTokskGokei() < 0 Then
                            Exit Try
                        End If

                        ' m_SeiqNow is pointed at the new customer's row before its page is
                        ' opened.
                        setSeiqNow(i)

                        '-----------------------------
                        ' 前に書き途中のページが
                        ' ある場合があるためPB
                        '-----------------------------
                        If m_Joken.genbaBetu = True Then
                            ' In site-separated mode each new customer starts on its own KoGenba
                            ' page, passing the trimmed codes of row i.
                            If MakeNewPage(topPageType.KoGenba, CStr(m_SeiqNow.drDen(i).Item("TOKSK_CD")).Trim _
                                                              , CStr(m_SeiqNow.drDen(i).Item("GENBA_CD")).Trim, "", "") < 0 Then
                                Exit Try
                            End If
                        End If
                        ' This forces the site heading branch for this row. Example: rows A/001
                        ' then B/001 share site code 001, so without this flag no heading would be
                        ' printed for customer B.
                        bNewGenba = True
                    End If
                End If

                '-----------------
                ' 別現場印刷
                '-----------------
                If bNewGenba Then
                    ' A site heading is printed, and m_genbaZeiByZeirit is emptied at each
                    ' heading, so whatever it collects belongs to a single site.
                    setSeiqNow(i)
                    '-----------------------
                    ' 請求書部 現場設定
                    '-----------------------
                    If Print_MeisaiGenbaTop() < 0 Then
                        Exit Try
                    End If
                    Call m_genbaZeiByZeirit.Clear()
                    bNewGenba = False
                Else
                    ' Same customer with a new site, for example rows A/001 then A/002: the site
                    ' subtotal is printed, a new page is opened in site-separated mode, and then
                    ' the new heading is printed.
                    If CStr(m_SeiqNow.drDen(i - 1).Item("GENBA_CD")) <> CStr(m_SeiqNow.drDen(i).Item("GENBA_CD")) Then
                        '----------------------
                        ' 請求先-現場-集計行
                        '----------------------
                        If Print_MeisaiGenbaGokei() < 0 Then
                            Exit Try
                        End If
                        '-----------------------------
                        ' 請求先が同じで現場が違う
                        '-----------------------------
                        setSeiqNow(i)

                        If m_Joken.genbaBetu = True Then
                            '-----------------------------
                            ' 前に書き途中のページが
                            ' ある場合があるためPB
                            '-----------------------------
                            If MakeNewPage(topPageType.KoGenba, CStr(m_SeiqNow.drDen(i).Item("TOKSK_CD")).Trim _
                                                              , CStr(m_SeiqNow.drDen(i).Item("GENBA_CD")).Trim, "", "") < 0 Then
                                Exit Try
                            End If
                        End If
                        '-----------------------
                        ' 請求書部 現場設定
                        '-----------------------
                        If Print_MeisaiGenbaTop() < 0 Then
                            Exit Try
                        End If
                        Call m_genbaZeiByZeirit.Clear()
                    End If
                End If

                ' Called for every row, so DATA_NO, JMEI_SEQ and RENTAL_FL used by
                ' Print_OneDenpyo_Uri always come from row i, even when no break occurred.
                setSeiqNow(i)
                '-----------------
                ' 売上伝票印刷
                '-----------------
                If Print_OneDenpyo_Uri() < 0 Then
                    Exit Try
                End If

            Next

            '----------------------
            ' 請求先-現場-集計行
            '----------------------
            If Print_MeisaiGenbaGokei() < 0 Then
                ' The last site's subtotal is still open after the loop, so it is printed here;
                ' this call also runs when drDen is empty.
                Exit Try
            End If
            '
            '-----------------------------------------------------------------------------------
            ' 集計は請求先で１件だけの時は請求先明細集計を印刷しない
            '-----------------------------------------------------------------------------------
            If m_SeiqNow.List_UriToksk.Count > 1 Then
                ' Example: with customers A and B, A's subtotal was printed at the break inside
                ' the loop and B's is printed here; with only A, no customer subtotal row is
                ' printed.
                If Print_MeisaiTokskGokei() < 0 Then
                    Exit Try
                End If
            End If

            ' injiKubunKisai chooses between printing the per-rate totals through
            ' Print_ZeiritGokei and adding the outer-tax block through MakeNewPage_Kagami_SeiqZei.
            If m_Joken.genbaBetu = False Then ' ※現場別ならスキップ
                '---------------------------------
                ' （集計）（消費税）を印刷
                '---------------------------------
                If m_Joken.injiKubunKisai Then
                    '----- 明細掲載なら別ページ出力なし ----
                    Call Print_ZeiritGokei()
                Else
                    '-----------------------
                    ' 別ページに外税を印刷する
                    '-----------------------
                    If MakeNewPage_Kagami_SeiqZei(strMSG) < 0 Then
                        ' MakeNewPage_Kagami_SeiqZei returns its message in strMSG, so the Finally
                        ' block shows it.
                        Exit Try
                    End If
                End If
            End If

            ' The current page is ended only after every row and total has been written.
            Rpt.Page.End()
            Rpt = Nothing

            retVal = 0

        Catch ex As Exception
            ' GetFrame(0) of a new StackTrace is this method, so the message names the type and
            ' method where the exception was caught.
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMSG = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        Finally
            ' The message is shown once, whether it came from an exception or from a helper's
            ' ByRef message; a helper that fails without a message shows nothing here.
            If strMSG <> "" Then
                Call MessageBox.Show(strMSG, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Copies the slip keys and the trimmed customer and site codes and names of drDen row
    ''' PI_denIdx into m_SeiqNow. The index must be valid, and a conversion error propagates to the
    ''' caller's Catch.
    ''' </summary>
    Private Sub setSeiqNow(ByVal PI_denIdx As Integer)

        m_SeiqNow.denIdx = PI_denIdx

        ' DATA_NO and JMEI_SEQ select the slip's lines in Print_OneDenpyo_Uri; RENTAL_FL decides
        ' whether JMEI_SEQ is used there.
        m_SeiqNow.denDataNo = CInt(m_SeiqNow.drDen(PI_denIdx).Item("DATA_NO"))
        m_SeiqNow.denJMeiSeq = CInt(m_SeiqNow.drDen(PI_denIdx).Item("JMEI_SEQ"))
        m_SeiqNow.denRentalFl = CInt(m_SeiqNow.drDen(PI_denIdx).Item("RENTAL_FL"))

        m_SeiqNow.TokskCd = CStr(m_SeiqNow.drDen(PI_denIdx).Item("TOKSK_CD")).Trim
        m_SeiqNow.GenbaCd = CStr(m_SeiqNow.drDen(PI_denIdx).Item("GENBA_CD")).Trim
        ' These names are passed to the continuation pages that Print_OneDenpyo_Uri opens.
        m_SeiqNow.mstTokskNm = CStr(m_SeiqNow.drDen(PI_denIdx).Item("TOKSK_MST_NM12")).Trim
        m_SeiqNow.mstGenbaNm = CStr(m_SeiqNow.drDen(PI_denIdx).Item("GENBA_MST_NM12")).Trim

    End Sub
    ''' <summary>
    ''' 請求先-現場情報 設定
    ''' </summary>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 請求書データ作成
    ''' </remarks>
    Private Function SetTokskGenbaInfo(ByRef PO_ErrMsg As String) As Integer

        ' Assigning to the function name sets its result; it stays -255 unless the end of the Try
        ' is reached.
        SetTokskGenbaInfo = -255

        Try
            PO_ErrMsg = ""
            ' m_TotalByZeirit is cleared at the start of every invoice.
            Call m_TotalByZeirit.Clear()

            ' With no slips, no customer entries or totals are added and the result is still 0.
            If m_SeiqNow.drDen.Length > 0 Then
                '-----------------------------
                ' 請求伝票
                '-----------------------------

                Dim WK As typSubTokskInfo
                ' An entry is added only when its TokskCd is set, so this starting WK is never
                ' added unless a row fills it.
                WK = New typSubTokskInfo

                Dim drBake As DataRow = Nothing
                For i As Integer = 0 To m_SeiqNow.drDen.Length - 1
                    With m_SeiqNow.drDen(i)
                        ' On the first row or on a customer change, the finished entry is added
                        ' and a new one starts with this row's customer and its first site.
                        If i = 0 OrElse CStr(m_SeiqNow.drDen(i - 1).Item("TOKSK_CD")) <> CStr(.Item("TOKSK_CD")) Then
                            If WK.TokskCd <> "" Then
                                Call m_SeiqNow.List_UriToksk.Add(WK)
                            End If
                            WK = New typSubTokskInfo
                            WK.Initialize()
                            WK.TokskCd = CStr(.Item("TOKSK_CD")).Trim
                            WK.TokskNm = CStr(.Item("TOKSK_MST_NM12")).Trim
                            drBake = Nothing

                            WK.List_GenbaCd.Add(CStr(.Item("GENBA_CD")).Trim)
                            WK.List_GenbaNm.Add(CStr(.Item("GENBA_MST_NM12")).Trim)
                            WK.List_DataKbn.Add(CType(CInt(.Item("DATA_KBN")), enmDataKbn))

                            ' drBake remembers the row of the last site recorded for the current
                            ' customer. Example: rows A/001, A/001, A/002, B/001 give A the sites
                            ' [001, 002] and B the site [001].
                            drBake = m_SeiqNow.drDen(i)
                        Else
                            ' A new site is appended only when GENBA_CD differs from drBake's, so
                            ' repeated rows of one site add nothing.
                            If drBake Is Nothing OrElse CStr(drBake.Item("GENBA_CD")) <> CStr(.Item("GENBA_CD")) Then
                                WK.List_GenbaCd.Add(CStr(.Item("GENBA_CD")))
                                WK.List_GenbaNm.Add(CStr(.Item("GENBA_MST_NM12")))
                                WK.List_DataKbn.Add(CType(CInt(.Item("DATA_KBN")), enmDataKbn))
                                drBake = m_SeiqNow.drDen(i)
                            End If
                        End If
                    End With
                Next
                ' The last customer is added here, because no later break would add it.
                If WK.TokskCd <> "" Then
                    Call m_SeiqNow.List_UriToksk.Add(WK)
                End If

                ' The second pass computes per-site totals for each customer entry.
                For i As Integer = 0 To m_SeiqNow.List_UriToksk.Count - 1
                    Dim tokInfo As typSubTokskInfo = m_SeiqNow.List_UriToksk(i)
                    With tokInfo

                        For ix As Integer = 0 To .List_GenbaCd.Count - 1
                            Dim genbaZeioff As Decimal = 0
                            Dim genbaZei As Decimal = 0

                            '----------------------------
                            ' 請求伝票
                            '----------------------------
                            Dim drZei() As DataRow = m_dsSeq.Tables("SeqUriage").Select(
                                                "SEQSK_CD = '" & m_SeiqNow.SeqskCd &
                                                "' AND TOKSK_CD = '" & .TokskCd & "'" &
                                                " AND GENBA_CD = '" & .List_GenbaCd(ix) & "'" &
                                                " AND DATA_KBN = " & enmDataKbn.Uriage)
                            ' Sums the SeqUriage rows of kind Uriage for this billing destination,
                            ' customer and site. Example: ZEIOFF 1000 and 2000 with IKKATUZEI 100
                            ' and 200 give genbaZeioff 3000 and genbaZei 300.
                            For ii As Integer = 0 To drZei.Length - 1
                                genbaZeioff += CDec(drZei(ii).Item("ZEIOFF"))
                                genbaZei += CDec(drZei(ii).Item("IKKATUZEI"))
                            Next
                            ' Only under GyoUchi with per-site tax turned on, the site's SeqZei
                            ' tax is added too; continuing the example, a SeqZei row of 50 makes
                            ' genbaZei 350.
                            If m_SeiqNow.tokskTaxProcFl = genmTaxProcFl.GyoUchi _
                                        AndAlso m_SeiqNow.tokskTaxGenbaBetu = genmTaxGenbaBetu.chkOn Then
                                '----------------------------
                                ' 消費税
                                '----------------------------
                                Dim drZei2() As DataRow = m_dsSeq.Tables("SeqZei").Select(
                                        "SEQSK_CD = '" & m_SeiqNow.SeqskCd &
                                        "' AND TOKSK_CD = '" & .TokskCd & "'" &
                                        " AND GENBA_CD = '" & .List_GenbaCd(ix) & "'")

                                For ii As Integer = 0 To drZei2.Length - 1
                                    genbaZei += CDec(drZei2(ii).Item("IKKATUZEI"))
                                Next
                            End If

                            ' Appended in List_GenbaCd order, so index ix matches the same site in
                            ' MakeNewPage_Kagami_GenbaKei.
                            .List_GenbaZeioff.Add(genbaZeioff)
                            .List_GenbaZei.Add(genbaZei)

                            ' Customer totals are the sums of their site totals.
                            .tokskKeiNuki += genbaZeioff
                            .tokskKeiZei += genbaZei
                        Next

                        ' The updated tokInfo is stored back at index i, so the lists and totals
                        ' built on the local variable reach later readers of List_UriToksk.
                        m_SeiqNow.List_UriToksk(i) = tokInfo
                        ' Billing-destination totals are the sums of the customer totals.
                        m_SeiqNow.seqskKeiNuki += .tokskKeiNuki
                        m_SeiqNow.seqskKeiZei += .tokskKeiZei
                    End With
                Next


            End If

            SetTokskGenbaInfo = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            ' The message goes back through PO_ErrMsg, and the caller displays it.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        End Try

    End Function

    ''' <summary>
    ''' 売上伝票印刷
    ''' </summary>
    ''' <remarks></remarks>
    Private Function Print_OneDenpyo_Uri() As Integer
        Dim strMSG As String = ""
        ' WID stays -255 unless every line is printed.
        Dim WID As Integer = -255

        Dim drUri() As DataRow

        Try

            ' For rental slips all lines of the DATA_NO are taken, ordered by LINE_NO and then
            ' GYO_SYU_FL; for other slips only the JMEI_SEQ detail is taken.
            If m_SeiqNow.denRentalFl = 1 Then
                '------------------
                ' レンタル
                '------------------
                drUri = m_dsSeq.Tables("SeqUriage").Select(
                                "DATA_NO = " & CStr(m_SeiqNow.denDataNo) & "" _
                                , "LINE_NO ASC, GYO_SYU_FL ASC")
            Else
                drUri = m_dsSeq.Tables("SeqUriage").Select(
                                "DATA_NO = " & CStr(m_SeiqNow.denDataNo) & "" &
                                " AND JMEI_SEQ = " & CStr(m_SeiqNow.denJMeiSeq) & "" _
                                , "LINE_NO ASC")
            End If

            ' Each line is printed and added to the totals.
            For i As Integer = 0 To drUri.Length - 1
                '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
                If m_SeiqNow.meisaiCnt <> 1 AndAlso m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                    ' When meisaiCnt has reached m_design_meisaiCnt + 1 and is not 1, a
                    ' continuation page carrying the current customer and site names is opened
                    ' before the line is written.
                    If MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0 Then
                        Exit Try
                    End If
                End If


                ' Lines at or above gunyTAX_LAST_LINE_NO are not printed, but they are still added
                ' to the totals below.
                If CInt(drUri(i).Item("LINE_NO")) < gunyTAX_LAST_LINE_NO Then
                    ' Normal lines go to Print_MeisaiUriNormal and all other GYO_SYU_FL values go
                    ' to Print_MeisaiUriSystemUse, with the line's index in drUri.
                    If CInt(drUri(i).Item("GYO_SYU_FL")) = KbnDef.gyo_syu_fl.Normal Then
                        If Print_MeisaiUriNormal(drUri(i), i) < 0 Then
                            Exit Try
                        End If
                    Else
                        If Print_MeisaiUriSystemUse(drUri(i), i) < 0 Then
                            Exit Try
                        End If
                    End If
                End If

                '---- 合計印字準備 -----
                m_SeiqNow.tokskKeiNuki += CDec(drUri(i).Item("ZEIOFF"))
                ' These sums run for every line, printed or not; genbaDenCount counts lines, not
                ' slips.
                m_SeiqNow.tokskKeiZei += CDec(drUri(i).Item("IKKATUZEI"))
                m_SeiqNow.genbaDenCount += 1

                ' Lines with DENKU_CD "590" are left out of the per-rate totals but remain in the
                ' sums above.
                If CStr(drUri(i).Item("DENKU_CD")) <> "590" Then
                    Call AddToTotalByZeirit_genba(CStr(drUri(i).Item("KAZEI_CD")), CStr(drUri(i).Item("KAZEI_RM")) _
                                   , CInt(drUri(i).Item("ZEIRIT")), CDec(drUri(i).Item("KIN")) _
                                   , CDec(drUri(i).Item("ZEIOFF")), CDec(drUri(i).Item("IKKATUZEI")))
                End If

            Next

            ' Success is reported only after the last line of the slip.
            WID = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            strMSG = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        Finally
            If strMSG <> "" Then
                Call MessageBox.Show(strMSG, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return WID

    End Function


    ''' <summary>
    ''' 請求書用紙を新規ページとして作成（鏡：入金明細）
    ''' </summary>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeNewPage_Kagami_NyukinMei(ByRef PO_ErrMsg As String) As Integer

        ' Result stays -255 unless all payment rows and their total are printed.
        Dim retVal As Integer = -255

        Try
            PO_ErrMsg = ""

            Dim Rpt As AdvanceSoftware.VBReport.CellReport
            Rpt = Me.XlsxReport1
            ' ===============================================================
            ' === 請求書部 入金明細 設定 ===
            ' ===============================================================

            Dim drNs() As DataRow = m_dsSeq.Tables("SeqNyukin").Select(
                                "SEQSK_CD = '" & m_SeiqNow.SeqskCd & "'",
                                "SORT_YMD ASC, DEN_NO ASC, LINE_NO ASC")
            ' With no SeqNyukin rows for this billing destination, nothing is printed and the
            ' result is 0.
            If drNs.Length > 0 Then
                ' A heading is printed before the first row.
                If Print_MeisaiNyukinTop() < 0 Then
                    Exit Try
                End If

                For i As Integer = 0 To drNs.Length - 1
                    '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
                    If m_SeiqNow.meisaiCnt <> 1 AndAlso m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                        ' A full page opens a new page without customer or site names.
                        If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                            Exit Try
                        End If
                    End If

                    ' Rows are printed in order of SORT_YMD, DEN_NO and LINE_NO.
                    If Print_MeisaiNyukin(drNs(i)) < 0 Then
                        Exit Try
                    End If
                Next

                '---- 請求書部 入金明細 集計行 ----
                If Print_MeisaiNyukinGokei() < 0 Then
                    Exit Try
                End If
            End If

            retVal = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' 請求書用紙を新規ページとして作成（鏡：現場別売上計）
    ''' </summary>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeNewPage_Kagami_GenbaKei(ByRef PO_ErrMsg As String) As Integer

        ' Result stays -255 unless every total row is written.
        Dim retVal As Integer = -255

        Try
            PO_ErrMsg = ""

            Dim Rpt As AdvanceSoftware.VBReport.CellReport
            Rpt = Me.XlsxReport1

            '---- すでに新規頁状態なら空行作成なし ----
            If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                ' If the page is already full, a new page is started before anything is written.
                If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                    Exit Try
                End If
            End If

            '-- 新頁状態でなければ１行空行挿入 --
            If m_SeiqNow.cy <> 0 Then
                '-- 新頁状態なら空行作成なし ---
                m_SeiqNow.MeisaiCountUp()
                '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
                If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                    ' Because the blank row may fill the page, the same full-page check follows
                    ' it.
                    If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                        Exit Try
                    End If
                End If
            End If

            If m_SeiqNow.List_UriToksk.Count > 0 Then
                ' The notice is written only when at least one customer entry exists, but its row
                ' is counted either way.
                Rpt.Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "※現場毎の請求書は次頁以降に記載します。"
            End If

            m_SeiqNow.MeisaiCountUp()

            '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
            If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                    Exit Try
                End If
            End If

            '-- 新頁状態でなければ空行1～2行挿入 タイトルとの空き行 --
            If m_SeiqNow.cy <> 0 Then
                ' A blank row separates the notice from the totals that follow, unless a new page
                ' has just started.
                m_SeiqNow.MeisaiCountUp()
            End If

            ' With more than one customer, each customer gets a header row with its name and
            ' totals; with one customer only its site rows are written.
            For iTok As Integer = 0 To m_SeiqNow.List_UriToksk.Count - 1
                With m_SeiqNow.List_UriToksk(iTok)
                    '---- 現場集計数 ----
                    If m_SeiqNow.List_UriToksk.Count > 1 Then
                        '-- 新頁状態なら空行作成なし ---
                        If iTok <> 0 Then
                            ' Every customer except the first is preceded by a blank row.
                            m_SeiqNow.MeisaiCountUp()
                        End If

                        If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                            If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                                Exit Try
                            End If
                        End If

                        '--- 得意先名出力 ---
                        Rpt.Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "【" & .TokskNm & "】"
                        Rpt.Cell("**明細_金額", 0, m_SeiqNow.cy).Attr.Format = "#,##0"
                        Rpt.Cell("**明細_金額", 0, m_SeiqNow.cy).Value = .tokskKeiNuki
                        ' Under GyoSoto the tax is written even when it is 0; under other settings
                        ' a zero tax leaves the cell empty.
                        If m_SeiqNow.tokskTaxProcFl = genmTaxProcFl.GyoSoto Then
                            Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Attr.Format = "#,##0"
                            Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = .tokskKeiZei
                        Else
                            If Not .tokskKeiZei = 0 Then
                                Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Attr.Format = "#,##0"
                                Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = .tokskKeiZei
                            End If
                        End If
                        Call m_SeiqNow.MeisaiCountUp()
                    End If

                    '---- 現場数 ----
                    For iGen As Integer = 0 To .List_GenbaCd.Count - 1
                        ' 請求伝票のみ印刷
                        If .List_DataKbn(iGen) = enmDataKbn.Uriage Then
                            '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
                            If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                                ' The full-page check runs before each site row.
                                If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                                    Exit Try
                                End If
                            End If

                            '--- 現場名出力 ---
                            If .List_GenbaNm(iGen).Trim = "" Then
                                ' A blank site name is printed with a fixed label instead.
                                Rpt.Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "< (現場指定なし) 合計 >"
                            Else
                                Rpt.Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "<" & .List_GenbaNm(iGen) & " 合計 >"
                            End If
                            Rpt.Cell("**明細_金額", 0, m_SeiqNow.cy).Attr.Format = "#,##0"
                            ' List_GenbaZeioff and List_GenbaZei are read with the same index as
                            ' List_GenbaNm, because SetTokskGenbaInfo built them in site order.
                            ' Sites whose kind is not Uriage are skipped and use no row.
                            Rpt.Cell("**明細_金額", 0, m_SeiqNow.cy).Value = .List_GenbaZeioff(iGen)
                            If m_SeiqNow.tokskTaxProcFl = genmTaxProcFl.GyoSoto Then
                                Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Attr.Format = "#,##0"
                                Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = .List_GenbaZei(iGen)
                            Else
                                If Not .List_GenbaZei(iGen) = 0 Then
                                    Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Attr.Format = "#,##0"
                                    Rpt.Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = .List_GenbaZei(iGen)
                                End If
                            End If

                            ' Each written site row moves on to the next row.
                            Call m_SeiqNow.MeisaiCountUp()
                        End If
                    Next
                End With
            Next

            ' Success is reported only after every customer and site row is written.
            Rpt = Nothing

            retVal = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' 外税が有の場合、
    ''' </summary>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeNewPage_Kagami_SeiqZei(ByRef PO_ErrMsg As String) As Integer

        ' Result stays -255 unless the tax line is printed or nothing needs printing.
        Dim retVal As Integer = -255

        Try
            PO_ErrMsg = ""

            Dim Rpt As AdvanceSoftware.VBReport.CellReport
            Rpt = Me.XlsxReport1

            Dim iPrintZei As Decimal

            '- 外税印刷
            Dim drZei() As DataRow = Nothing

            ' Only SeqZei rows of this billing destination with DENKU_CD "991" are read.
            drZei = m_dsSeq.Tables("SeqZei").Select(
                     "SEQSK_CD = '" & m_SeiqNow.SeqskCd &
                    "' AND DENKU_CD = '991'")


            ' With no such rows, nothing is printed and the result is 0.
            If drZei.Length > 0 Then
                iPrintZei = 0
                For i As Integer = 0 To drZei.Length - 1
                    ' The tax line shows the sum of all matched rows.
                    iPrintZei = iPrintZei + CDec(drZei(i).Item("IKKATUZEI"))
                Next
                ' ただし税額0円なら外税非表示
                If iPrintZei = 0 Then
                    ' A zero sum, for example +500 and -500, prints nothing and still counts as
                    ' success.
                    retVal = 0
                    Exit Try
                End If

                '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
                If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                    ' A full page opens a new page before the blank row.
                    If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                        Exit Try
                    End If
                End If

                '-- 新頁状態でなければ１行空行挿入 --
                If m_SeiqNow.cy <> 0 Then
                    '-- 新頁状態なら空行作成なし ---
                    m_SeiqNow.MeisaiCountUp()
                    '--- 2行に２分割される場合2行以上明細数が残ってれば改頁
                    If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                        ' Because the blank row may fill the page, the check runs again before the
                        ' tax line.
                        If MakeNewPage(topPageType.None, "", "", "", "") < 0 Then
                            Exit Try
                        End If
                    End If
                End If

                ' The date comes from the first matched row; Select is given no sort order here.
                If Print_MeisaiUriTax(CStr(drZei(0).Item("SORT_YMD")).Trim, iPrintZei) < 0 Then
                    Exit Try
                End If

            End If
            Rpt = Nothing

            ' Success is reported after the tax line or when there are no matching rows.
            retVal = 0

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            ' The message goes back through PO_ErrMsg, and Print_OneSeqsk displays it.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name

        End Try

        Return retVal

    End Function

End Class
