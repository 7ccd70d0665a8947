' Fills and recalculates sales (売上) data for the billing screens. It reads tax and cost values for
' one order body row into a sales sub line, renumbers the detail lines of a sales header and then
' reruns the slip tax and collection calculations. It checks for earlier rental closings, adds up
' the adjustment carried over from earlier closings, and works out month and day counts and the
' monthly or daily unit price for rental lines. Each public routine returns -255 on failure, 0 on
' success and, for reads, 15 when the query reports Com01Err.Inv, and passes its message back
' through PO_ErrMsg. The routines that use m_clsUri overwrite its search conditions.
Option Explicit On

Imports GrapeCity.Win.Editors
Imports FarPoint.Win
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model
Imports System.Data.SqlClient
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Table
Imports Microsoft.WindowsAzure.Storage.Blob
Partial Public Module FK23Uri

#Region "サブルーチン"
    ''' <summary>
    ''' 売上データのサブ情報を設定
    ''' </summary>
    ''' <param name="PI_JDataNo">受注データ番号</param>
    ''' <param name="PI_JMeiSeq">受注明細連番</param>
    ''' <param name="PI_GyoSyuFl">行種別フラグ</param>
    ''' <param name="PO_SubLine">設定するサブ情報</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks></remarks>
    Public Function Read_D07_JYU_BD_SubLine(ByVal PI_JDataNo As Integer, ByVal PI_JMeiSeq As Integer, _
                                            ByVal PI_GyoSyuFl As FKDef.genmGyoSyuFl, _
                                            ByRef PO_SubLine As CLS_D11_Uri.gtypUriBd2, ByRef PO_ErrMsg As String) As Integer
        ' -255 stays the result unless a branch below sets 0 or 15, so an exception or an
        ' unexpected query status always reaches the caller as a negative code.
        Dim iRtn As Integer = -255
        Dim comErr As Com01Def.Com01Err
        Dim strSql As New System.Text.StringBuilder

        Dim ds As DataSet = Nothing
        Try

            ' The sub line is cleared before the query so that ExistLine is set to True only once
            ' a row has actually been copied in; on code 15 or an error the caller gets the
            ' initialized values.
            PO_SubLine.Initialize()

            PO_ErrMsg = ""
            strSql.Length = 0

            strSql.AppendLine("SELECT ")
            strSql.AppendLine(" D07.KAZEI_CD, ")                       ' 課税区分
            strSql.AppendLine(" D07.ZEIRIT, ")                         ' 税率
            strSql.AppendLine(" D07.TANKA, ")                          ' 単価
            strSql.AppendLine(" D07.KIN, ")                            ' 金額
            strSql.AppendLine(" D07.ZEIOFF, ")                         ' 税抜き額
            strSql.AppendLine(" D07.ZEI, ")                            ' 消費税額
            strSql.AppendLine(" D07.IKKATUZEI, ")                      ' 一括税額
            strSql.AppendLine(" D07.GENTANKA, ")                       ' 原単価
            strSql.AppendLine(" D07.GENKA, ")                          ' 原価額
            strSql.AppendLine(" D07.GEN_ZEIOFF, ")                     ' 原価税抜き額
            strSql.AppendLine(" D07.GEN_ZEI, ")                        ' 原価消費税額
            strSql.AppendLine(" D07.CNTER ")                           ' 消費税カウンター
            strSql.AppendLine("FROM ")
            strSql.AppendLine(" D07_JYU_BD AS D07 ")
            strSql.AppendLine("WHERE ")
            ' The three numeric keys are joined into the SQL as numbers. Only the company code
            ' string on the last condition is quoted, with any single quote doubled so the literal
            ' stays intact.
            strSql.AppendLine(" D07.JDATA_NO = " & PI_JDataNo & " AND ")
            strSql.AppendLine(" D07.JMEI_SEQ = " & PI_JMeiSeq & " AND ")
            strSql.AppendLine(" D07.GYO_SYU_FL = " & CInt(PI_GyoSyuFl) & " AND ")
            strSql.AppendLine(" D07.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' ")

            ds = New DataSet
            ' ExecuteAdapter fills ds and returns a Com01Err status: 0 is read as a result, Inv
            ' maps to code 15 with no message, and any other status is a failure with a message.
            comErr = FK01.gcnnMain.ExecuteAdapter(strSql.ToString(), ds, "")
            Select Case comErr
                Case 0
                    ' Only the first returned row is copied; the WHERE clause fixes order number,
                    ' detail sequence, row type and company.
                    With ds.Tables(0).Rows(0)
                        PO_SubLine.ExistLine = True

                        ' A DBNull in any selected column makes CStr, CInt or CDec throw, so the
                        ' method ends in the Catch block with -255 and that exception's text.
                        PO_SubLine.KAZEI_CD = CStr(.Item("KAZEI_CD")).Trim()                            ' 課税区分
                        PO_SubLine.ZEIRIT = CInt(.Item("ZEIRIT"))                                       ' 税率
                        PO_SubLine.TANKA = CDec(.Item("TANKA"))                                         ' 単価
                        PO_SubLine.KIN = CDec(.Item("KIN"))                                             ' 金額
                        PO_SubLine.ZEIOFF = CDec(.Item("ZEIOFF"))                                       ' 税抜き額
                        PO_SubLine.ZEI = CDec(.Item("ZEI"))                                             ' 消費税額
                        PO_SubLine.IKKATUZEI = CDec(.Item("IKKATUZEI"))                                 ' 一括税額
                        PO_SubLine.GENTANKA = CDec(.Item("GENTANKA"))                                   ' 原単価
                        PO_SubLine.GENKA = CDec(.Item("GENKA"))                                         ' 原価額
                        PO_SubLine.GEN_ZEIOFF = CDec(.Item("GEN_ZEIOFF"))                               ' 原価税抜き額
                        PO_SubLine.GEN_ZEI = CDec(.Item("GEN_ZEI"))                                     ' 原価消費税額
                        PO_SubLine.CNTER = CInt(.Item("CNTER"))                                         ' 消費税カウンター
                    End With

                    iRtn = 0

                Case Com01Def.Com01Err.Inv
                    iRtn = 15
                Case Else
                    PO_ErrMsg = "受注データボディの読み込みに失敗しました。"
            End Select


        Catch ex As Exception
            ' GetFrame(0) of a trace built here is this method itself, so the message gets the
            ' exception text, a blank line, the declaring module type and the method name; every
            ' method in this module builds its error text the same way.
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        Finally
            Try
                ' Errors while disposing are swallowed so they cannot replace the result code or
                ' the message already set.
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

            Catch ex As Exception
            End Try
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' サブルーチン内でのみ使用する
    ''' </summary>
    ''' <param name="P_UriHd">売上ヘッダオブジェクト（IOパラム）</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks></remarks>
    Public Function UpdateUriStruct(ByRef P_UriHd As CLS_D11_Uri.gtypUriHd, ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 if either recalculation below reports a negative result or an exception
        ' occurs.
        Dim iRtn As Integer = -255

        Dim typUriBd As New CLS_D11_Uri.gtypUriBd

        Try
            PO_ErrMsg = ""

            ' Detail sequence and line number are reassigned from list position, so gaps left by
            ' deleted or inserted rows are closed: three rows become 1, 2, 3 in both MEI_SEQ and
            ' LINE_NO.
            For i As Integer = 0 To P_UriHd.Bd.Count - 1
                typUriBd = P_UriHd.Bd(i)

                typUriBd.MEI_SEQ = i + 1
                typUriBd.LINE_NO = typUriBd.MEI_SEQ

                ' The modified element is written back by index; when the element type is a
                ' structure, the list indexer returns a copy, and without this assignment the new
                ' numbers would be lost.
                P_UriHd.Bd(i) = typUriBd
            Next

            ' Slip tax is recalculated only after renumbering, using the header's tax-processing,
            ' tax-rounding and cost flags; a negative result returns -255 and keeps whatever
            ' message the callee put in PO_ErrMsg.
            If m_clsUri.SetBdList_DenpyoZei(P_UriHd.TAX_PROC_FL, P_UriHd.M32_TAX_HSU_FL, P_UriHd.GENKAKE_FL, False, _
                                            Nothing, P_UriHd, Nothing, PO_ErrMsg) < 0 Then
                Return iRtn
            End If

            ' The collection amount on the header is recalculated only for the Tudo closing type,
            ' using the Tudo collection code; other closing types leave it unchanged.
            If P_UriHd.SIME_TYPE = FKDef.genmSimeType.Tudo Then
                If m_clsUri.SetHd_KaisyuKin(P_UriHd.M32_KAISYU_CD_TUDO, P_UriHd, PO_ErrMsg) < 0 Then
                    Return iRtn
                End If
            End If

            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' Runs a query for rental detail rows (RENTAL_FL 1, RENT_MEIS_TYPE 0) with the given shipping
    ''' data number, under sales headers whose initial closing date equals the converted previous
    ''' closing date. The result code is the only output.
    ''' </summary>
    Public Function Read_D11_URI_HD_TokskKessan(ByRef PI_SyukkaDataNo As Integer, _
                                                PI_PreSimeYmd As String, _
                                                ByRef PO_ErrMsg As String) As Integer
        Dim iRtn As Integer = -255
        Dim comErr As Com01Def.Com01Err
        Dim strSql As New System.Text.StringBuilder


        Dim ds As DataSet = Nothing
        Try


            PO_ErrMsg = ""
            strSql.Length = 0

            strSql.AppendLine("SELECT")
            strSql.AppendLine(" D12.SYUKKA_DATA_NO ")

            strSql.AppendLine("FROM ")
            strSql.AppendLine(" D11_URI_HD AS D11 ")

            strSql.AppendLine(" INNER JOIN D12_URI_BD AS D12 ON ")
            strSql.AppendLine("  (D11.KAISYA_CD = D12.KAISYA_CD AND ")
            strSql.AppendLine("   D11.DATA_NO = D12.DATA_NO) ")


            strSql.AppendLine("WHERE ")
            ' The previous closing date goes through Com06_DDto99 before it is quoted; the
            ' single-quote doubling guards the literal.
            strSql.AppendLine(" D11.SIME_YMD_INIT = '" & Replace(Com06.Com06_DDto99(PI_PreSimeYmd), "'", "''") & "' AND ")
            strSql.AppendLine(" D12.SYUKKA_DATA_NO = " & PI_SyukkaDataNo & " AND ")
            strSql.AppendLine(" D12.RENTAL_FL = 1 AND ")
            ' RENT_MEIS_TYPE is compared with the literal 0 joined into the text.
            strSql.AppendLine(" D12.RENT_MEIS_TYPE = " & 0 & " AND ")
            strSql.AppendLine(" D11.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' ")

            strSql.AppendLine("ORDER BY D12.GYO_SYU_FL ASC ")

            ds = New DataSet
            comErr = FK01.gcnnMain.ExecuteAdapter(strSql.ToString(), ds, "")
            Select Case comErr
                ' The success case does nothing here and falls through to set 0 after the Select;
                ' rows in ds are not read.
                Case 0

                Case Com01Def.Com01Err.Inv
                    ' Code 15 is returned with an empty message, so callers tell this case apart
                    ' from a failure by the code alone.
                    iRtn = 15
                    Return iRtn

                Case Else
                    PO_ErrMsg = "売上データの読み込みに失敗しました。（前回得意先決算の明細取得）"
                    Return iRtn

            End Select

            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' 前月調整の計算を行う
    ''' </summary>
    ''' <param name="PI_UriHd">売上ヘッダオブジェクト</param>
    ''' <param name="PO_UriBd">設定対象行オブジェクト</param>
    ''' <returns>月末調整金額</returns>
    ''' <remarks></remarks>
    Public Function GetKin_ZengetuTyosei(ByRef PI_UriHd As CLS_D11_Uri.gtypUriHd, _
                                         ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd) As Decimal
        ' ErrMsg also works as the flag for the Finally block: any text left in it is shown to the
        ' user in a message box.
        Dim ErrMsg As String = ""

        Dim UriList As List(Of CLS_D11_Uri.gtypUriHd)

        Dim KinOut As Decimal = Decimal.Zero

        Try
            ErrMsg = ""

            '***********************
            '検索条件をセット
            '***********************
            With m_clsUri.m_Joken
                ' The shared search conditions on m_clsUri are reset and replaced by the shipping
                ' data number alone, so any conditions set earlier on that object are gone after
                ' this call.
                .Initialize()
                .SyukkaDataNo = PI_UriHd.SYUKKA_DATA_NO

            End With

            '***********************
            '売上データを取得
            '***********************
            UriList = New List(Of CLS_D11_Uri.gtypUriHd)
            ' Returning from inside Try still runs Finally, so a message left by GetDenpyoLst is
            ' displayed, and the caller receives 0 as the adjustment.
            If m_clsUri.GetDenpyoLst(UriList, ErrMsg, False) < 0 Then
                Return KinOut
            End If

            '***********************
            '売上データより計算
            '***********************
            For i As Integer = 0 To UriList.Count - 1
                ' Only slips whose initial closing date sorts before this header's closing date
                ' (string comparison) and whose HENK_YMD is blank take part.
                If UriList(i).SIME_YMD_INIT < PI_UriHd.SIME_YMD AndAlso _
                   UriList(i).HENK_YMD.Trim() = "" Then

                    '本来は一致できるのは1行だが後々に複数対応することも考えてFor文としておく
                    For j As Integer = 0 To UriList(i).Bd.Count - 1
                        If UriList(i).Bd(j).SYUKKA_DATA_NO = PI_UriHd.SYUKKA_DATA_NO Then
                            ' The earlier amount is scaled by the current quantity over the
                            ' earlier quantity and rounded to whole units using the header's
                            ' amount rounding flag. Example: earlier KIN 3000 for SUR 3 and
                            ' current SUR 2 gives 3000 × 2 / 3 = 2000. An earlier SUR of 0 throws
                            ' DivideByZeroException, which shows the message box and returns the
                            ' total summed so far.
                            KinOut += Com07.COM07_RoundDecimal(CDbl((UriList(i).Bd(j).KIN * PO_UriBd.SUR) / UriList(i).Bd(j).SUR), 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07.Com07_RoundKbn), False)
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        Finally
            ' Showing a message box here means this calculation can open UI even when the caller
            ' is running a batch recalculation.
            If ErrMsg <> "" Then
                MessageBox.Show(ErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return KinOut

    End Function
    ''' <summary>
    ''' 保証月数の日付を計算する
    ''' </summary>
    ''' <param name="PI_StartYmd">起算日</param>
    ''' <param name="PI_HosyoNissu">保証日数</param>
    ''' <returns>日付</returns>
    ''' <remarks></remarks>
    Private Function Calc_HosyoMaxDate(ByVal PI_StartYmd As String, ByVal PI_HosyoNissu As Decimal) As String
        ' When the guarantee days are not a multiple of 30, the end date is the start plus days −
        ' 1, so 45 days counts the start day as day 1 and ends on day 45. When they are a multiple
        ' of 30, days / 30 months are passed to Com06_CorrespondingDay, so 60 days gives the
        ' corresponding day two months on. Zero days also takes the month branch with 0 months.
        Dim HosyoMaxDate As DateTime

        '割り切れるか判定
        If (PI_HosyoNissu Mod 30) <> 0 Then
            '割り切れない場合は、保証月数を日付計算に使用（月末起算を考慮して、保証日数-1にて計算する）
            HosyoMaxDate = Com06.Com06_ToDate(PI_StartYmd, Com06.DATESTR_TYPE.YMD).AddDays(PI_HosyoNissu - 1)
        Else
            '割り切れる場合は、保証日数/30で月数を求めて、対応日を抽出します
            HosyoMaxDate = Com06.Com06_ToDate(Com06.Com06_CorrespondingDay(PI_StartYmd, CInt(PI_HosyoNissu / 30)), Com06.DATESTR_TYPE.YMD)
        End If

        ' Formatting with the invariant culture keeps the yyyyMMdd text free of the thread's
        ' calendar and culture settings, so string comparisons elsewhere stay valid.
        Return HosyoMaxDate.ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

    End Function

    ''' <summary>
    ''' 月末/翌月切替金額を計算する
    ''' </summary>
    ''' <param name="PI_KngHsuFl">金額端数フラグ</param>
    ''' <param name="PI_Sur">数量</param>
    ''' <param name="PI_Tanka">単価</param>
    ''' <param name="PI_Tukisu">月数</param>
    ''' <param name="PI_Nissu">日数</param>
    ''' <returns>月末/翌月切替金額</returns>
    ''' <remarks></remarks>
    Private Function Calc_Kin_TukigimeHiwari(ByVal PI_KngHsuFl As FKDef.genmKngHsuFl, ByVal PI_Sur As Decimal, ByVal PI_Tanka As Decimal, ByVal PI_Tukisu As Decimal, ByVal PI_Nissu As Decimal) As Decimal
        ' The amount is whole months at the monthly price plus extra days priced at one thirtieth
        ' of the monthly price, both times the quantity.
        Dim KinOut As Decimal

        KinOut = 0

        'オプション:日割計算単価端数処理方法
        If FK01.gunyHIWARI_TNK_HSU_HOU = 0 Then
            ' Under option value 0, the daily price is first rounded to gKetaTANKA_SYOSU_DISP
            ' decimals with the amount rounding flag, and that rounded price is multiplied by the
            ' days. Example with 0 decimals and rounding down: price 10000 gives a daily price of
            ' 333, so quantity 2, 1 month and 5 days gives 20000 + 3330 = 23330.
            Dim HiwariTanka As Decimal
            HiwariTanka = Com07.COM07_RoundDecimal(CDbl(PI_Tanka / 30), gKetaTANKA_SYOSU_DISP, CType(PI_KngHsuFl, Com07.Com07_RoundKbn), False)

            KinOut = Com07.COM07_RoundDecimal(CDbl((PI_Sur * PI_Tukisu * PI_Tanka) + (PI_Sur * PI_Nissu * HiwariTanka)), 0, CType(PI_KngHsuFl, Com07.Com07_RoundKbn), True)
        Else
            ' Other option values keep the unrounded price / 30, so the same example gives 20000 +
            ' 3333.33… and only the total is rounded to whole units.
            KinOut = Com07.COM07_RoundDecimal(CDbl((PI_Sur * PI_Tukisu * PI_Tanka) + (PI_Sur * PI_Nissu * PI_Tanka / 30)), 0, CType(PI_KngHsuFl, Com07.Com07_RoundKbn), True)
        End If

        Return KinOut
    End Function

    ''' <summary>
    ''' 日数・日割月取得(日割の日数の算出：月末締め／日割）
    ''' </summary>
    ''' <param name="PI_KikanFrom">期間(自)</param>
    ''' <param name="PI_KikanTo">期間(至)</param>
    ''' <param name="PI_KikanOffYmdList">休み日リスト</param>
    ''' <param name="PO_Tukisu">日割月</param>
    ''' <param name="PO_Nissu">日数</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks>レンタル始めと終わりの日数と月数を計算します。</remarks>
    Public Function SetNissu_Higime(ByVal PI_KikanFrom As String, ByVal PI_KikanTo As String, ByVal PI_KikanOffYmdList As List(Of String), _
                                    ByRef PO_Tukisu As Decimal, ByRef PO_Nissu As Decimal, ByRef PO_ErrMsg As String) As Integer
        ' -255 is returned only when the day calculation throws.
        Dim iRtn As Integer = -255
        Dim CalcNissu As Decimal

        Try
            PO_ErrMsg = ""

            ' This closing always yields 0 months; the whole period is billed as days.
            PO_Tukisu = 0

            ' CalcNobeNissu counts the days from KikanFrom to KikanTo; the two zeros are passed to
            ' it unchanged.
            CalcNobeNissu(PI_KikanFrom, PI_KikanTo, CalcNissu, 0, 0)

            ' Off days that Get_OffNissu finds between the same two dates are subtracted, so a
            ' 10-day count with 2 off days in range gives 8.
            PO_Nissu = CalcNissu - Get_OffNissu(PI_KikanOffYmdList, PI_KikanFrom, PI_KikanTo)

            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' 日数・日割月取得(日割金額の算出：月末締め日割前月分（保証分））
    ''' </summary>
    ''' <param name="PI_KikanFrom">期間(自)</param>
    ''' <param name="PI_KikanTo">期間(至)</param>
    ''' <param name="PI_KikanOffYmdList">休み日リスト</param>
    ''' <param name="PO_Tukisu">日割月</param>
    ''' <param name="PO_Nissu">日数</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks>レンタル始めと終わりの日数と月数を計算します。</remarks>
    Public Function SetNissu_Hiwari_Tuki(ByVal PI_KikanFrom As String, ByVal PI_KikanTo As String, ByVal PI_KikanOffYmdList As List(Of String), _
                                         ByRef PO_Tukisu As Decimal, ByRef PO_Nissu As Decimal, ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 only if a date routine throws.
        Dim iRtn As Integer = -255

        Dim iCalcNissu As Decimal

        Try
            PO_ErrMsg = ""

            '***********************
            '月数・日数の算出を行う
            '***********************
            If Com06.Com06_CorrespondingDay(PI_KikanFrom, 1) = PI_KikanTo AndAlso _
               Get_OffNissu(PI_KikanOffYmdList, PI_KikanFrom, PI_KikanTo) = 0 Then
                '１ヶ月の場合

                PO_Tukisu = 1
                ' One month with no days is used only when KikanTo is exactly the corresponding
                ' day one month after KikanFrom and no off day falls in the period; a single off
                ' day in the period forces the day count instead.
                PO_Nissu = 0

            Else

                ' Otherwise months stay 0 and the period is billed as the day count minus the off
                ' days inside it.
                PO_Tukisu = 0

                '日数の算出
                FK21.CalcNobeNissu(PI_KikanFrom, PI_KikanTo, iCalcNissu, 0, 0)

                '休み日数を引く
                PO_Nissu = iCalcNissu - Get_OffNissu(PI_KikanOffYmdList, PI_KikanFrom, PI_KikanTo)

            End If

            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' 日数・日割月取得(日割金額の算出：月末締め日割当月分）
    ''' </summary>
    ''' <param name="PI_KikanFrom">期間(自)</param>
    ''' <param name="PI_KikanTo">期間(至)</param>
    ''' <param name="PI_KikanOffYmdList">休み日リスト</param>
    ''' <param name="PO_Tukisu">日割月</param>
    ''' <param name="PO_Nissu">日数</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks>レンタル始めと終わりの日数と月数を計算します。</remarks>
    Public Function SetNissu_Hiwari_Tudo(ByVal PI_KikanFrom As String, ByVal PI_KikanTo As String, ByVal PI_KikanOffYmdList As List(Of String), _
                                         ByRef PO_Tukisu As Decimal, ByRef PO_Nissu As Decimal, ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 only if a date routine throws.
        Dim iRtn As Integer = -255

        Try
            PO_ErrMsg = ""

            ' Every entry in the list moves the end date back one day, whether or not it falls
            ' inside the period, so callers pass only the off days for this period.
            If PI_KikanOffYmdList.Count > 0 Then
                '***********************
                '月数・日数の算出を行う
                '***********************
                Dim KikanToBeforeDay As String = DateAdd(DateInterval.Day, PI_KikanOffYmdList.Count * -1, Com06.Com06_ToDate(PI_KikanTo, Com06.DATESTR_TYPE.YMD)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                ' CalcNissuTukisu writes months and leftover days straight into the output
                ' parameters.
                FK21.CalcNissuTukisu(PI_KikanFrom, KikanToBeforeDay, PO_Tukisu, PO_Nissu, 0)
            Else
                FK21.CalcNissuTukisu(PI_KikanFrom, PI_KikanTo, PO_Tukisu, PO_Nissu, 0)
            End If

            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' 期間・月数・金額を計算
    ''' </summary>
    ''' <param name="PI_DenType">伝票区分</param>
    ''' <param name="PI_AllOffYmd">ヘッダに設定された休みの日にち</param>
    ''' <param name="PI_StartYmd">本契約起算日</param>
    ''' <param name="PI_KikanTo">請求期間(至)</param>
    ''' <param name="PI_HosyoSeiqFl">保証請求区分</param>
    ''' <param name="PI_JyuKirikaeNissu">受注切替日数</param>
    ''' <param name="PI_HosyoNissu">保証日数</param>
    ''' <param name="PI_TankaTuki">月単価</param>
    ''' <param name="PI_TankaHi">日割単価</param>
    ''' <param name="PO_UriBd">設定する行オブジェクト</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks>計算結果はPO_UriBdへ設定されます。</remarks>
    Public Function SetNissuTanka_Kirikae_Syukka(ByVal PI_DenType As Integer, ByVal PI_AllOffYmd As String, ByVal PI_StartYmd As String, _
                                                 ByVal PI_KikanTo As String, ByVal PI_HosyoSeiqFl As FKDef.genmHosyoSeiqFl, ByVal PI_JyuKirikaeNissu As Integer, _
                                                 ByVal PI_HosyoNissu As Decimal, ByVal PI_TankaTuki As Decimal, ByVal PI_TankaHi As Decimal, _
                                                 ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd, ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 only if parsing, date or day-count routines throw.
        Dim iRtn As Integer = -255

        Dim AllOffYmdLst As List(Of String)

        Try
            PO_ErrMsg = ""

            ' The header's off dates are a space-separated string; they are split, sorted and cut
            ' to the start–to range so that the count compared with the switch-over days covers
            ' only this contract period.
            AllOffYmdLst = Com06.Com06_StrToList(PI_AllOffYmd, " ")

            'ソートをかける
            AllOffYmdLst.Sort()

            '囲まれた期間の休みのみを対象とするため範囲外の物をカットする
            FK21.Trim_OffYmdLst_OutRange(AllOffYmdLst, PI_StartYmd, PI_KikanTo)

            ' Both shifted dates are computed from the full, untrimmed off-day string and the
            ' contract start; the second one also adds the order's switch-over days.
            PO_UriBd.OutouYmd_addOffYmd = Calc_OutouYmd_addOffYmd(PI_AllOffYmd, PI_StartYmd)
            PO_UriBd.KirikaeYmd_addOffYmd = Calc_KirikaeYmd_addOffYmd(PI_AllOffYmd, PI_StartYmd, PI_JyuKirikaeNissu)


            Dim KikanTuki As Decimal

            Dim CalcNissu As Decimal

            '***********************
            '日数計算
            '***********************
            CalcNissu = 0
            ' The contract length is counted from the contract start, not from the current billing
            ' period start.
            CalcNobeNissu(PI_StartYmd, PI_KikanTo, CalcNissu, 0, 0)

            KikanTuki = CalcNissu

            ' For slip type 0, a longer guarantee period replaces the contract length only when
            ' the guarantee billing flag is 0. For other slip types it does so whenever the flag
            ' is not inValid. The guarantee days must be positive and larger in both cases.
            If PI_DenType = 0 Then

                If PI_HosyoSeiqFl = 0 AndAlso PI_HosyoNissu > 0 AndAlso PI_HosyoNissu > KikanTuki Then
                    KikanTuki = PI_HosyoNissu
                End If

            Else
                If PI_HosyoSeiqFl <> FKDef.genmHosyoSeiqFl.inValid Then
                    If PI_HosyoNissu > 0 AndAlso PI_HosyoNissu > KikanTuki Then
                        KikanTuki = PI_HosyoNissu

                    End If
                End If
            End If


            ' Daily pricing applies while the length is shorter than the switch-over days plus off
            ' days in range. Example: switch-over 20 with 2 off days: a length of 21 is daily with
            ' NISSU 19, and 22 switches to the fixed monthly price for one month.
            If (KikanTuki < (PI_JyuKirikaeNissu + AllOffYmdLst.Count)) Then
                PO_UriBd.TUKITANKA_KOTEI_FL = 0

                PO_UriBd.TANKA = PI_TankaHi
                PO_UriBd.TUKISU = 0
                PO_UriBd.NISSU = KikanTuki - AllOffYmdLst.Count

            Else
                ' The fixed-monthly flag 1 with one month and no days means the line bills exactly
                ' one monthly price.
                PO_UriBd.TUKITANKA_KOTEI_FL = 1

                PO_UriBd.TANKA = PI_TankaTuki
                PO_UriBd.TUKISU = 1
                PO_UriBd.NISSU = 0
            End If

            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' 期間・月数・金額を計算
    ''' </summary>
    ''' <param name="PI_DenType">伝票区分</param>
    ''' <param name="PI_AllOffYmd">ヘッダに設定された休みの日にち</param>
    ''' <param name="PI_StartYmd">本契約起算日</param>
    ''' <param name="PI_KikanFrom">請求期間(自)</param>
    ''' <param name="PI_KikanTo">請求期間(至)</param>
    ''' <param name="PI_KikanOffYmdList">休み日リスト</param>
    ''' <param name="PI_HosyoSeiqFl">保証請求区分</param>
    ''' <param name="PI_JyuKirikaeNissu">受注切替日数</param>
    ''' <param name="PI_HosyoNissu">保証日数</param>
    ''' <param name="PI_TankaTuki">月単価</param>
    ''' <param name="PI_TankaHi">日割単価</param>
    ''' <param name="PO_UriBd">設定する行オブジェクト</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>結果コード</returns>
    ''' <remarks>計算結果はPO_UriBdへ設定されます。</remarks>
    Public Function SetNissuTanka_Kirikae_Keizoku(ByVal PI_DenType As Integer, ByVal PI_AllOffYmd As String, ByVal PI_StartYmd As String, _
                                                  ByVal PI_KikanFrom As String, ByVal PI_KikanTo As String, ByRef PI_KikanOffYmdList As List(Of String), _
                                                  ByVal PI_HosyoSeiqFl As FKDef.genmHosyoSeiqFl, ByVal PI_JyuKirikaeNissu As Integer, _
                                                  ByVal PI_HosyoNissu As Decimal, ByVal PI_TankaTuki As Decimal, ByVal PI_TankaHi As Decimal, _
                                                  ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd, ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 only if parsing, date or day-count routines throw.
        Dim iRtn As Integer = -255

        Dim AllOffYmdLst As List(Of String)

        Try
            PO_ErrMsg = ""

            ' As in the shipment case, the sorted, trimmed off days only decide between daily and
            ' monthly pricing; the day counts below use PI_KikanOffYmdList for the billing period.
            AllOffYmdLst = Com06.Com06_StrToList(PI_AllOffYmd, " ")

            'ソートをかける
            AllOffYmdLst.Sort()

            '囲まれた期間の休みのみを対象とするため範囲外の物をカットする
            FK21.Trim_OffYmdLst_OutRange(AllOffYmdLst, PI_StartYmd, PI_KikanTo)

            ' OutouYmd_addOffYmd is compared below as a string with KikanFrom and KikanTo. The
            ' ordering depends on all of them sharing a fixed-width, year-first form such as
            ' yyyyMMdd.
            PO_UriBd.OutouYmd_addOffYmd = Calc_OutouYmd_addOffYmd(PI_AllOffYmd, PI_StartYmd)
            PO_UriBd.KirikaeYmd_addOffYmd = Calc_KirikaeYmd_addOffYmd(PI_AllOffYmd, PI_StartYmd, PI_JyuKirikaeNissu)


            Dim KikanTuki As Decimal

            Dim CalcNissu As Decimal


            '***********************
            '保証日数による計算
            '***********************
            CalcNissu = 0
            ' CalcNissu is reused: first it holds the contract length from contract start, and
            ' below it is overwritten with the billing period's day count.
            CalcNobeNissu(PI_StartYmd, PI_KikanTo, CalcNissu, 0, 0)

            KikanTuki = CalcNissu

            ' For continuing lines, the guarantee days can lengthen the contract only for slip
            ' types other than 0 with the Nyu guarantee flag.
            If PI_DenType <> 0 AndAlso PI_HosyoSeiqFl = FKDef.genmHosyoSeiqFl.Nyu Then
                If PI_HosyoNissu > 0 AndAlso PI_HosyoNissu > KikanTuki Then
                    KikanTuki = PI_HosyoNissu
                End If
            End If

            '計算を行います。
            If KikanTuki < (PI_JyuKirikaeNissu + AllOffYmdLst.Count) Then

                ' Daily pricing here bills only the current period's days, KikanFrom to KikanTo
                ' minus off days in that period, not the whole contract length.
                PO_UriBd.TUKITANKA_KOTEI_FL = 0

                PO_UriBd.TANKA = PI_TankaHi

                PO_UriBd.TUKISU = 0
                CalcNobeNissu(PI_KikanFrom, PI_KikanTo, CalcNissu, 0, 0)
                PO_UriBd.NISSU = CalcNissu - Get_OffNissu(PI_KikanOffYmdList, PI_KikanFrom, PI_KikanTo)

            Else

                PO_UriBd.TUKITANKA_KOTEI_FL = 1

                PO_UriBd.TANKA = PI_TankaTuki

                ' The monthly branch is chosen by where the shifted date falls relative to the
                ' billing period: before it, on or after its end, or inside it.
                If PO_UriBd.OutouYmd_addOffYmd < PI_KikanFrom Then
                    'outouが期間開始より前の日を指している場合、出動を本契約期間終了日とみなし計算
                    Dim Outou_toTo As String = Calc_OutouYmd_addOffYmd("", PI_KikanFrom)

                    ' The corresponding day is recomputed one month from KikanFrom with no off
                    ' days; a full month is billed only when that lands exactly on KikanTo and the
                    ' period has no off days. Otherwise the period is billed as days.
                    If PI_KikanOffYmdList.Count = 0 AndAlso Outou_toTo = PI_KikanTo Then
                        PO_UriBd.TUKISU = 1
                        PO_UriBd.NISSU = 0
                    Else
                        PO_UriBd.TUKISU = 0

                        CalcNobeNissu(PI_KikanFrom, PI_KikanTo, CalcNissu, 0, 0)
                        PO_UriBd.NISSU = CalcNissu - Get_OffNissu(PI_KikanOffYmdList, PI_KikanFrom, PI_KikanTo)

                    End If

                ElseIf PI_KikanTo <= PO_UriBd.OutouYmd_addOffYmd Then
                    ' When the shifted date is on or after the period end, the whole period counts
                    ' as one month.
                    PO_UriBd.TUKISU = 1
                    PO_UriBd.NISSU = 0

                ElseIf PO_UriBd.OutouYmd_addOffYmd < PI_KikanTo Then
                    '出動が期間内の場合、残り日があれば日数を0でなく１としたい
                    '出動までの日数を計算

                    '出動を含めて残り何日かかるかを計算
                    Dim NokoriNissu As Decimal = 0
                    ' NokoriNissu includes the shifted date itself, which is why 1 is subtracted
                    ' when NISSU is set.
                    CalcNobeNissu(PO_UriBd.OutouYmd_addOffYmd, PI_KikanTo, NokoriNissu, 0, 0)

                    PO_UriBd.TUKISU = 1

                    '出動日から締め日までのオフ日数を取得
                    Dim iSime_OffNissu As Integer = 0
                    ' Only off days strictly after the shifted date and up to KikanTo are counted.
                    ' Example: 5 remaining days including the shifted date with 1 off day after it
                    ' gives NISSU (5 − 1) − 1 = 3.
                    For i As Integer = 0 To PI_KikanOffYmdList.Count - 1
                        If PO_UriBd.OutouYmd_addOffYmd < PI_KikanOffYmdList(i) AndAlso PI_KikanOffYmdList(i) <= PI_KikanTo Then
                            iSime_OffNissu += 1
                        End If
                    Next

                    '終わり日 : NokoriNissuは出動を含めているので１引く
                    '             iSime_OffNissuは出動後からのオフ日のため、締め日に出動があった場合マイナスデータになる
                    '             締め日に出動があり、出動がある日が休み設定の場合に発生
                    PO_UriBd.NISSU = (NokoriNissu - 1) - iSime_OffNissu

                    ' If the switch-over date falls before this period, the month was billed
                    ' earlier, so only the leftover days are charged here.
                    If PO_UriBd.KirikaeYmd_addOffYmd < PI_KikanFrom Then
                        PO_UriBd.TUKISU = 0
                    End If

                End If

            End If

            ' 0 is returned once TANKA, TUKISU, NISSU and the fixed-monthly flag have all been set
            ' on PO_UriBd.
            iRtn = 0

        Catch ex As Exception
            Dim stTrace As New System.Diagnostics.StackTrace()
            Dim stFrame As System.Diagnostics.StackFrame = stTrace.GetFrame(0)
            PO_ErrMsg = ex.Message & ControlChars.CrLf & ControlChars.CrLf & stFrame.GetMethod().ReflectedType.ToString & ControlChars.CrLf & stFrame.GetMethod().Name
        End Try

        Return iRtn

    End Function



#End Region

End Module
