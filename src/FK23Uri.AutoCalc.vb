' Automatic amount calculations for sales-slip rows: cost and amount for rental slip codes, base
' charge, compensation charge (by quantity and days or by rate), and per-row consumption tax. All
' routines but the tax one choose a formula by slip code, and the rental codes then branch on
' HIN_SYU_BNR; most formulas round to zero decimals through COM07_RoundDecimal. Every result is
' checked against ±99,999,999,999. An OverflowException or an out-of-range result zeroes the
' output and sets an overflow message. Any other exception becomes a message with its text, the
' declaring type and the method name, shown in a MessageBox titled 請求書.
Option Strict On
Option Explicit On

Partial Public Module FK23Uri

    '------------------------------------------------------------------------------
    'オブジェクト名：AutoCalc_Genka
    '処理概要　：原価を自動計算するサブプロシージャ
    '引数　　　：PI_uriHd = 売上伝票ヘッダ
    '　　　　　　PO_uriBd = 売上伝票明細
    '           ：PO_Errmsg = エラーメッセージ
    '戻り値　　：
    '備考　　　：端末金額自動計算で指定されていない項目については原価は自動計算しない。
    '------------------------------------------------------------------------------
    Public Function AutoCalc_Genka(ByRef PI_UriHd As CLS_D11_Uri.gtypUriHd, _
                                   ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd, _
                        Optional ByRef PO_ErrMsg As String = "エラー表示する") As Integer

        ' Only the Rent_TukigimeKirikae branch uses these. They receive the month and day counts
        ' from CalcNissuTukisu, so the row's own TUKISU and NISSU are not used for that case.
        Dim decTukiSu As Decimal
        Dim decNissu As Decimal

        Dim bytKingaku_Fg As Boolean = False
        Dim bytErrDsp_Fg As Boolean = False         'ErrMsgを表示する・しない

        Try

            ' The optional parameter's default text works as a sentinel. Messages are displayed
            ' only when the caller omits PO_ErrMsg. Any other value suppresses the dialog, and the
            ' caller reads the message back through the ByRef parameter instead.
            If PO_ErrMsg = "エラー表示する" Then
                bytErrDsp_Fg = True
            End If


            ' Cleared before any work so the Finally block sees an empty message on success. The
            ' same variable then carries the error text out to the caller.
            PO_ErrMsg = ""

            '契約期間と数量と原単価から計算 [※追加項目]

            Select Case PO_UriBd.DENKU_CD

                ' Codes 510/520 take the per-HIN_SYU_BNR formulas, and 511/521 take the flat
                ' quantity × unit cost. Every other code jumps straight to the range check, so its
                ' existing GENKA is kept unless it is already out of range, in which case Finally
                ' zeroes it.
                Case "510"     '通常使用料
                    GoTo Label_KEISAN

                Case "520"     '通常使用料(前番含む)
                    GoTo Label_KEISAN

                Case "511"     '一括使用料
                    GoTo Label_1

                Case "521"     '一括使用料(前番含む)
                    GoTo Label_1

                Case Else
                    GoTo Label_2

