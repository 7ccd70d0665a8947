' These routines write the detail rows of an invoice sheet into the XlsxReport1 template: tax-only
' rows, deposit rows, site and customer headings, site and customer subtotals, and the final
' pre-tax, tax and total block. Each one fills named template cells at row offset m_SeiqNow.cy and
' then calls m_SeiqNow.MeisaiCountUp, so all of them share one cursor and one row counter
' (meisaiCnt) and must run one after another in page order. Before writing, most of them compare
' meisaiCnt with m_design_meisaiCnt + 1 and call MakeNewPage, so that a row is not written past
' the page's detail capacity. Running totals (NyukinKei, tokskKeiNuki, tokskKeiZei,
' m_TotalByZeirit) are added to while rows are printed and are cleared by the subtotal routines
' once their row is out. Each function returns 0 on success and -255 when page creation fails or
' an exception occurs; an exception also raises a message box.
Imports System.Linq
Imports jp.co.fkjp.common
Imports jp.co.fkjp.common.FileUtility
Imports jp.co.fkjp.table
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model
Imports FarPoint.Win
Imports jp.co.fkjp.common.reports
Imports System.Reflection
Imports jp.co.fkjp.tool
Imports jp.co.fkjp.tool.DatUtility
Imports DL18 = MiteRio.MDL_DL18_001
Imports System.Collections.Generic
Imports AdvanceSoftware.VBReport


Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001


    ' v---- 請求先ごと処理内の変数 ----v

    ' 請求書生成時にのみ必要な変数

    '==============================================================================
    ' 見出し以外で請求消費税行を印字
    '==============================================================================
    Private Function Print_MeisaiUriTax(ByVal PI_Ymd As String, ByVal PI_Zeikin As Decimal) As Integer
        Dim WW_ERR_MES As String = ""
        ' -255 stays the result unless the Try block runs to its end; both the Exit Try after a
        ' failed MakeNewPage and an exception leave it in place.
        Dim WW_ERR_SW As Integer = -255
        Try
            ' This writes at the current row with no page-capacity check, so the caller must make
            ' sure the cursor is on a usable row.
            With Me.XlsxReport1

                ' 売上日
                .Cell("**開始日", 0, m_SeiqNow.cy).Value = Com06.ToYMDFormat(PI_Ymd.Trim(), Com06.FORMAT_DATE_TYPE.SLASH_2YMD)
                ' Remembering the printed date lets Print_MeisaiNyukin print a deposit's date only
                ' when it differs from the last date shown.
                m_SeiqNow.nowDenYmd = PI_Ymd.Trim()

                ' 品名
                .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "請求時消費税"

                ' 消費税
                .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(PI_Zeikin)

                ' The cursor moves on after the row so that the next writer does not overwrite
                ' this one.
                m_SeiqNow.MeisaiCountUp()

            End With

            WW_ERR_SW = 0
        Catch ex As Exception
            ' A StackTrace created inside the method has the current method at frame 0, so the
            ' message names this class and function without hard-coding them.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            ' Control passes to Finally, which shows the message box; the Catch block itself only
            ' builds the text.
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                ' The caption is the invoice sheet name constant, so every failure in these
                ' routines looks the same to the user.
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        ' Callers must test for a negative value, because no exception escapes this function.
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書入金明細行印字
    '==============================================================================
    Private Function Print_MeisaiNyukin(ByRef PI_dr As DataRow) As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            With Me.XlsxReport1

                ' 日付ブレイク時、日付印字
                If (m_SeiqNow.nowDenYmd <> CStr(PI_dr("SORT_YMD")).Trim()) Then
                    ' This is a date break. For example, for two deposits on the same SORT_YMD,
                    ' the first prints the date and the second leaves the date cell blank. The
                    ' comparison trims the value, but the printed text uses the untrimmed
                    ' ToString.
                    .Cell("**開始日", 0, m_SeiqNow.cy).Value = Com06.ToYMDFormat(PI_dr("SORT_YMD").ToString(), Com06.FORMAT_DATE_TYPE.SLASH_2YMD)
                    m_SeiqNow.nowDenYmd = CStr(PI_dr("SORT_YMD")).Trim()
                End If

                ' 品名
                .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = CStr(PI_dr("DENKU_RM")) _
                                                                & " " & CStr(PI_dr("KOZA_NM"))

                ' 金額
                .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(CStr(PI_dr("KIN")))

                ' 備考
                .Cell("**明細_備考", 0, m_SeiqNow.cy).Value = PI_dr("BIKOU").ToString()

                ' 金額集計
                m_SeiqNow.NyukinKei += CDec(PI_dr("KIN"))

                ' NyukinKei has just been increased by KIN. A DBNull KIN makes CDec throw, which
                ' lands in Catch and returns -255. The sum is printed and cleared by
                ' Print_MeisaiNyukinGokei.
                m_SeiqNow.MeisaiCountUp()
            End With

            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書入金TOP行印字
    '==============================================================================
    Private Function Print_MeisaiNyukinTop() As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            With Me.XlsxReport1
                ' 現場指定がある時は、ページブレイク
                If (m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1) Then
                    If (Me.MakeNewPage(topPageType.None, "", "", "", "") < 0) Then
                        Exit Try
                    End If
                End If

                ' 見出し印字時は、行進めない
                If (m_SeiqNow.cy <> 0) Then
                    ' A blank spacer row is inserted unless the cursor is at 0, i.e. right under a
                    ' heading. With a capacity of 30, a meisaiCnt of 30 becomes 31 here and the
                    ' second check below starts a new page.
                    m_SeiqNow.MeisaiCountUp()
                End If

                ' 行数ブレイク時、ページブレイク
                If (m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1) Then
                    ' This check repeats because the spacer row itself can push the counter past
                    ' the page.
                    If (Me.MakeNewPage(topPageType.None, "", "", "", "") < 0) Then
                        Exit Try
                    End If
                End If

                ' 入金TOP行を印字
                .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "【 入 金 】"
                m_SeiqNow.MeisaiCountUp()
                ' Clearing the last date forces the first deposit after this heading to print its
                ' date.
                m_SeiqNow.nowDenYmd = ""
            End With

            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書入金合計行印字
    '==============================================================================
    Private Function Print_MeisaiNyukinGokei() As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            With Me.XlsxReport1
                ' 行数ブレイク時、ページブレイク
                If (m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1) Then
                    If (Me.MakeNewPage(topPageType.None, "", "", "", "") < 0) Then
                        Exit Try
                    End If
                End If

                ' 集計金額印字
                .Cell("**明細_合計", 0, m_SeiqNow.cy).Value = "【　入 金 計  】"
                .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.NyukinKei)
                ' The total is printed, and NyukinKei is then set to Nothing, i.e. the default
                ' value of its type, so the next deposit group starts from an empty sum.
                m_SeiqNow.MeisaiCountUp()

                ' 入金計クリア
                m_SeiqNow.NyukinKei = Nothing

            End With

            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書現場TOP行印字
    '==============================================================================
    Private Function Print_MeisaiGenbaTop() As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            With Me.XlsxReport1
                ' 現場指定がある時は、ページブレイク
                If (m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1) Then
                    ' Site-level page breaks pass the current customer and site names, unlike the
                    ' deposit routines.
                    If (Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0) Then
                        Exit Try
                    End If
                End If

                ' 見出し印字時は、行進めない
                If (m_SeiqNow.cy <> 0) Then
                    ' This follows the same spacer-row rule as the deposit heading: no blank line
                    ' directly under a page heading.
                    m_SeiqNow.MeisaiCountUp()
                End If

                ' 行数ブレイク時、ページブレイク
                If (m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1) Then
                    If (Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0) Then
                        Exit Try
                    End If
                End If

                ' 現場TOP行を印字
                If (m_SeiqNow.mstGenbaNm.Trim() = "") Then  ' 得意先指定あり・現場指定なし
                    ' A blank or whitespace-only site name gets a fixed placeholder label instead
                    ' of empty brackets.
                    .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "【 (現場指定なし) 】"
                Else                                                       ' 得意先指定あり・現場指定あり
                    .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = "【" & m_SeiqNow.mstGenbaNm & "】"
                End If

                m_SeiqNow.MeisaiCountUp()

                ' Resetting the date makes the first sales row under this site heading show its
                ' date.
                m_SeiqNow.nowDenYmd = ""
            End With

            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書得意先計行印字
    '==============================================================================
    Private Function Print_MeisaiTokskGokei() As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            With Me.XlsxReport1
                ' 行数ブレイク時、ページブレイク
                If (m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1) Then
                    ' The customer total row is guarded against page overflow like every other
                    ' total row.
                    If (Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0) Then
                        Exit Try
                    End If
                End If

                '集計金額印字
                .Cell("**明細_合計", 0, m_SeiqNow.cy).Value = "【" & m_SeiqNow.mstTokskNm & " 計】"

                ' 売上額行印字
                .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.tokskKeiNuki)
                ' In GyoSoto mode the tax cell is always filled, even with 0. In every other mode
                ' it is filled only when the customer's tax total is non-zero.
                If m_SeiqNow.tokskTaxProcFl = FKDef.genmTaxProcFl.GyoSoto Then
                    .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.tokskKeiZei)
                Else
                    If m_SeiqNow.tokskKeiZei <> 0 Then  '外税の時だけ消費税額を印字
                        .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.tokskKeiZei)
                    End If
                End If

                ' After the row, tokskKeiNuki, tokskKeiZei and genbaDenCount are cleared. A zero
                ' genbaDenCount makes a following Print_MeisaiGenbaGokei call print nothing.
                m_SeiqNow.MeisaiCountUp()

                ' 得意先単位クリア
                m_SeiqNow.tokskKeiNuki = Nothing
                m_SeiqNow.tokskKeiZei = Nothing
                m_SeiqNow.genbaDenCount = Nothing
            End With

            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書現場計行印字
    '==============================================================================
    Private Function Print_MeisaiGenbaGokei() As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            ' 現場単位 合計行の印字 v--------------------

            If (m_SeiqNow.genbaDenCount = 0) Then
                ' A site with no counted slips gets no total rows at all. It is reported as
                ' success so that the caller carries on.
                WW_ERR_SW = 0
                Exit Try
            End If

            ' 未計算の現場に対し、消費税計算
            If m_SeiqNow.tokskTaxProcFl = FKDef.genmTaxProcFl.GyoNai Then
                ' Only GyoNai mode with the per-site flag set pulls the site's rows from the
                ' SeqZei table. The rows are matched on invoice-to, customer and site codes and
                ' are handed one by one to AddToTotalByZeirit_genba.
                If m_SeiqNow.tokskTaxGenbaBetu = FKDef.genmTaxGenbaBetu.chkOn Then
                    Dim seqzeiDr() As DataRow = m_dsSeq.Tables("SeqZei").Select("SEQSK_CD = '" & m_SeiqNow.SeqskCd &
                                                                            "' AND TOKSK_CD = '" & m_SeiqNow.TokskCd &
                                                                            "' AND GENBA_CD = '" & m_SeiqNow.GenbaCd & "'")

                    ' For an empty Select result this loop does nothing, and the printing below
                    ' then uses whatever m_genbaZeiByZeirit already holds.
                    For i As Integer = 0 To seqzeiDr.Length - 1
                        AddToTotalByZeirit_genba(seqzeiDr(i)("KAZEI_CD"), seqzeiDr(i)("KAZEI_RM"), seqzeiDr(i)("ZEIRIT"), seqzeiDr(i)("KIN"), seqzeiDr(i)("ZEIOFF"), seqzeiDr(i)("IKKATUZEI"))

                    Next
                End If
            End If


            With Me.XlsxReport1
                ' 現場合計の行数ブレイク時、ページブレイク
                If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                    ' This is the page check before the spacer line that separates the site total
                    ' block from the detail rows.
                    If Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0 Then
                        Exit Try
                    End If
                End If

                ' 現場合計行印字前に、1行挿入
                m_SeiqNow.MeisaiCountUp()

                ' 現場合計の行数ブレイク時、ページブレイク
                If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                    ' This re-check catches the case where the spacer row just used up the last
                    ' line of the page.
                    If Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0 Then
                        Exit Try
                    End If
                End If

                ' One total row is printed per entry, sorted by category code and then by rate, so
                ' the order is stable whatever order the entries were added in. Each row checks
                ' capacity itself, so the block can split across pages.
                For Each row In m_genbaZeiByZeirit.OrderBy(Function(n) n.KAZEI_CD).ThenBy(Function(n) n.ZEIRIT).ToArray
                    '行数ブレイク時、ページブレイク
                    If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                        If Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0 Then
                            Exit Try
                        End If
                    End If

                    Dim wzeiritRm As String
                    ' A zero rate shows only the category label. For example, a rate of 8 shows
                    ' KAZEI_RM followed by " 8%".
                    If row.ZEIRIT = 0 Then
                        wzeiritRm = row.KAZEI_RM
                    Else
                        wzeiritRm = row.KAZEI_RM & " " & row.ZEIRIT & "%"
                    End If

                    .Cell("**明細_合計", 0, m_SeiqNow.cy).Value = "【　現 場 計(" & wzeiritRm & ")  】"

                    ' 売上額行印字
                    .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(row.ZEIOFF)
                    ' Tax is always printed for GyoSoto, and also for GyoNai when the per-site
                    ' flag is on. Otherwise a zero tax cell is left blank.
                    If m_SeiqNow.tokskTaxProcFl = FKDef.genmTaxProcFl.GyoSoto _
                        OrElse (m_SeiqNow.tokskTaxProcFl = FKDef.genmTaxProcFl.GyoNai _
                                And m_SeiqNow.tokskTaxGenbaBetu = FKDef.genmTaxGenbaBetu.chkOn) Then
                        .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(row.IKKATUZEI)
                    Else
                        If row.IKKATUZEI <> 0 Then '外税の時だけ消費税額を印字
                            .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(row.IKKATUZEI)
                        End If
                    End If
                    ' The cursor advances per tax-rate row, so a site with two rates uses two
                    ' lines plus the spacer.
                    m_SeiqNow.MeisaiCountUp()
                Next row
            End With
            ' 現場単位 合計行の印字 ^--------------------

            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    ''' <summary>
    ''' 請求書売上額・消費税 行印字処理
    ''' </summary>
    Private Function Print_MeisaiUriGokei() As Integer
        Dim WW_ERR_MES As String = ""
        Dim WW_ERR_SW As Integer = -255
        Try
            With Me.XlsxReport1
                ' Exactly three rows are printed: i = 0 gives the pre-tax sales, i = 1 the tax,
                ' and i = 2 their sum. For example, seqskKeiNuki 10000 and seqskKeiZei 1000 print
                ' 10000, 1000 and 11000.
                For i As Integer = 0 To 2
                    '行数ブレイク時、ページブレイク
                    If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                        If Me.MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0 Then
                            Exit Try
                        End If
                    End If

                    ' 記号１ (印字エリアを網掛けするため)
                    .Cell("**明細_記号１", 0, m_SeiqNow.cy).Value = "＊＊"

                    ' 記号２ (印字エリアを網掛けするため)
                    .Cell("**明細_記号２", 0, m_SeiqNow.cy).Value = "＊＊"

                    ' 税抜売上額行印字
                    Select Case i
                        ' The marker text in the two symbol cells is filled for every row of this
                        ' block. It exists only so the template can shade the area.
                        Case 0
                            ' 税抜売上額
                            .Cell("**明細_合計", 0, m_SeiqNow.cy).Value = "税抜売上額"

                            ' 売上額行印字
                            .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.seqskKeiNuki)
                        Case 1
                            ' 消費税額行印字
                            .Cell("**明細_合計", 0, m_SeiqNow.cy).Value = "消費税額"

                            ' 売上額行印字
                            .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.seqskKeiZei)
                        Case 2
                            ' 合計売上額
                            .Cell("**明細_合計", 0, m_SeiqNow.cy).Value = "合計売上額"

                            ' 売上額行印字
                            .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(m_SeiqNow.seqskKeiNuki + m_SeiqNow.seqskKeiZei)
                    End Select

                    m_SeiqNow.MeisaiCountUp()
                Next i
            End With

            ' Unlike the subtotal routines, this leaves seqskKeiNuki and seqskKeiZei untouched.
            WW_ERR_SW = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return WW_ERR_SW
    End Function

    '==============================================================================
    ' 請求書消費税集計用変数に商品を追加
    '==============================================================================
    Private Sub AddToTotalByZeirit(ByVal PI_KazeiUriCd As String, ByVal PI_KazeiUriRm As String, ByVal PI_Zeirit As Integer, ByVal PI_Kin As Decimal, ByVal PI_Zeioff As Decimal, ByVal PI_IkkatuZei As Decimal)
        Dim WW_ERR_MES As String = ""
        ' Here WW_ERR_SW is not a status code. It holds the index of a matching entry, and -1
        ' means no match was found.
        Dim WW_ERR_SW As Integer = -1
        Try
            ' An item is skipped when both its pre-tax and its tax amount are zero, even if KIN is
            ' non-zero, so no empty rate entry appears.
            If PI_IkkatuZei = 0 AndAlso PI_Zeioff = 0 Then
                Exit Try ' すべての金額が0円なら早期リターン
            End If

            ' 同じ消費税率のものを探す
            If m_TotalByZeirit.Count > 0 Then
                ' The search is linear, keyed on rate plus category code. Two categories sharing
                ' one rate therefore stay separate, and the first match wins.
                For i As Integer = 0 To m_TotalByZeirit.Count - 1
                    If m_TotalByZeirit(i).ZEIRIT = PI_Zeirit _
                        AndAlso m_TotalByZeirit(i).KAZEI_CD = PI_KazeiUriCd Then

                        WW_ERR_SW = i
                        Exit For
                    End If
                Next
            End If

            ' A new entry takes its label from this first item. Later merges keep that label and
            ' never update it.
            Dim wm_row As New typTotalByZeirit
            If WW_ERR_SW = -1 Then
                wm_row.Initialize()
                wm_row.ZEIRIT = PI_Zeirit
                wm_row.KAZEI_CD = PI_KazeiUriCd
                wm_row.KAZEI_RM = PI_KazeiUriRm
                wm_row.KIN = PI_Kin
                wm_row.ZEIOFF = PI_Zeioff
                wm_row.IKKATUZEI = PI_IkkatuZei

                m_TotalByZeirit.Add(wm_row)
            Else
                ' The existing entry is copied out, its amounts are added to, and it is assigned
                ' back. For example, ZEIOFF 1000 plus 500 becomes 1500 with the same ZEIRIT and
                ' KAZEI_CD.
                wm_row = m_TotalByZeirit(WW_ERR_SW)
                wm_row.KIN += PI_Kin
                wm_row.ZEIOFF += PI_Zeioff
                wm_row.IKKATUZEI += PI_IkkatuZei

                ' The assignment back into the list is what stores the new sums, even when the
                ' element type is a value type.
                m_TotalByZeirit(WW_ERR_SW) = wm_row
            End If

        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)

            WW_ERR_MES = ex.Message & vbNewLine & vbNewLine
            WW_ERR_MES &= sf.GetMethod().ReflectedType.ToString() & vbNewLine
            WW_ERR_MES &= sf.GetMethod().Name
            Exit Try
        Finally
            ' This Sub returns nothing, so a failure is visible only through this message box and
            ' the partly updated list.
            If WW_ERR_MES <> "" Then
                MessageBox.Show(WW_ERR_MES, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

End Class
