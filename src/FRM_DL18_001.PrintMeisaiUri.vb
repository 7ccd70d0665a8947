' Two private functions of this partial form class each write one invoice detail line into the
' XlsxReport1 template from a DataRow: Print_MeisaiUriNormal handles ordinary sales and rental
' lines, and Print_MeisaiUriSystemUse handles system-use lines. Both fill named template cells at
' m_SeiqNow.cy and finish with m_SeiqNow.MeisaiCountUp, so each line printed advances the shared
' detail count. The normal writer also keeps the last printed slip date, data kind and order
' number in m_SeiqNow, so rows must arrive in print order, and PI_drIdx 0 forces the order number
' onto the first row. It can start a new page through MakeNewPage when an extra contact-name line
' fills the page. Each function returns 0 on success and -255 on any early exit or exception, and
' shows exception text in a message box titled C_XLS_SHEET_NM_SEI.
Option Explicit On
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports FarPoint.Win
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model

Imports GrapeCity.Win.Editors
Imports GrapeCity.Win.Editors.Fields
Imports GrapeCity.Win.Editors.SubControls

Imports AdvanceSoftware.VBReport


Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001
#Region "シート名"
#End Region

#Region "内部変数"

#End Region

#Region "テンプレート出力"

    ''' <summary>
    ''' 請求書印字明細行:通常
    ''' </summary>
    ''' <param name="PI_dr"></param>
    ''' <param name="PI_drIdx"></param>
    ''' <returns></returns>
    Private Function Print_MeisaiUriNormal(ByRef PI_dr As DataRow, ByVal PI_drIdx As Integer) As Integer
        ' Stays -255 unless the whole body runs to the end, so every Exit Try below (page break
        ' failure, return-check failure) reports failure to the caller.
        Dim ERR_NO As Integer = -255
        ' Filled by the Catch block, and also passed to GetData_HenkyakuZumi; the Finally block
        ' shows it whenever it is non-empty, so a message set there is displayed even though that
        ' path uses Exit Try rather than an exception.
        Dim errMsg As String = ""
        Try
            With XlsxReport1

                '---------------------------------------------------------------------------------------------
                '伝票日付の変更（または初回出力）
                If m_SeiqNow.nowDenYmd <> CStr(PI_dr!SORT_YMD).Trim Then
                    ' The date is written only when SORT_YMD differs from the last printed one, so
                    ' consecutive rows with the same date leave this cell blank and only the first
                    ' row of each date run carries it.
                    .Cell("**開始日", 0, m_SeiqNow.cy).Value = Com06.ToYMDFormat(PI_dr!SORT_YMD.ToString, Com06.FORMAT_DATE_TYPE.SLASH_2YMD)
                    m_SeiqNow.nowDenYmd = CStr(PI_dr!SORT_YMD).Trim
                End If

                '---------------------------------------------------------------------------------------------
                '請求データ区分　または 受注NOが変わったらデータ区分、受注NO印字。（１行目は無条件に印字）
                If m_SeiqNow.nowDataKbn <> CInt(PI_dr!DATA_KBN) Or _
                    m_SeiqNow.nowJyuNo <> CStr(PI_dr!JYU_NO) Or _
                    PI_drIdx = 0 Then

                    '-----------------------------------------------------------------------------------------
                    'ページをまたぐ場合のヘッダー再描画
                    If MDL_DL18_Main.m_Joken.injiGotantou Then
                        ' The contact name gets its own line only when the order number actually
                        ' changes; a change in DATA_KBN alone, or the first row with an unchanged
                        ' number, does not add it.
                        If CStr(PI_dr!GOTANTOU) <> "" AndAlso m_SeiqNow.nowJyuNo <> CStr(PI_dr!JYU_NO) Then
                            '-------------------------------------------------------------------------------------
                            .Cell("**明細_備考", 0, m_SeiqNow.cy).Value = "  " & PI_dr!GOTANTOU.ToString & "様"
                            ' The name line uses up a detail row. When meisaiCnt is not 1 and now
                            ' equals m_design_meisaiCnt + 1 (for example 21 with a 20-line
                            ' design), the page is full and a new page is started with the
                            ' customer and site names, before the order number is written.
                            m_SeiqNow.MeisaiCountUp()
                            If m_SeiqNow.meisaiCnt <> 1 Then
                                If m_SeiqNow.meisaiCnt = m_design_meisaiCnt + 1 Then
                                    ' A negative result from MakeNewPage abandons this row with
                                    ' -255 and writes no further cells for it.
                                    If MakeNewPage(topPageType.None, "", "", m_SeiqNow.mstTokskNm, m_SeiqNow.mstGenbaNm) < 0 Then
                                        Exit Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                    'ページをまたぐ場合のヘッダー再描画 終
                    '-----------------------------------------------------------------------------------------

                    If PI_dr!JYU_NO.ToString.Trim = "" Then
                        ' A blank order number is printed as "---" so the line still shows that an
                        ' order block starts here.
                        .Cell("**明細_受注NO", 0, m_SeiqNow.cy).Value = "---"
                    Else
                        .Cell("**明細_受注NO", 0, m_SeiqNow.cy).Value = PI_dr!JYU_NO.ToString
                    End If
                    ' Remembering the data kind and order number makes later rows with the same
                    ' pair skip this whole block, so the order number appears once per block.
                    m_SeiqNow.nowDataKbn = PI_dr!DATA_KBN
                    m_SeiqNow.nowJyuNo = PI_dr!JYU_NO
                End If

                ' Slip codes 511 and 512 print their own slip remark in the continue/return column
                ' and skip the return-status logic below.
                If PI_dr!DENKU_CD.ToString = "511" Or PI_dr!DENKU_CD.ToString = "512" Then
                    '---------------------------------------------------------------------------------------------
                    '継続レンタル
                    .Cell("**明細_伝区_継続", 0, m_SeiqNow.cy).Value = PI_dr!DENKU_RM.ToString
                Else
                    '---------------------------------------------------------------------------------------------
                    '商品種別　＞　６１　かつ　伝票変区分による返却編集がONである時
                    If CInt(PI_dr!HIN_SYU_BNR) > 61 AndAlso CInt(PI_dr!RENT_MEIS_TYPE) <> -1 AndAlso CInt(PI_dr!HIN_SYU_BNR) <> 91 Then
                        '返却日が未設定の時
                        If CStr(PI_dr!HENK_YMD).Trim = "" Then
                            '機器レンタル　または　継続の再レンタルの時
                            If CInt(PI_dr!HIN_SYU_BNR) = 101 Or CInt(PI_dr!HIN_SYU_BNR) = 102 AndAlso CInt(PI_dr!KEIZOKU_FL) = 0 Then
                                '回収済チェックを行なう
                                Dim rntrnt As Boolean
                                ' Reached for category 101 whatever KEIZOKU_FL holds, or for 102
                                ' only when KEIZOKU_FL is 0, because AndAlso binds tighter than
                                ' Or. The outer checks also require category above 61 but not 91,
                                ' RENT_MEIS_TYPE other than -1, and a blank HENK_YMD. A negative
                                ' result ends the row with -255.
                                If GetData_HenkyakuZumi(PI_dr, rntrnt, errMsg) < 0 Then
                                    Exit Try
                                Else
                                    ' The flag filled by GetData_HenkyakuZumi chooses "返却" when
                                    ' true and "継続" when false; rows with a set HENK_YMD print
                                    ' "返却" without this lookup.
                                    If rntrnt Then
                                        .Cell("**明細_伝区_継続", 0, m_SeiqNow.cy).Value = "返却"
                                    Else
                                        .Cell("**明細_伝区_継続", 0, m_SeiqNow.cy).Value = "継続"
                                    End If
                                End If
                            Else
                                '継続
                                .Cell("**明細_伝区_継続", 0, m_SeiqNow.cy).Value = "継続"
                            End If
                        Else
                            '返却
                            .Cell("**明細_伝区_継続", 0, m_SeiqNow.cy).Value = "返却"
                        End If
                    End If
                End If

                '---------------------------------------------------------------------------------------------
                '商品コード印字設定
                If MDL_DL18_Main.m_Joken.injiHinCd Then
                    ' The code column is written only when injiHinCd is on; a non-blank OUTHIN_CD
                    ' takes precedence over HIN_CD.
                    If CStr(PI_dr!OUTHIN_CD).Trim = "" Then
                        .Cell("**明細_商品コード", 0, m_SeiqNow.cy).Value = CStr(PI_dr!HIN_CD)
                    Else
                        .Cell("**明細_商品コード", 0, m_SeiqNow.cy).Value = CStr(PI_dr!OUTHIN_CD)
                    End If
                End If

                '---------------------------------------------------------------------------------------------
                '品名１印字設定（仕入コード％表示の変換済み名称が入っているワークテーブルの商品名を印字）
                If CStr(PI_dr!OUTHIN_NM1).Trim = "" Then
                    ' A non-blank OUTHIN_NM1 takes precedence over HIN_NM1; the name is printed
                    ' regardless of any setting.
                    .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = CStr(PI_dr!HIN_NM1)
                Else
                    .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = CStr(PI_dr!OUTHIN_NM1)
                End If

                '---------------------------------------------------------------------------------------------
                '規格・型番
                .Cell("**明細_規格型番", 0, m_SeiqNow.cy).Value = CStr(PI_dr!KIKAKU)

                '---------------------------------------------------------------------------------------------
                '伝票区分
                If CStr(PI_dr!DENKU_CD) <> "590" Then
                    '数量
                    If CDec(PI_dr!SUR) <> 0 Then
                        'マスタに設定された希望の印字状態に変換
                        Select Case MDL_DL18_Main.m_Joken.SurInjiDecZero
                            Case enmInjiDecimalZero.Zero
                                ' Zero and Space modes pass the value and gKetaSUR_SYOSU_DISP to
                                ' two different Com06 helpers before ToCurrency. A quantity of 0
                                ' skips this block, so the cell stays blank.
                                .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP))
                            Case enmInjiDecimalZero.Space
                                .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP))
                            Case Else
                                '初期値、マスタに設定されていない時
                                If FK01.gKetaSUR_SYOSU_DISP = 0 Then
                                    .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP))
                                Else
                                    ' With no setting and a non-zero digit count, trailing zeros
                                    ' and then a trailing dot are stripped from the formatted
                                    ' text, so "1.50" prints as "1.5" and "2.00" as "2".
                                    .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP)).TrimEnd("0"c).TrimEnd("."c)
                                End If
                        End Select
                    End If

                    '---------------------------------------------------------------------------------------------
                    '単位
                    .Cell("**明細_単位", 0, m_SeiqNow.cy).Value = CStr(PI_dr!TANI_NM).Trim

                    '---------------------------------------------------------------------------------------------
                    '単価
                    If CDec(PI_dr!TANKA) <> 0 Then
                        'マスタに設定された希望の印字状態に変換
                        Select Case MDL_DL18_Main.m_Joken.TankaInjiDecZero
                            Case enmInjiDecimalZero.Zero
                                .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP))
                            Case enmInjiDecimalZero.Space
                                .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP))
                            Case Else
                                '初期値、マスタに設定されていない時
                                If FK01.gKetaTANKA_SYOSU_DISP = 0 Then
                                    .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP))
                                Else
                                    ' Same three-way formatting as the quantity, driven by
                                    ' TankaInjiDecZero and gKetaTANKA_SYOSU_DISP; a unit price of
                                    ' 0 leaves the cell blank. Slip code 590 skips quantity, unit
                                    ' and price entirely.
                                    .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP)).TrimEnd("0"c).TrimEnd("."c)
                                End If
                        End Select
                    End If
                End If

                '---------------------------------------------------------------------------------------------
                '金額・消費税・課税
                If CStr(PI_dr!DENKU_CD) <> "590" Then
                    '金額
                    .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(PI_dr!KIN.ToString)

                    ' Tax is printed only when non-zero, while the amount above is always printed
                    ' for codes other than 590.
                    If CDec(PI_dr!IKKATUZEI) <> 0 Then
                        .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(PI_dr!IKKATUZEI.ToString)
                    End If

                    '課税
                    If CInt(PI_dr!ZEIRIT) <> 0 Then
                        ' The rate is appended to the tax remark as a whole number with "%", e.g.
                        ' remark "X" and rate 10 give "X10%"; a zero rate prints the remark alone.
                        .Cell("**明細_課税+税率", 0, m_SeiqNow.cy).Value = CStr(PI_dr!KAZEI_RM) & CStr(CInt(PI_dr!ZEIRIT)) & "%"
                    Else
                        .Cell("**明細_課税+税率", 0, m_SeiqNow.cy).Value = CStr(PI_dr!KAZEI_RM)
                    End If
                End If

                '---------------------------------------------------------------------------------------------
                '備考
                .Cell("**明細_備考", 0, m_SeiqNow.cy).Value = PI_dr!BIKOU.ToString

                '---------------------------------------------------------------------------------------------
                'レンタルの時納品数量を追加する
                If PI_dr!DENKU_CD.ToString = "520" Or PI_dr!DENKU_CD.ToString = "510" Or PI_dr!DENKU_CD.ToString = "513" Or PI_dr!DENKU_CD.ToString = "523" Then
                    ' Rental slip codes 510, 513, 520 and 523 add the category remark and,
                    ' depending on HIN_SYU_BNR, the period and day counts.
                    .Cell("**商品種別", 0, m_SeiqNow.cy).Value = CStr(PI_dr!HIN_SYU_RM).Trim
                    '機器レンタル及び、エアコンレンタル
                    If CInt(PI_dr!HIN_SYU_BNR) >= 101 OrElse CInt(PI_dr!HIN_SYU_BNR) = 91 Then
                        ' Categories 101 and above, and 91, show the period as from and to
                        ' month/day joined by "～" when KIKAN_FROM is set; KIKAN_TO is formatted
                        ' without a blank check.
                        If PI_dr!KIKAN_FROM.ToString.Trim <> "" Then
                            .Cell("**請求期間", 0, m_SeiqNow.cy).Value = Com06.ToYMDFormat(PI_dr!KIKAN_FROM.ToString _
                                                                                                 , Com06.FORMAT_DATE_TYPE.SLASH_MD) &
                                                                                       "～" &
                                                                                         Com06.ToYMDFormat(PI_dr!KIKAN_TO.ToString _
                                                                                                 , Com06.FORMAT_DATE_TYPE.SLASH_MD)
                        End If
                    End If

                    '再レンタル及び、中古レンタル
                    If CInt(PI_dr!HIN_SYU_BNR) > 101 OrElse CInt(PI_dr!HIN_SYU_BNR) = 91 Then
                        ' Grouping is 121, or 151 with TUKITANKA_KOTEI_FL = 1, or 141, since
                        ' AndAlso binds tighter than OrElse. "月" is printed only when the unit
                        ' price is non-zero.
                        If CInt(PI_dr!HIN_SYU_BNR) = 121 OrElse CInt(PI_dr!HIN_SYU_BNR) = 151 AndAlso CInt(PI_dr!TUKITANKA_KOTEI_FL) = 1 OrElse CInt(PI_dr!HIN_SYU_BNR) = 141 Then
                            '月
                            If CDec(PI_dr!TANKA) <> 0 Then
                                .Cell("**月単価採用", 0, m_SeiqNow.cy).Value = "月"
                            End If
                        End If

                        '中古レンタルじゃない場合(遊具レンタルの時は月数0は突っ込む)
                        If CInt(PI_dr!HIN_SYU_BNR) <> 121 AndAlso Not (CInt(PI_dr!HIN_SYU_BNR) = 151 AndAlso CInt(PI_dr!TUKITANKA_KOTEI_FL) = 1) AndAlso Not (CInt(PI_dr!HIN_SYU_BNR) = 141 AndAlso CInt(PI_dr!TUKISU) >= 1) AndAlso CInt(PI_dr!RENT_MEIS_TYPE) <> -1 Then '2021/02/18 Add 賃貸区分が追加区分でない
                            ' Day counts are skipped for 121, for 151 with a fixed monthly price,
                            ' for 141 with TUKISU of 1 or more, and when RENT_MEIS_TYPE is -1; so
                            ' 141 with TUKISU 0 still gets them. Both period ends must be
                            ' non-blank.
                            If CStr(PI_dr!KIKAN_FROM).Trim <> "" AndAlso CStr(PI_dr!KIKAN_TO).Trim <> "" Then

                                ' The printed value is whatever calcNissu holds after
                                ' FK21.CalcNobeNissu is called with the trimmed period ends and
                                ' the two zero arguments.
                                Dim calcNissu As Decimal = 0
                                FK21.CalcNobeNissu(CStr(PI_dr!KIKAN_FROM).Trim,
                                                   CStr(PI_dr!KIKAN_TO).Trim,
                                                   calcNissu, 0, 0)

                                ' CInt rounds the Decimal result to a whole number for the cell.
                                .Cell("**純日数", 0, m_SeiqNow.cy).Value = CInt(calcNissu)
                            End If

                            '2010.09.02 純日数のみなく稼動日数を追加
                            If CStr(PI_dr!KIKAN_FROM).Trim <> "" AndAlso CStr(PI_dr!KIKAN_TO).Trim <> "" Then
                                ' OFF_YMD is split on single spaces and every token is passed on;
                                ' repeated spaces would add empty tokens to the list.
                                Dim listOFF_YMD As New List(Of String)
                                If CStr(PI_dr!OFF_YMD).Trim <> "" Then
                                    Dim temp() As String

                                    temp = CStr(PI_dr!OFF_YMD).Trim.Split(" "c)
                                    For daycnt As Integer = 0 To temp.Length - 1
                                        listOFF_YMD.Add(temp(daycnt))
                                    Next
                                End If

                                Dim calcNissu As Decimal
                                ' The off-day count comes from FK21.Get_OffNissu over the token
                                ' list and the raw period values and is printed separately from
                                ' the day count above and the billed days (NISSU).
                                calcNissu = FK21.Get_OffNissu(listOFF_YMD,
                                                              PI_dr!KIKAN_FROM,
                                                              PI_dr!KIKAN_TO)
                                .Cell("**休機日数", 0, m_SeiqNow.cy).Value = CInt(calcNissu)
                            End If
                            '2010.09.02 稼動日終了()

                            .Cell("**請求日数", 0, m_SeiqNow.cy).Value = CInt(PI_dr!NISSU)

                        End If
                    Else
                        '機器レンタル、再レンタル、中古レンタル　以外
                        If CInt(PI_dr!HIN_SYU_BNR) = 91 Then
                            Dim listOFF_YMD As New List(Of String)
                            If CStr(PI_dr!OFF_YMD).Trim <> "" Then
                                Dim temp() As String

                                temp = CStr(PI_dr!OFF_YMD).Trim.Split(" "c)
                                For daycnt As Integer = 0 To temp.Length - 1
                                    listOFF_YMD.Add(temp(daycnt))
                                Next
                            End If

                            Dim calcNissu As Decimal
                            calcNissu = FK21.Get_OffNissu(listOFF_YMD,
                                                          PI_dr!KIKAN_FROM,
                                                          PI_dr!KIKAN_TO)
                            .Cell("**休機日数", 0, m_SeiqNow.cy).Value = CInt(calcNissu)
                            .Cell("**純日数", 0, m_SeiqNow.cy).Value = CInt(PI_dr!NISSU) + CInt(calcNissu)

                            .Cell("**請求日数", 0, m_SeiqNow.cy).Value = CInt(PI_dr!NISSU)
                        ElseIf CInt(PI_dr!HIN_SYU_BNR) = 101 Then
                            ' Category 101 shows only the billed days here, and only when NISSU is
                            ' non-zero; other categories up to 101 print no day data.
                            If CInt(PI_dr!NISSU) <> 0 Then
                                .Cell("**請求日数", 0, m_SeiqNow.cy).Value = CInt(PI_dr!NISSU)
                            End If
                        End If

                    End If
                End If

            End With

            '一行書き込み完了
            m_SeiqNow.MeisaiCountUp()

            ' Success is set after MeisaiCountUp, so a row that reports 0 has always consumed one
            ' detail line.
            ERR_NO = 0
            Exit Try

        Catch ex As Exception
            ' Frame 0 is this method, so the message holds the exception text, the declaring type
            ' name and the method name.
            Dim st As New StackTrace(New StackFrame(0, True))
            errMsg = ex.Message & vbNewLine & vbNewLine _
                   & st.GetFrame(0).GetMethod.ReflectedType.ToString & vbNewLine _
                   & st.GetFrame(0).GetMethod.Name

        Finally
            ' Shown for both caught exceptions and messages set by GetData_HenkyakuZumi; a
            ' MakeNewPage failure alone leaves errMsg empty and shows nothing.
            If errMsg <> "" Then
                MessageBox.Show(errMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try

        ' 0 on success, -255 otherwise; the caller must check it, because a failed row may have
        ' written some cells already.
        Return ERR_NO
    End Function


    ''' <summary>
    ''' 請求書印字明細行：システムユース品
    ''' </summary>
    ''' <param name="PI_dr"></param>
    ''' <param name="PI_drIdx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Print_MeisaiUriSystemUse(ByRef PI_dr As DataRow, ByVal PI_drIdx As Integer) As Integer
        ' Same convention as the normal writer: -255 unless the body completes or the zero-amount
        ' shortcut sets 0.
        Dim ERR_NO As Integer = -255
        Dim errMsg As String = ""

        Try
            'システムユースは金額が0円なら印字しない
            If CDec(PI_dr!KIN) = 0 Then
                ' A zero amount returns success without writing cells or calling MeisaiCountUp, so
                ' no detail line is used and the next row prints at the same m_SeiqNow.cy.
                ERR_NO = 0
                Exit Try
            End If

            With XlsxReport1

                ' The name is prefixed with an ideographic space (U+3000) to indent it;
                ' OUTHIN_NM1, the item code, the date and the order-number handling of the normal
                ' writer are not applied here.
                .Cell("**明細_品名１", 0, m_SeiqNow.cy).Value = ChrW(&H3000) & CStr(PI_dr!HIN_NM1)

                '---------------------------------------------------------------------------------------------
                '数量
                If CDec(PI_dr!SUR) <> 0 Then
                    'マスタに設定された希望の印字状態に変換
                    Select Case MDL_DL18_Main.m_Joken.SurInjiDecZero
                        Case enmInjiDecimalZero.Zero
                            ' Quantity formatting follows the same SurInjiDecZero rules as the
                            ' normal writer, and a zero quantity leaves the cell blank.
                            .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP))
                        Case enmInjiDecimalZero.Space
                            .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP))
                        Case Else
                            '初期値、マスタに設定されていない時
                            If FK01.gKetaSUR_SYOSU_DISP = 0 Then
                                .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP))
                            Else
                                .Cell("**明細_数量", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!SUR.ToString, gKetaSUR_SYOSU_DISP)).TrimEnd("0"c).TrimEnd("."c)
                            End If
                    End Select
                End If

                '---------------------------------------------------------------------------------------------
                '単位
                .Cell("**明細_単位", 0, m_SeiqNow.cy).Value = CStr(PI_dr!TANI_NM).Trim

                '----- ADD ここから　Ver.1.0.5 ------------------------------------

                If CInt(PI_dr!GYO_SYU_FL) <> 1 Then
                    ' The period and billed days are printed only when GYO_SYU_FL is not 1 and
                    ' HOSYO_TYPE_FL is 1.
                    If CInt(PI_dr.Item("HOSYO_TYPE_FL")) = 1 Then

                        ' The period needs only KIKAN_FROM to be non-blank, but the day count
                        ' below requires both ends.
                        If CStr(PI_dr!KIKAN_FROM).Trim <> "" Then
                            .Cell("**請求期間", 0, m_SeiqNow.cy).Value = Com06.ToYMDFormat(PI_dr!KIKAN_FROM.ToString _
                                                                                                       , Com06.FORMAT_DATE_TYPE.SLASH_MD) & _
                                                                                        "～" & _
                                                                                          Com06.ToYMDFormat(PI_dr!KIKAN_TO.ToString _
                                                                                                       , Com06.FORMAT_DATE_TYPE.SLASH_MD)
                        End If

                        If CStr(PI_dr!KIKAN_FROM).Trim <> "" AndAlso CStr(PI_dr!KIKAN_TO).Trim <> "" Then
                            Dim calcNissu As Decimal = 0
                            FK21.CalcNobeNissu(CStr(PI_dr!KIKAN_FROM).Trim,
                                               CStr(PI_dr!KIKAN_TO).Trim,
                                               calcNissu, 0, 0)
                            ' Here the billed-days cell gets the count computed by
                            ' FK21.CalcNobeNissu from the period, rounded by CInt, not NISSU as in
                            ' the normal writer.
                            .Cell("**請求日数", 0, m_SeiqNow.cy).Value = CInt(calcNissu)
                        End If
                    End If
                End If
                '----- ADD ここまで　Ver.1.0.5 ------------------------------------

                '単価
                If CDec(PI_dr!TANKA) <> 0 Then
                    'マスタに設定された希望の印字状態に変換
                    Select Case MDL_DL18_Main.m_Joken.TankaInjiDecZero
                        Case enmInjiDecimalZero.Zero
                            ' Unit price uses the same TankaInjiDecZero rules as the normal
                            ' writer; a zero price leaves the cell blank.
                            .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP))
                        Case enmInjiDecimalZero.Space
                            .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP))
                        Case Else
                            '初期値、マスタに設定されていない時
                            If FK01.gKetaTANKA_SYOSU_DISP = 0 Then
                                .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP))
                            Else
                                .Cell("**明細_単価", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(Com06.ToEffectiveDigit_Zero(PI_dr!TANKA.ToString, gKetaTANKA_SYOSU_DISP)).TrimEnd("0"c).TrimEnd("."c)
                            End If
                    End Select
                End If

                '金額
                If CDec(PI_dr.Item("KIN")) <> 0 Then
                    .Cell("**明細_金額", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(PI_dr!KIN.ToString)
                End If

                ' Tax is printed only when non-zero.
                If CDec(PI_dr!IKKATUZEI) <> 0 Then
                    .Cell("**明細_消費税", 0, m_SeiqNow.cy).Value = Com06.ToCurrency(PI_dr!IKKATUZEI.ToString)
                End If

                '課税
                If CInt(PI_dr.Item("ZEIRIT")) <> 0 Then
                    ' Same remark-plus-rate text as the normal writer, e.g. remark "X" with rate 8
                    ' gives "X8%".
                    .Cell("**明細_課税+税率", 0, m_SeiqNow.cy).Value = CStr(PI_dr!KAZEI_RM) & CStr(CInt(PI_dr!ZEIRIT)) & "%"
                Else
                    .Cell("**明細_課税+税率", 0, m_SeiqNow.cy).Value = CStr(PI_dr!KAZEI_RM)
                End If

            End With
            '一行書き込み完了
            m_SeiqNow.MeisaiCountUp()

            ' Reached only after MeisaiCountUp, so this success path always consumes one detail
            ' line.
            ERR_NO = 0
            Exit Try

        Catch ex As Exception
            ' Builds the same exception text, declaring type and method name as the normal writer.
            Dim st As New StackTrace(New StackFrame(0, True))
            errMsg = ex.Message & vbNewLine & vbNewLine _
                   & st.GetFrame(0).GetMethod.ReflectedType.ToString & vbNewLine _
                   & st.GetFrame(0).GetMethod.Name

        Finally
            ' Only caught exceptions set errMsg in this function, so the box appears only after an
            ' exception.
            If errMsg <> "" Then
                MessageBox.Show(errMsg, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try

        ' 0 for a printed or skipped zero-amount line, -255 after an exception.
        Return ERR_NO
    End Function


#End Region
End Class