' The labels sit inside the Select Case, so each branch reaches them only through GoTo. Rounding
' here is always UpDown, unlike AutoCalc_Kin, which takes the mode from the header.
Label_KEISAN:   '(15.コメント参照)【使用料】
                    Select Case PO_UriBd.HIN_SYU_BNR            'iBase計上時、FK23Uriの原価計算では全然通らないか「何もしない」が選択された時はここは通らない(対になっているTanka_AutoCalcでは何かしている)
                                                                '同様に外部計上でも何もしていないような状態。
                        Case FKDef.genmHinSyuBnr.Rent_Uri
                            ' Daily rate, for example SUR 3 × NISSU 10 × GENTANKA 120 = 3600
                            ' before rounding. Rent_HigimeIkkatu and Rent_Higime below use the
                            ' same product.
                            PO_UriBd.GENKA = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.GENTANKA, 0, Com07_RoundKbn.UpDown, True))

                        Case FKDef.genmHinSyuBnr.Rent_HigimeIkkatu, FKDef.genmHinSyuBnr.Rent_Higime
                            PO_UriBd.GENKA = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.GENTANKA, 0, Com07_RoundKbn.UpDown, True))

                        ' Monthly rate uses TUKISU instead of NISSU, for example 2 × 3 months ×
                        ' 5000 = 30000.
                        Case FKDef.genmHinSyuBnr.Rent_TukigimeOnly
                            PO_UriBd.GENKA = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.TUKISU * PO_UriBd.GENTANKA, 0, Com07_RoundKbn.UpDown, True))
                        ' Proration is delegated to Calc_Kin_TukigimeHiwari with the fixed UpDown
                        ' mode, passing the row's month and day counts.
                        Case FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew
                            PO_UriBd.GENKA = Calc_Kin_TukigimeHiwari(FKDef.genmKngHsuFl.UpDown, PO_UriBd.SUR, PO_UriBd.GENTANKA, PO_UriBd.TUKISU, PO_UriBd.NISSU)
                        Case FKDef.genmHinSyuBnr.Rent_TukigimeKirikae
                            Dim strKikan_Hoka_From As String
                            Dim strKikan_Hoka_To As String

                            ' The counts are recomputed from the row's KIKAN_FROM–KIKAN_TO rather
                            ' than taken from the row. Unlike AutoCalc_Kin, this branch has no
                            ' split by the switch or anniversary dates.
                            strKikan_Hoka_From = PO_UriBd.KIKAN_FROM
                            strKikan_Hoka_To = PO_UriBd.KIKAN_TO
                            Dim decNobeNissu As Decimal
                            decNobeNissu = 0
                            CalcNissuTukisu(strKikan_Hoka_From, strKikan_Hoka_To, decTukiSu, decNissu, decNobeNissu)
                            PO_UriBd.GENKA = Calc_Kin_TukigimeHiwari(FKDef.genmKngHsuFl.UpDown, PO_UriBd.SUR, PO_UriBd.GENTANKA, decTukiSu, decNissu)
                        ' Any other item class falls back to quantity × unit cost with no period
                        ' factor.
                        Case Else
                            PO_UriBd.GENKA = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.GENTANKA, 0, Com07_RoundKbn.UpDown, True))
                    End Select


                    GoTo Label_2

Label_1:

                    ' Lump-sum codes ignore days and months, for example SUR 4 × GENTANKA 250 =
                    ' 1000.
                    PO_UriBd.GENKA = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.GENTANKA, 0, Com07_RoundKbn.UpDown, True))

Label_2:
                    ' Every path ends here, including the codes that compute nothing. A value
                    ' outside ±99,999,999,999 raises the flag, and the output is zeroed in
                    ' Finally.
                    If PO_UriBd.GENKA < -99999999999D OrElse PO_UriBd.GENKA > 99999999999D Then
                        bytKingaku_Fg = True
                    End If

            End Select

        Catch exOve As OverflowException
            ' Decimal multiplication or the CDec conversion can throw this; it is routed to the
            ' same zero-and-message handling as an out-of-range result.
            bytKingaku_Fg = True
        Catch ex As Exception
            ' A StackTrace built inside the catch has this method as frame 0, so the message names
            ' this module and method rather than the code that threw.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        Finally
            ' The overflow text replaces any message set by the general catch, and GENKA is forced
            ' to 0 so no partial value survives.
            If bytKingaku_Fg = True Then
                PO_UriBd.GENKA = 0
                PO_ErrMsg = "原価の自動計算でオーバーフローしました。"
            End If

            ' Trim means a whitespace-only message is not shown.
            If bytErrDsp_Fg = True AndAlso PO_ErrMsg.Trim <> "" Then
                MessageBox.Show(PO_ErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try

    End Function

    '------------------------------------------------------------------------------
    'オブジェクト名：AutoCalc_Kin
    '処理概要　：金額を自動計算するサブプロシージャ
    '引数　　　：PI_uriHd = 売上伝票ヘッダ
    '　　　　　　PO_uriBd = 売上伝票明細
    '           ：PO_Errmsg = エラーメッセージ
    '戻り値　　：
    '備考　　　：
    '------------------------------------------------------------------------------
    Public Function AutoCalc_Kin(ByRef PI_UriHd As CLS_D11_Uri.gtypUriHd, _
                                 ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd, _
                                Optional ByRef PO_ErrMsg As String = "エラー表示する") As Integer


        Dim bytKingaku_Fg As Boolean = False
        Dim bytErrDsp_Fg As Boolean = False         'ErrMsgを表示する・しない

        Try
            ' Same sentinel rule as AutoCalc_Genka: the dialog appears only when PO_ErrMsg is left
            ' at its default.
            If PO_ErrMsg = "エラー表示する" Then
                bytErrDsp_Fg = True
            End If

            PO_ErrMsg = ""

            ' Rounding throughout this function uses the header's M32_KNG_HSU_FL cast to
            ' Com07_RoundKbn, so the two enums must share numeric values. Codes 511/521/513/523 go
            ' to the flat formula. Unlisted codes only get the range check on the KIN they already
            ' hold.
            Select Case PO_UriBd.DENKU_CD

                Case "510"     '(15.コメント参照)【使用料】
                    GoTo Label_KEISAN

                Case "520"
                    GoTo Label_KEISAN

                Case "511"
                    GoTo Label_1

                Case "521"
                    GoTo Label_1

                Case "512", "522"
                    GoTo Label_KEISAN_2

                Case "513"
                    GoTo Label_1

                Case "523"
                    GoTo Label_1

                Case Else
                    GoTo Label_2

Label_KEISAN_2:
                    ' Codes 512/522 multiply by days only when NISSU is nonzero. For example, SUR
                    ' 2 × TANKA 500 gives 1000 when NISSU is 0, and 2 × 3 × 500 = 3000 when NISSU
                    ' is 3.
                    If PO_UriBd.NISSU = 0 Then
                        PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))
                        GoTo Label_2
                    Else
                        PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))
                        GoTo Label_2
                    End If
