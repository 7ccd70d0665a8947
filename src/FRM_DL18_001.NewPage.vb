' FRM_DL18_001 — the invoice pages: a new page of the template (MakeNewPage, MakeNewPage_GokeiSeq) and its headers.
Option Explicit On

Imports System
Imports System.Data

Partial Public Class FRM_DL18_001

    ''' <summary>Ends the current VB-Report page and starts a new invoice page of pageType on the template
    ''' sheet for m_nowDocNm ("請求書"/"請求書2", "_控" variants); sets m_design_meisaiCnt (26 or 34), resets
    ''' m_SeiqNow.cy/meisaiCnt, counts pageNo up and writes the header (Kagami also writes the payments and
    ''' site-total blocks). &lt; 0 = error (callers then stop without a message).</summary>
    Private Function MakeNewPage(ByVal pageType As topPageType, ByVal tokskCd As String, ByVal genbaCd As String,
                                 ByVal tokskNm As String, ByVal genbaNm As String) As Integer
        Dim MsgStr As String = ""
        Dim RtnVal As Integer = -255
        '1枚目（鏡・請求先毎）は請求書シート、それ以外は2枚目以降のシート。控は _控 のシート
        Dim W_FIRST As Boolean = (pageType = topPageType.Kagami OrElse pageType = topPageType.OneGenba)
        Try
            With XlsxReport1
                '書き途中のページを終える（この請求先のページが始まっていれば）
                If m_SeiqNow.pageNo > 0 Then
                    ' pageNo is 0 only right after m_SeiqNow.Initialize, so a payer's first page
                    ' opens without ending anything, and every later call closes the current page
                    ' first.
                    .Page.End()
                End If

                Dim W_SHEET As String
                If W_FIRST Then
                    ' Kagami and OneGenba pages use the first-page sheet and its row count. None
                    ' and KoGenba pages use the continuation sheet. IsHikae picks the 控 copy of
                    ' either.
                    W_SHEET = If(IsHikae(), C_XLS_SHEET_NM_HIKAE, C_XLS_SHEET_NM_SEI)
                    ' m_design_meisaiCnt is the limit that Print_ZeiritGokei compares meisaiCnt
                    ' against, so it must change whenever the sheet changes.
                    m_design_meisaiCnt = C_DSN_MEISAI_CNT
                Else
                    W_SHEET = If(IsHikae(), C_XLS_SHEET_NM_HIKAE_2, C_XLS_SHEET_NM_SEI_2)
                    m_design_meisaiCnt = C_DSN_MEISAI_CNT_2
                End If
                .Page.Start(W_SHEET, C_PAGE_RANGE)

                '行位置・明細件数をページの先頭に、ページ数を数える
                m_SeiqNow.cy = 0
                ' meisaiCnt restarts at 1, the same value typSeiqInfo.Initialize uses, and cy goes
                ' back to the top row. Writers that read m_SeiqNow.cy then fill the new sheet from
                ' its top.
                m_SeiqNow.meisaiCnt = 1
                ' The page number must be counted up before WriteHeadCommon, which writes it to
                ' **頁. For example, a payer's first call moves pageNo from 0 to 1.
                m_SeiqNow.pageNo += 1

                '見出し
                Dim drInfo As DataRow = GetSeqInfo(m_SeiqNow.SeqskCd)
                ' GetSeqInfo returns Nothing when SeqInfo has no row for the code. InfoStr then
                ' gives "" for every field, so the header prints blank instead of failing.
                WriteHeadCommon(drInfo)
                If W_FIRST Then
                    WriteHeadFirst(drInfo, m_drSeqsk)
                Else
                    '2枚目以降：得意先・現場の見出し（現場別請求書は得意先・現場のコードから名称を求める）
                    If pageType = topPageType.KoGenba Then
                        ' The names passed in are overwritten ByRef only when the codes match in
                        ' List_UriToksk. With no match they keep the caller's values, and a
                        ' still-blank site name gets the placeholder.
                        GetTokskGenbaNm(tokskCd, genbaCd, tokskNm, genbaNm)
                        If genbaNm = "" Then genbaNm = "(現場指定なし)"
                    End If
                    ' A blank customer or site name leaves that template cell untouched.
                    If tokskNm <> "" Then .Cell("**得意先名", 0, 0).Value = "【" & tokskNm & "】"
                    If genbaNm <> "" Then .Cell("**現場名", 0, 0).Value = genbaNm
                End If
            End With

            '1枚目の明細欄：入金明細（鏡・請求先毎）、鏡は現場別売上計・売上合計・税率別の消費税
            If MakeNewPage_FirstParts(pageType, MsgStr) < 0 Then Exit Try

            RtnVal = 0
        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            ' A StackTrace built here has this method as frame 0, so the message names this class
            ' and MakeNewPage.
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                ' Messages from MakeNewPage_FirstParts come back through MsgStr by reference and
                ' are shown here too.
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return RtnVal
    End Function

    ''' <summary>帳票の Page.Start に渡すページ範囲。</summary>
    Private Const C_PAGE_RANGE As String = "1-1"

    ''' <summary>出力中の文書が控（"請求書 控"）か。</summary>
    Private Function IsHikae() As Boolean
        ' A Nothing document name counts as not 控. Trailing spaces are trimmed before the suffix
        ' test.
        Return m_nowDocNm IsNot Nothing AndAlso m_nowDocNm.Trim.EndsWith("控")
    End Function

    ''' <summary>1枚目の明細欄に載せるもの。鏡：入金明細・現場別売上計・売上合計・消費税（税率別または請求時消費税）。
    ''' 請求先毎の1枚目：入金明細。入金明細は「入金明細を印字する」のときだけ（SeqNyukin はそのときだけ読まれる）。</summary>
    Private Function MakeNewPage_FirstParts(ByVal pageType As topPageType, ByRef PO_ErrMsg As String) As Integer
        PO_ErrMsg = ""
        ' Only the two first-page types carry these parts, so None and KoGenba return 0 at once.
        If pageType <> topPageType.Kagami AndAlso pageType <> topPageType.OneGenba Then Return 0

        ' Payment detail goes on both first-page types, but only when injiNykMei is set.
        If m_Joken.injiNykMei Then
            If MakeNewPage_Kagami_NyukinMei(PO_ErrMsg) < 0 Then Return -255
        End If
        ' A OneGenba page stops after the payment detail. Only Kagami goes on to the totals below.
        If pageType = topPageType.OneGenba Then Return 0

        ' The order of these calls sets the row order on the sheet. Print_ZeiritGokei, for one,
        ' writes from wherever m_SeiqNow.cy was left.
        If MakeNewPage_Kagami_GenbaKei(PO_ErrMsg) < 0 Then Return -255
        If Print_MeisaiUriGokei() < 0 Then Return -255
        If m_Joken.injiKubunKisai Then
            ' Print_ZeiritGokei may call MakeNewPage with topPageType.None when rows run out. None
            ' returns at the first check above, so that nested page does not print these parts
            ' again.
            If Print_ZeiritGokei() < 0 Then Return -255
        Else
            If MakeNewPage_Kagami_SeiqZei(PO_ErrMsg) < 0 Then Return -255
        End If
        Return 0
    End Function

    ''' <summary>請求先の見出し情報（SeqInfo の行）。無ければ Nothing。</summary>
    Private Function GetSeqInfo(ByVal PI_SeqskCd As String) As DataRow
        ' The code is trimmed and any single quote doubled for the Select filter. When several
        ' rows match, only the first is used.
        Dim drs() As DataRow = m_dsSeq.Tables("SeqInfo").Select("SEQSK_CD = '" & Replace(PI_SeqskCd.Trim, "'", "''") & "'")
        If drs.Length = 0 Then Return Nothing
        Return drs(0)
    End Function

    Private Shared Function InfoStr(ByVal PI_Dr As DataRow, ByVal PI_Col As String) As String
        ' A Nothing row, a missing column and DBNull all give "", so the header writers work even
        ' with a partial SeqInfo table.
        If PI_Dr Is Nothing OrElse Not PI_Dr.Table.Columns.Contains(PI_Col) OrElse IsDBNull(PI_Dr(PI_Col)) Then Return ""
        Return CStr(PI_Dr(PI_Col)).Trim
    End Function

    ''' <summary>どのページにも書く見出し：頁、締切日、発行日（印字するとき）、請求先名・コード。</summary>
    Private Sub WriteHeadCommon(ByVal drInfo As DataRow)
        With XlsxReport1
            .Cell("**頁", 0, 0).Value = CStr(m_SeiqNow.pageNo)
            .Cell("**締切日", 0, 0).Value = Com06_DayFmt(m_Joken.SimeYmd) & " 締切分"
            ' The issue date prints only when its print flag is on and a date was entered.
            If m_Joken.injiHakkoYmd AndAlso m_Joken.HakkoYmd <> "" Then
                .Cell("**発行日", 0, 0).Value = "発行日 " & Com06_DayFmt(m_Joken.HakkoYmd)
            End If
            .Cell("**請求先名１", 0, 0).Value = InfoStr(drInfo, "SEQSK_NM1")
            .Cell("**請求先コード", 0, 0).Value = m_SeiqNow.SeqskCd
        End With
    End Sub

    ''' <summary>1枚目の見出し：宛先（住所は印字するとき）、自社・事業所・振込先、登録番号・担当者（印字するとき）、
    ''' 請求額の欄（PI_DrSeqsk：前回請求額～今回御請求額）。</summary>
    Private Sub WriteHeadFirst(ByVal drInfo As DataRow, ByVal PI_DrSeqsk As DataRow)
        With XlsxReport1
            .Cell("**請求先名２", 0, 0).Value = InfoStr(drInfo, "SEQSK_NM2")
            Dim W_KEISYO As String = InfoStr(drInfo, "SEQSK_KEISYO_NM")
            ' A blank honorific falls back to "様".
            .Cell("**敬称", 0, 0).Value = If(W_KEISYO = "", "様", W_KEISYO)
            If m_Joken.injiSeqskAdr Then
                ' The postal mark is added only when a code exists. The address lines are written
                ' even when blank.
                If InfoStr(drInfo, "SEQSK_POST_NO") <> "" Then .Cell("**請求先郵便番号", 0, 0).Value = "〒" & InfoStr(drInfo, "SEQSK_POST_NO")
                .Cell("**請求先住所１", 0, 0).Value = InfoStr(drInfo, "SEQSK_ADR1")
                .Cell("**請求先住所２", 0, 0).Value = InfoStr(drInfo, "SEQSK_ADR2")
            End If
            WriteHeadJisya(drInfo)
            If m_Joken.injiTokskTanNm AndAlso InfoStr(drInfo, "TAN_NM") <> "" Then
                .Cell("**担当者", 0, 0).Value = "担当：" & InfoStr(drInfo, "TAN_NM")
            End If
            For i As Integer = 1 To 3
                ' The cell names use full-width digits, so i = 2 fills **印字文字２ from PRINT_MOJI2.
                .Cell("**印字文字" & StrConv(CStr(i), VbStrConv.Wide), 0, 0).Value = InfoStr(drInfo, "PRINT_MOJI" & i)
            Next

            '請求額の欄（合計請求書の明細と同じ規則）
            If PI_DrSeqsk Is Nothing Then Exit Sub
            ' Unlike Print_GokeiSeq, these cells get text from Com06.ToCurrency rather than a
            ' number format.
            If m_Joken.gokeiUriOnly = False Then
                .Cell("**前回請求額", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("ZENZAN"))
                .Cell("**御入金額", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("NYU_KIN"))
                .Cell("**調整額", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("NYU_TYOSEI"))
                .Cell("**差引繰越額", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("KURIKOSI"))
            End If
            .Cell("**御買上額税抜", 0, 0).Value = Com06.ToCurrency(CDec(PI_DrSeqsk("URI_KIN")) - CDec(PI_DrSeqsk("IKKATUZEI")))
            ' TAX_PROC_FL 2 prints the tax in parentheses, the same rule the summary rows follow.
            If CInt(PI_DrSeqsk("TAX_PROC_FL")) = 2 Then
                .Cell("**消費税", 0, 0).Value = "(" & Com06.ToCurrency(PI_DrSeqsk("IKKATUZEI")) & ")"
            Else
                .Cell("**消費税", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("IKKATUZEI"))
            End If
            .Cell("**今回御買上額", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("URI_KIN"))
            .Cell("**今回御請求額", 0, 0).Value = Com06.ToCurrency(PI_DrSeqsk("KONZAN"))
        End With
    End Sub

    ''' <summary>自社・事業所・振込先・登録番号（印字するとき）。</summary>
    Private Sub WriteHeadJisya(ByVal drInfo As DataRow)
        With XlsxReport1
            .Cell("**自社名", 0, 0).Value = InfoStr(drInfo, "KAISYA_NM")
            If InfoStr(drInfo, "KAISYA_POST_NO") <> "" Then .Cell("**自社郵便番号", 0, 0).Value = "〒" & InfoStr(drInfo, "KAISYA_POST_NO")
            .Cell("**自社住所１", 0, 0).Value = InfoStr(drInfo, "KAISYA_ADR1")
            .Cell("**自社住所２", 0, 0).Value = InfoStr(drInfo, "KAISYA_ADR2")
            If InfoStr(drInfo, "KAISYA_TELNO") <> "" Then .Cell("**自社電話", 0, 0).Value = "TEL " & InfoStr(drInfo, "KAISYA_TELNO")
            If InfoStr(drInfo, "KAISYA_FAXNO") <> "" Then .Cell("**自社FAX", 0, 0).Value = "FAX " & InfoStr(drInfo, "KAISYA_FAXNO")
            .Cell("**事業所名", 0, 0).Value = InfoStr(drInfo, "JIGYOU_NM")
            For i As Integer = 1 To 4
                If InfoStr(drInfo, "KOZA_NM_" & i) <> "" Then
                    ' Each account line joins name, type and number with spaces. A slot whose name
                    ' is blank is skipped and keeps the template's content.
                    .Cell("**振込先" & StrConv(CStr(i), VbStrConv.Wide), 0, 0).Value =
                        InfoStr(drInfo, "KOZA_NM_" & i) & " " & InfoStr(drInfo, "KOZA_SYU_" & i) & " " & InfoStr(drInfo, "KOZA_NO_" & i)
                End If
            Next
            '適格請求書発行事業者の登録番号（T+登録番号）
            Dim W_NO As String = InfoStr(drInfo, "TAXINVOICE_NO")
            If m_Joken.injiTaxInvoiceNo AndAlso W_NO <> "" Then
                ' The "T" is added only when missing. For example, "123" becomes "T123", while
                ' "T123" stays as it is.
                .Cell("**登録番号", 0, 0).Value = "登録番号 " & If(W_NO.StartsWith("T"), W_NO, "T" & W_NO)
            End If
        End With
    End Sub

    ''' <summary>現場別請求書の得意先名・現場名（SetTokskGenbaInfo が作った m_SeiqNow.List_UriToksk から）。</summary>
    Private Sub GetTokskGenbaNm(ByVal PI_TokskCd As String, ByVal PI_GenbaCd As String, ByRef PO_TokskNm As String, ByRef PO_GenbaNm As String)
        ' Codes match after trimming, and the first matching customer wins. Each entry's
        ' List_GenbaCd must be set (typSubTokskInfo.Initialize does this), or the inner loop
        ' throws.
        For Each tok As typSubTokskInfo In m_SeiqNow.List_UriToksk
            If tok.TokskCd.Trim = PI_TokskCd.Trim Then
                PO_TokskNm = tok.TokskNm
                For i As Integer = 0 To tok.List_GenbaCd.Count - 1
                    If tok.List_GenbaCd(i).Trim = PI_GenbaCd.Trim Then
                        ' List_GenbaNm is read at the same index as List_GenbaCd, so the two lists
                        ' must stay the same length and order.
                        PO_GenbaNm = tok.List_GenbaNm(i).Trim
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Starts page pageNo of the "合計請求書" (group summary) sheet for the member rows of a payment
    ''' group and writes its header; ends the previous page when pageNo &gt; 1. &lt; 0 = error.</summary>
    Private Function MakeNewPage_GokeiSeq(ByVal pageNo As Integer, ByVal rows() As DataRow) As Integer
        Dim MsgStr As String = ""
        Dim RtnVal As Integer = -255
        Try
            With XlsxReport1
                '2ページ目からは書き途中のページを終える
                If pageNo > 1 Then
                    ' Print_GokeiSeq calls this with 1 first, so no page is ended before the
                    ' group's first sheet.
                    .Page.End()
                End If
                .Page.Start(If(IsHikae(), C_XLS_SHEET_NM_GOKEI_HIKAE, C_XLS_SHEET_NM_GOKEI_SEI), C_PAGE_RANGE)
                ' The limit is set to the same 19-row constant that Print_GokeiSeq checks
                ' meisaiCnt against.
                m_design_meisaiCnt = C_DSN_MEISAI_CNT_GOKEI_SEQ

                '見出し：宛先は入金グループの先頭の請求先、自社・振込先、締切日・発行日・頁、グループの合計
                Dim drInfo As DataRow = GetSeqInfo(CStr(rows(0)("SEQSK_CD")))
                ' The address header comes from the group's first row. An empty rows array throws
                ' at the GetSeqInfo line above, which ends in the message box and -255.
                .Cell("**頁", 0, 0).Value = CStr(pageNo)
                .Cell("**締切日", 0, 0).Value = Com06_DayFmt(m_Joken.SimeYmd) & " 締切分"
                If m_Joken.injiHakkoYmd AndAlso m_Joken.HakkoYmd <> "" Then
                    .Cell("**発行日", 0, 0).Value = "発行日 " & Com06_DayFmt(m_Joken.HakkoYmd)
                End If
                .Cell("**入金グループ", 0, 0).Value = CStr(rows(0)("NYUKIN_GRP_KBN")).Trim
                .Cell("**請求先名１", 0, 0).Value = InfoStr(drInfo, "SEQSK_NM1")
                .Cell("**請求先名２", 0, 0).Value = InfoStr(drInfo, "SEQSK_NM2")
                Dim W_KEISYO As String = InfoStr(drInfo, "SEQSK_KEISYO_NM")
                .Cell("**敬称", 0, 0).Value = If(W_KEISYO = "", "様", W_KEISYO)
                If m_Joken.injiSeqskAdr Then
                    If InfoStr(drInfo, "SEQSK_POST_NO") <> "" Then .Cell("**請求先郵便番号", 0, 0).Value = "〒" & InfoStr(drInfo, "SEQSK_POST_NO")
                    .Cell("**請求先住所１", 0, 0).Value = InfoStr(drInfo, "SEQSK_ADR1")
                    .Cell("**請求先住所２", 0, 0).Value = InfoStr(drInfo, "SEQSK_ADR2")
                End If
                WriteHeadJisya(drInfo)

                ' The group totals are recomputed over every row on each call, so each page shows
                ' the same totals. For example, rows with URI_KIN 11000/IKKATUZEI 1000 and
                ' 5500/500 give 15000 tax-excluded, 1500 tax and 16500 sales.
                Dim W_NUKI As Decimal = 0, W_ZEI As Decimal = 0, W_URI As Decimal = 0, W_ZAN As Decimal = 0
                For Each dr As DataRow In rows
                    W_NUKI += CDec(dr("URI_KIN")) - CDec(dr("IKKATUZEI"))
                    W_ZEI += CDec(dr("IKKATUZEI"))
                    W_URI += CDec(dr("URI_KIN"))
                    W_ZAN += CDec(dr("KONZAN"))
                Next
                .Cell("**合計御買上額税抜", 0, 0).Value = Com06.ToCurrency(W_NUKI)
                .Cell("**合計消費税", 0, 0).Value = Com06.ToCurrency(W_ZEI)
                .Cell("**合計今回御買上額", 0, 0).Value = Com06.ToCurrency(W_URI)
                .Cell("**合計今回御請求額", 0, 0).Value = Com06.ToCurrency(W_ZAN)
            End With
            RtnVal = 0
        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            ' Frame 0 names this method, so the message shows MakeNewPage_GokeiSeq as the source
            ' of any failure, including one from WriteHeadJisya.
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return RtnVal
    End Function

End Class