Label_KEISAN:   '(15.コメント参照)【使用料】

                    Select Case PO_UriBd.HIN_SYU_BNR            'iBase計上時、Uriの原価計算では全然通らないか「何もしない」が選択された時はここは通らない(対になっているGenka_AutoCalcでは何かしている)
                                                                '同様に外部計上でも何もしていないような状態。

                        Case FKDef.genmHinSyuBnr.Rent_Uri
                            ' For Rent_Uri and the two Higime classes, execution leaves the inner
                            ' Select and reaches the range check through the GoTo after End
                            ' Select.
                            PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))
                        Case FKDef.genmHinSyuBnr.Rent_HigimeIkkatu, FKDef.genmHinSyuBnr.Rent_Higime
                            PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))

                        ' Monthly rate: SUR × TUKISU × TANKA, for example 1 × 6 × 8000 = 48000.
                        Case FKDef.genmHinSyuBnr.Rent_TukigimeOnly
                            PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.TUKISU * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))
                            GoTo Label_2
                        ' Proration by Calc_Kin_TukigimeHiwari with the header rounding mode,
                        ' using the row's own TUKISU and NISSU.
                        Case FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew
                            PO_UriBd.KIN = Calc_Kin_TukigimeHiwari(PI_UriHd.M32_KNG_HSU_FL, PO_UriBd.SUR, PO_UriBd.TANKA, PO_UriBd.TUKISU, PO_UriBd.NISSU)
                            GoTo Label_2
                        Case FKDef.genmHinSyuBnr.Rent_TukigimeKirikae

                            ' The row's period is placed against KirikaeYmd_addOffYmd and
                            ' OutouYmd_addOffYmd. KIKAN_FROM and KIKAN_TO are strings, so these
                            ' comparisons follow date order only when both sides share one
                            ' fixed-width digit format.
                            If PO_UriBd.KEIZOKU_FL = 0 Then                                             '分割継続Flなし'

                                ' A period ending before KirikaeYmd_addOffYmd is charged daily.
                                ' One ending before OutouYmd_addOffYmd gets one flat unit charge.
                                ' Anything later is prorated.
                                If PO_UriBd.KIKAN_TO < PO_UriBd.KirikaeYmd_addOffYmd Then

                                    PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))

                                ElseIf PO_UriBd.KIKAN_TO < PO_UriBd.OutouYmd_addOffYmd Then

                                    PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))

                                Else

                                    PO_UriBd.KIN = Calc_Kin_TukigimeHiwari(PI_UriHd.M32_KNG_HSU_FL, PO_UriBd.SUR, PO_UriBd.TANKA, PO_UriBd.TUKISU, PO_UriBd.NISSU)

                                End If

                            Else   '分割継続Flあり'

                                ' With KEIZOKU_FL set, a period starting after OutouYmd_addOffYmd
                                ' is simply prorated.
                                If PO_UriBd.OutouYmd_addOffYmd < PO_UriBd.KIKAN_FROM Then
                                    PO_UriBd.KIN = Calc_Kin_TukigimeHiwari(PI_UriHd.M32_KNG_HSU_FL, PO_UriBd.SUR, PO_UriBd.TANKA, PO_UriBd.TUKISU, PO_UriBd.NISSU)
                                ElseIf PO_UriBd.KirikaeYmd_addOffYmd < PO_UriBd.KIKAN_FROM Then
                                    ' A period starting after KirikaeYmd_addOffYmd and ending by
                                    ' OutouYmd_addOffYmd yields 0. A longer one is prorated; both
                                    ' cases overwrite BIKOU.
                                    If PO_UriBd.KIKAN_TO <= PO_UriBd.OutouYmd_addOffYmd Then

                                        PO_UriBd.KIN = 0
                                        PO_UriBd.BIKOU = "前回請求済み差引"

                                    Else

                                        PO_UriBd.KIN = Calc_Kin_TukigimeHiwari(PI_UriHd.M32_KNG_HSU_FL, PO_UriBd.SUR, PO_UriBd.TANKA, PO_UriBd.TUKISU, PO_UriBd.NISSU)
                                        PO_UriBd.BIKOU = "前回請求済み差引　端数日日割"

                                    End If
                                ElseIf PO_UriBd.KIKAN_TO < PO_UriBd.KirikaeYmd_addOffYmd Then
                                    ' A period ending before KirikaeYmd_addOffYmd is charged
                                    ' daily, as in the non-continued case.
                                    PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.NISSU * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))

                                Else
                                    Dim decMaeKin As Decimal

                                    ' The period spans KirikaeYmd_addOffYmd. Ending by
                                    ' OutouYmd_addOffYmd gives the plain TANKA × SUR without
                                    ' COM07_RoundDecimal; ending later gives the prorated amount.
                                    If PO_UriBd.KIKAN_TO <= PO_UriBd.OutouYmd_addOffYmd Then
                                        PO_UriBd.KIN = PO_UriBd.TANKA * PO_UriBd.SUR
                                        ' The amount from GetKin_ZengetuTyosei is subtracted. For
                                        ' example, TANKA 10000 × SUR 1 minus 3000 leaves 7000.
                                        ' BIKOU is overwritten only when the deduction is nonzero,
                                        ' otherwise the existing BIKOU is kept.
                                        decMaeKin = GetKin_ZengetuTyosei(PI_UriHd, PO_UriBd)
                                        If decMaeKin <> 0 Then
                                            PO_UriBd.KIN = PO_UriBd.KIN - decMaeKin
                                            PO_UriBd.BIKOU = "前回請求済み差引"
                                        End If
                                    Else
                                        ' Same deduction as above, applied to the prorated amount
                                        ' instead of the flat unit charge.
                                        PO_UriBd.KIN = Calc_Kin_TukigimeHiwari(PI_UriHd.M32_KNG_HSU_FL, PO_UriBd.SUR, PO_UriBd.TANKA, PO_UriBd.TUKISU, PO_UriBd.NISSU)

                                        decMaeKin = GetKin_ZengetuTyosei(PI_UriHd, PO_UriBd)
                                        If decMaeKin <> 0 Then
                                            PO_UriBd.KIN = PO_UriBd.KIN - decMaeKin
                                            PO_UriBd.BIKOU = "前回請求済み差引"
                                        End If
                                    End If

                                End If

                            End If

                        Case Else
                            ' Other item classes fall back to quantity × unit price.
                            PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))

                    End Select

                    GoTo Label_2

Label_1:

                    ' Flat quantity × unit price, for example 5 × 1200 = 6000, with no day or
                    ' month factor.
                    PO_UriBd.KIN = CDec(COM07_RoundDecimal(PO_UriBd.SUR * PO_UriBd.TANKA, 0, CType(PI_UriHd.M32_KNG_HSU_FL, Com07_RoundKbn), True))

Label_2:
                    ' Shared range check for every slip code. An out-of-range KIN is zeroed in
                    ' Finally even when this call did not compute it.
                    If PO_UriBd.KIN < -99999999999D OrElse PO_UriBd.KIN > 99999999999D Then
                        bytKingaku_Fg = True
                    End If

            End Select

        Catch exOve As OverflowException
            bytKingaku_Fg = True
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        Finally
            ' Zeroing KIN here means the caller never receives an amount outside the accepted
            ' range.
            If bytKingaku_Fg = True Then
                PO_UriBd.KIN = 0
                PO_ErrMsg = "金額の自動計算でオーバーフローしました。"
            End If

            ' Only a nonblank message is shown, and only when the caller asked for display.
            If bytErrDsp_Fg = True AndAlso PO_ErrMsg.Trim <> "" Then
                MessageBox.Show(PO_ErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try

    End Function

    '-----------------------------------------------------------------------
    '申請NO    ：2届_No２
    '開発要求  ：連続入力補助
    '処理概要　：機器基本料自動計算
    '引数　　　：[in]  PI_DenkuCd   --->伝票区分
    '          ：[in]  PI_HinSyuBnr --->品目
    '          ：[in]  PI_Sur       --->数量
    '          ：[in]  PI_KihonTanka-->基本料単価
    '          ：[in]  PI_KngHsuFl  --->金額端数FL
    '          ：[out] PO_KihonKin  --->機器基本料
    '戻り値    ：
    '備考      ：
    '-----------------------------------------------------------------------
    Public Sub AutoCalc_KihonKin(ByVal PI_DenkuCd As String, _
                                 ByVal PI_HinSyuBnr As FKDef.genmHinSyuBnr, _
                                 ByVal PI_Sur As Decimal, _
                                 ByVal PI_KihonTanka As Decimal, _
                                 ByVal PI_KngHsuFl As FKDef.genmKngHsuFl, _
                                 ByRef PO_KihonKin As Decimal)

        ' Unlike AutoCalc_Genka and AutoCalc_Kin, this routine has no display switch: any message
        ' is always shown.
        Dim strErrMsg As String = ""
        Dim bytKingaku_Fg As Boolean = False
        Dim decKihonKin As Decimal = 0

        Try

            ' Only slip codes 510 and 520 produce a charge. Every other code, and item classes
            ' outside the two cases below, leave the result at 0.
            Select Case PI_DenkuCd
                Case "510", "520"

                    Select Case PI_HinSyuBnr
                        Case FKDef.genmHinSyuBnr.Rent_Uri
                            decKihonKin = CDec(COM07_RoundDecimal(PI_Sur * PI_KihonTanka, 0, CType(PI_KngHsuFl, Com07_RoundKbn), True))
                        ' Is >= depends on enum order: every HIN_SYU_BNR value at or above
                        ' Rent_HigimeIkkatu takes this formula, for example SUR 2 × PI_KihonTanka
                        ' 3000 = 6000.
                        Case Is >= FKDef.genmHinSyuBnr.Rent_HigimeIkkatu
                            decKihonKin = CDec(COM07_RoundDecimal(PI_Sur * PI_KihonTanka, 0, CType(PI_KngHsuFl, Com07_RoundKbn), True))
                    End Select
            End Select

            ' The range is checked even when no formula ran, in which case the value is 0 and
            ' passes.
            If decKihonKin < -99999999999D OrElse decKihonKin > 99999999999D Then
                bytKingaku_Fg = True
            End If

        Catch exOve As OverflowException
            bytKingaku_Fg = True
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            strErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        Finally
            ' On overflow the local is reset so the caller receives 0.
            If bytKingaku_Fg = True Then
                decKihonKin = 0
                strErrMsg = "基本料の自動計算でオーバーフローしました。"
            End If

            ' A general exception message is shown here too, since strErrMsg is set by either
            ' catch.
            If strErrMsg <> "" Then
                MessageBox.Show(strErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try

        ' The output is written after the Try, so the caller always receives a value: the computed
        ' amount, or 0 after an overflow.
        PO_KihonKin = decKihonKin

    End Sub

    '-----------------------------------------------------------------------
    '申請NO    ：2届_No２
    '開発要求  ：連続入力補助
    '処理概要　：補償料自動計算
    '引数　　　：[in]  PI_DenkuCd   --->伝票区分
    '          ：[in]  PI_HinSyuBnr --->品目
    '          ：[in]  PI_Sur       --->数量
    '          ：[in]  PI_HosyoTanka-->補償料単価
    '          ：[in]  PI_NobeNissu --->延日数
    '          ：[in]  PI_KngHsuFl  --->金額端数FL
    '          ：[out] PO_HosyoKin  --->補償料
    '戻り値    ：
    '備考      ：
    '-----------------------------------------------------------------------
    Public Sub AutoCalc_HosyoKin(ByVal PI_DenkuCd As String, _
                                 ByVal PI_HinSyuBnr As FKDef.genmHinSyuBnr, _
                                 ByVal PI_Sur As Decimal, _
                                 ByVal PI_HosyoTanka As Decimal, _
                                 ByVal PI_NobeNissu As Decimal, _
                                 ByVal PI_KngHsuFl As FKDef.genmKngHsuFl, _
                                 ByRef PO_HosyoKin As Decimal)

        ' Same structure as AutoCalc_KihonKin, with the extended day count PI_NobeNissu added as a
        ' factor.
        Dim strErrMsg As String = ""
        Dim bytKingaku_Fg As Boolean = False
        Dim decHosyoKin As Decimal = 0

        Try

            Select Case PI_DenkuCd
                Case "510", "520"

                    Select Case PI_HinSyuBnr
                        Case FKDef.genmHinSyuBnr.Rent_Uri
                            ' For example SUR 1 × PI_NobeNissu 30 × PI_HosyoTanka 50 = 1500 before
                            ' rounding by PI_KngHsuFl. The Is >= case below relies on enum order
                            ' in the same way.
                            decHosyoKin = CDec(COM07_RoundDecimal(PI_Sur * PI_NobeNissu * PI_HosyoTanka, 0, CType(PI_KngHsuFl, Com07_RoundKbn), True))
                        Case Is >= FKDef.genmHinSyuBnr.Rent_HigimeIkkatu
                            decHosyoKin = CDec(COM07_RoundDecimal(PI_Sur * PI_NobeNissu * PI_HosyoTanka, 0, CType(PI_KngHsuFl, Com07_RoundKbn), True))
                    End Select
            End Select

            If decHosyoKin < -99999999999D OrElse decHosyoKin > 99999999999D Then
                bytKingaku_Fg = True
            End If

        Catch exOve As OverflowException
            bytKingaku_Fg = True
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            strErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        Finally
            If bytKingaku_Fg = True Then
                decHosyoKin = 0
                strErrMsg = "補償料の自動計算でオーバーフローしました。"
            End If

            If strErrMsg <> "" Then
                MessageBox.Show(strErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try

        ' Returns 0 for codes other than 510/520 or after an overflow.
        PO_HosyoKin = decHosyoKin

    End Sub

    '-----------------------------------------------------------------------
    '申請NO    ：2届_No19
    '開発要求  ：消費税集計周り対応
    '処理概要　：補償料自動計算(金額と補償料率から計算)
    '引数　　　：[in]  PI_DenkuCd   --->伝票区分
    '          ：[in]  PI_HinSyuBnr --->品目
    '          ：[in]  PI_Kin       --->金額
    '          ：[in]  PI_HosyoRitu -->補償料率
    '          ：[in]  PI_KngHsuFl  --->金額端数FL
    '          ：[out] PO_HosyoKin  --->補償料
    '戻り値    ：
    '備考      ：
    '-----------------------------------------------------------------------
    Public Sub AutoCalc_HosyoKin(ByVal PI_DenkuCd As String, _
                                 ByVal PI_HinSyuBnr As FKDef.genmHinSyuBnr, _
                                 ByVal PI_Kin As Decimal, _
                                 ByVal PI_HosyoRitu As Integer, _
                                 ByVal PI_KngHsuFl As FKDef.genmKngHsuFl, _
                                 ByRef PO_HosyoKin As Decimal)

        ' This overload is chosen by its six parameters, with an Integer percentage in place of
        ' quantity, unit price and days.
        Dim strErrMsg As String = ""
        Dim bytKingaku_Fg As Boolean = False
        Dim decHosyoKin As Decimal = 0

        Try

            Select Case PI_DenkuCd
                Case "510", "520"

                    Select Case PI_HinSyuBnr
                        Case FKDef.genmHinSyuBnr.Rent_Uri
                            ' Percentage of the amount. For example, PI_Kin 12345 × PI_HosyoRitu 5
                            ' / 100 = 617.25, which COM07_RoundDecimal then rounds to zero
                            ' decimals in the PI_KngHsuFl mode.
                            decHosyoKin = CDec(COM07_RoundDecimal(PI_Kin * PI_HosyoRitu / 100, 0, CType(PI_KngHsuFl, Com07_RoundKbn), True))
                        Case Is >= FKDef.genmHinSyuBnr.Rent_HigimeIkkatu
                            decHosyoKin = CDec(COM07_RoundDecimal(PI_Kin * PI_HosyoRitu / 100, 0, CType(PI_KngHsuFl, Com07_RoundKbn), True))
                    End Select
            End Select

            If decHosyoKin < -99999999999D OrElse decHosyoKin > 99999999999D Then
                bytKingaku_Fg = True
            End If

        Catch exOve As OverflowException
            bytKingaku_Fg = True
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            strErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        Finally
            If bytKingaku_Fg = True Then
                decHosyoKin = 0
                strErrMsg = "補償料の自動計算でオーバーフローしました。"
            End If

            If strErrMsg <> "" Then
                MessageBox.Show(strErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try

        ' As with the other overload, a value is always written, and it is 0 when nothing applied
        ' or an overflow occurred.
        PO_HosyoKin = decHosyoKin

    End Sub


    '-----------------------------------------------------------------------
    '申請NO    ：2届_No２
    '開発要求  ：連続入力補助
    '処理概要　：行別消費税計算(基礎金額／比例補償料を計算した後に行うこと)
    '引数　　　：[in]  PI_Kin        --->売上金額課税対象額
    '          ：[in]  PI_TaxProcFl  --->TaxProcFl　注意！ComHBの税区分FL　ではない
    '          ：[in]  PI_TaxHsuFl   --->TaxHsuFl　　　　〃
    '          ：[in]  PI_Zeirit     --->消費税率
    '          ：[out] PO_Zeioff     --->税抜額
    '          ：[out] PO_Zei        --->消費税
    '戻り値    ：
    '備考      ：ダイリの画面がComHB化するまではこちらを使うように。
    '          ：因み!"FKDef.genmTaxProcFl.Uchiwake_Siz"については除外
    '-----------------------------------------------------------------------
    Public Sub AutoCalc_LineZei(ByVal PI_Kin As Decimal, _
                                ByVal PI_TaxProcFl As FKDef.genmTaxProcFl, _
                                ByVal PI_TaxHsuFl As FKDef.genmTaxHsuFl, _
                                ByVal PI_Zeirit As Integer, _
                                ByRef PO_Zeioff As Decimal, _
                                ByRef PO_Zei As Decimal)

        ' Both outputs are built in locals and assigned only after the Try, so the caller gets a
        ' consistent pair: both computed, or both 0 after an overflow.
        Dim strErrMsg As String = ""
        Dim bytKingaku_Fg As Boolean = False
        Dim decRowZeioff As Decimal = 0
        Dim decRowZei As Decimal = 0

        Try

            ' Four tax-process flags send the amount to COM07_CalcZeiOff with the Soto tax kind.
            ' PI_TaxHsuFl is cast to Com07_RoundKbn, so those two enums must share numeric values.
            Select Case PI_TaxProcFl
                Case FKDef.genmTaxProcFl.Soto_Zei, FKDef.genmTaxProcFl.Nyugaku_Tenka, _
                     FKDef.genmTaxProcFl.Soto_SiireShizei, FKDef.genmTaxProcFl.Nyugaku_SiireShizei
                    '税区分flが外税or入額外税の場合COM07_CalcZeiOffを呼ぶ
                    Call COM07_CalcZeiOff(PI_Kin, PI_Zeirit, Com07_Zeikbn.Soto, CType(PI_TaxHsuFl, Com07_RoundKbn), decRowZeioff, decRowZei)
                ' Every other flag passes the amount through unchanged as the tax-excluded value
                ' with zero tax. For example, PI_Kin 1000 gives 1000 and 0.
                Case Else
                    decRowZeioff = PI_Kin
                    decRowZei = 0

            End Select

            ' Either output leaving the ±99,999,999,999 range raises the overflow flag.
            If (decRowZei < -99999999999D OrElse decRowZei > 99999999999D) _
            OrElse (decRowZeioff < -99999999999D OrElse decRowZeioff > 99999999999D) Then
                bytKingaku_Fg = True
            End If

        Catch exOve As OverflowException
            bytKingaku_Fg = True
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            strErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        Finally
            ' Both outputs are reset together so no half-computed pair is returned.
            If bytKingaku_Fg = True Then
                decRowZei = 0
                decRowZeioff = 0
                strErrMsg = "行別消費税の自動計算でオーバーフローしました。"
            End If

            If strErrMsg <> "" Then
                MessageBox.Show(strErrMsg, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End Try

        ' The outputs are copied even after a general exception; a value that was not reached
        ' stays at its initial 0.
        PO_Zei = decRowZei
        PO_Zeioff = decRowZeioff

    End Sub


End Module
