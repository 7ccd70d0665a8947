' Builds and tracks sales slip headers for billing. AddToTokskKessanAkaLst uses the shared query
' object on m_clsUri to fetch slips for one billing destination in m_SeqskLst. It turns the
' eligible ones into reversing copies with negated amounts, re-dated to this closing date, and
' appends them to m_AkaHdLst. AddToJyuCnterLst keeps one counter per order data number in
' m_JyuCnterLst and rejects a later call that brings a different counter. SetUriHdStruct_MiHen
' fills a fresh rental sales header from shipment data. Each function returns -255 unless it
' reaches its own success assignment.
Option Strict On
Option Explicit On

Partial Public Module FK23Uri


    Private Function AddToTokskKessanAkaLst(ByVal PI_SeqskIdx As Integer,
                                            ByRef PO_ErrMsg As String) As Integer

        ' The result starts at -255, so an unaccepted count code, a settlement-date failure or an
        ' exception all report failure. Only completing the header loop sets 0.
        AddToTokskKessanAkaLst = -255
        Dim AL_Cnt As Integer

        Dim IH_UriHdLst As New List(Of CLS_D11_Uri.gtypUriHd)
        Dim IH_UriHd As CLS_D11_Uri.gtypUriHd
        IH_UriHd = New CLS_D11_Uri.gtypUriHd
        Dim IH_UriBd As CLS_D11_Uri.gtypUriBd
        IH_UriBd = New CLS_D11_Uri.gtypUriBd

        Try

            PO_ErrMsg = ""

            ' The shared condition object is reset and then filled before GetDenpyoLst reads it.
            ' The range runs from the day after the previous closing date to this closing date,
            ' passed through Com06_DDto99.
            With m_clsUri.m_Joken
                .Initialize()
                .TokskKessanFl = 1 '1:得意先決算分も対象
                .SeqskCd = m_SeqskLst(PI_SeqskIdx).SEQSK_CD
                .DenYmd_Fr = m_SeqskLst(PI_SeqskIdx).NextDayOfPreSimeYmd
                .DenYmd_To = Com06_DDto99(m_SeqskLst(PI_SeqskIdx).KonSimeYmd)
            End With

            AL_Cnt = m_clsUri.GetDenpyoLst(IH_UriHdLst, PO_ErrMsg, False)

            Select Case AL_Cnt
                ' Only the codes 0 and 15 are accepted. Any other value skips the loop and falls
                ' through to the context label below, leaving -255.
                Case 0, 15
                    For AL_HdIdx As Integer = 0 To IH_UriHdLst.Count - 1
                        ' Bd(0) is read, so each fetched header needs at least one body row. A
                        ' header whose first row is Rent_TukigimeOnly is skipped as a whole.
                        If IH_UriHdLst(AL_HdIdx).Bd(0).HIN_SYU_BNR <> genmHinSyuBnr.Rent_TukigimeOnly Then
                            ' The clone is edited and added; the entry in IH_UriHdLst is not.
                            IH_UriHd = IH_UriHdLst(AL_HdIdx).Clone()
                            IH_UriHd.DEN_YMD = m_SeqskLst(PI_SeqskIdx).KonSimeYmd
                            ' AL_Cnt is reused here for the return code. Nothing reads it after
                            ' the loop, so overwriting the fetch count is harmless. A failure
                            ' leaves the function with -255 and asks for sales-year data covering
                            ' the slip date.
                            AL_Cnt = FK01.FK01_CalcKessanYmd(IH_UriHd.DEN_YMD, IH_UriHd.SETL_YMD)
                            If AL_Cnt <> C_ERR_NONE Then
                                PO_ErrMsg = "売上伝票の決算年月日を設定できませんでした。" & vbCrLf &
                                            ToYMDFormat(IH_UriHd.DEN_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & "を含む決算期の販売年度情報を登録して下さい。"
                                Exit Function
                            End If
                            ' The return code of the month-close calculation is not checked.
                            FK01.FK01_CalcMonSimYmd(IH_UriHd.DEN_YMD, IH_UriHd.MON_SIMYMD)
                            IH_UriHd.SIME_YMD = Com06_DDto99(m_SeqskLst(PI_SeqskIdx).KonSimeYmd)
                            IH_UriHd.RENTAL_FL = 0          '0:非レンタル
                            IH_UriHd.TOKSK_KESSAN_FL = 0
                            ' M32_CNTER -1 together with KousinSiji Add marks the copy for
                            ' insertion as a new slip.
                            IH_UriHd.M32_CNTER = -1
                            IH_UriHd.KousinSiji = CLS_D11_Uri.enmKouSiji.Add

                            ' Every amount field of each body row, and of its base and warranty
                            ' sublines when present, is negated to make a reversing slip. For
                            ' example, KIN 5000 becomes -5000 and TANKA 250 becomes -250.
                            For AL_BdIdx As Integer = 0 To IH_UriHd.Bd.Count - 1
                                IH_UriBd = IH_UriHd.Bd(AL_BdIdx)
                                IH_UriBd.TANKA = IH_UriBd.TANKA * -1
                                IH_UriBd.KIN = IH_UriBd.KIN * -1
                                IH_UriBd.ZEIOFF = IH_UriBd.ZEIOFF * -1
                                IH_UriBd.ZEI = IH_UriBd.ZEI * -1
                                IH_UriBd.IKKATUZEI = IH_UriBd.IKKATUZEI * -1
                                IH_UriBd.GENTANKA = IH_UriBd.GENTANKA * -1
                                IH_UriBd.GENKA = IH_UriBd.GENKA * -1
                                IH_UriBd.GEN_ZEIOFF = IH_UriBd.GEN_ZEIOFF * -1
                                IH_UriBd.GEN_ZEI = IH_UriBd.GEN_ZEI * -1
                                ' The fixed remark labels each reversed row as settlement-time
                                ' billing.
                                IH_UriBd.BIKOU = "決算時請求分"
                                IH_UriBd.KousinSiji = CLS_D11_Uri.enmKouSiji.Add
                                If IH_UriBd.KihonLine.ExistLine Then
                                    With IH_UriBd.KihonLine
                                        .TANKA = .TANKA * -1
                                        .KIN = .KIN * -1
                                        .ZEIOFF = .ZEIOFF * -1
                                        .ZEI = .ZEI * -1
                                        .GENTANKA = .GENTANKA * -1
                                        .GENKA = .GENKA * -1
                                        .GEN_ZEIOFF = .GEN_ZEIOFF * -1
                                        .GEN_ZEI = .GEN_ZEI * -1
                                        .KousinSiji = CLS_D11_Uri.enmKouSiji.Add
                                    End With
                                End If
                                If IH_UriBd.HosyoLine.ExistLine Then
                                    With IH_UriBd.HosyoLine
                                        .TANKA = .TANKA * -1
                                        .KIN = .KIN * -1
                                        .ZEIOFF = .ZEIOFF * -1
                                        .ZEI = .ZEI * -1
                                        .GENTANKA = .GENTANKA * -1
                                        .GENKA = .GENKA * -1
                                        .GEN_ZEIOFF = .GEN_ZEIOFF * -1
                                        .GEN_ZEI = .GEN_ZEI * -1
                                        .KousinSiji = CLS_D11_Uri.enmKouSiji.Add
                                    End With
                                End If
                                ' The edited row is written back by removing it and reinserting it
                                ' at the same index. Count is unchanged, so the loop bound stays
                                ' valid.
                                IH_UriHd.Bd.RemoveAt(AL_BdIdx)
                                IH_UriHd.Bd.Insert(AL_BdIdx, IH_UriBd)
                            Next
                            ' m_AkaHdLst is not cleared here, so results accumulate across calls
                            ' for different billing destinations.
                            m_AkaHdLst.Add(IH_UriHd)
                        End If
                    Next
                    AddToTokskKessanAkaLst = 0
                    Exit Function

            End Select

            ' Reached only for an unaccepted count code. It appends a context label to whatever
            ' message GetDenpyoLst set.
            PO_ErrMsg &= vbCrLf & vbCrLf & "[　赤伝対象の売上データのリストを取得処理　]"

        Catch ex As Exception
            ' Frame 0 is this method's own frame, so the message names its declaring type and
            ' method. The return value stays -255.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        End Try

    End Function

    '-------------------------------------------------------------------------------
    '   機能：売上伝票取得時のカウンター値をメモリーに保持する関数
    '   引数：ByVal PI_JDataNo As Integer        'IN 元伝票の受注データＮｏ
    '         ByVal PI_Cnter As Integer          'IN 売上伝票取得時のカウンター
    '         ByRef PO_ErrMsg As String          'OUT エラーメッセージ
    '   戻値：0: 正常, -100: 他端末更新, -255: 想定外のエラー
    '-------------------------------------------------------------------------------
    Private Function AddToJyuCnterLst(ByVal PI_JDataNo As Integer,
                                      ByVal PI_Cnter As Integer,
                                      ByRef PO_ErrMsg As String) As Integer

        ' Stays -255 only if an exception is thrown, because both other paths assign a result.
        AddToJyuCnterLst = -255
        Dim AL_Cnt As Integer

        Dim IH_JyuCnter As New typJyuCnter


        Try

            PO_ErrMsg = ""
            ' A linear scan by JDATA_NO where the first match decides. The same counter returns 0
            ' without adding a duplicate; a different counter returns -100. For example, with (10,
            ' 3) stored, (10, 3) gives 0, (10, 4) gives -100, and (11, 1) is appended.
            For AL_Cnt = 0 To m_JyuCnterLst.Count - 1
                If m_JyuCnterLst(AL_Cnt).JDATA_NO = PI_JDataNo Then
                    If m_JyuCnterLst(AL_Cnt).CNTER = PI_Cnter Then
                        AddToJyuCnterLst = C_ERR_NONE
                    Else
                        AddToJyuCnterLst = -100
                        PO_ErrMsg = "対象の受注データに対して他端末もしくは自端末から更新処理が行われています。" & vbCrLf & _
                                    "(受注データヘッダ　データNo[" & PI_JDataNo & "])"
                    End If
                    Exit Function
                End If
            Next

            ' An order number not yet seen is recorded with its counter, so later calls compare
            ' against this value.
            IH_JyuCnter.JDATA_NO = PI_JDataNo
            IH_JyuCnter.CNTER = PI_Cnter
            m_JyuCnterLst.Add(IH_JyuCnter)

            AddToJyuCnterLst = C_ERR_NONE

        Catch ex As Exception
            ' Builds the error text from this method's frame; the result stays -255.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        End Try

    End Function

    '========================================================================================
    '処理概要：売上データヘッダ(T_URI_HD)売上未編集(T_URI_HD_MIHEN)を設定する
    '   引数：PI_SyukkaData = 出荷データ構造体(In)
    '   　　：PO_UriHd      = (Out)売上ヘッダーデータ構造体
    '   　　：PO_ErrMsg     = (Out)エラーメッセージ
    '   戻値：C_ERR_NONE, その他エラー
    '========================================================================================
    '   *****  1.得意先マスタ情報設定　　 *****
    '   *****    　不要                　 *****
    '   *****  2.売上データヘッダー情報設定 *****
    '========================================================================================
    Private Function SetUriHdStruct_MiHen(ByRef PI_SyukkaData As gtypSyukkaData,
                                          ByRef PO_UriHd As CLS_D11_Uri.gtypUriHd,
                                          ByRef PO_ErrMsg As String) As Integer

        ' Failure is assumed until every field is set; the settlement-date check can exit early
        ' with -255.
        SetUriHdStruct_MiHen = -255

        Try

            PO_ErrMsg = ""

            ' Initialize comes first, so any field not assigned below keeps its default.
            PO_UriHd.Initialize()

            ' These two flags are assigned again with the same values further down.
            PO_UriHd.M32_KNG_HSU_FL = PI_SyukkaData.Toksk.KNG_HSU_FL
            PO_UriHd.M32_TAX_HSU_FL = PI_SyukkaData.Toksk.TAX_HSU_FL

            '---得意先締日情報領域
            PO_UriHd.M32_KAISYU_CD_TUDO = PI_SyukkaData.Toksk.SimeYmdChkArgs.KAISYU_CD(0)

            '売上データヘッダー情報領域
            PO_UriHd.KAISYA_CD = PI_SyukkaData.KAISYA_CD
            ' The slip date is the customer's current closing date, and the settlement date is
            ' derived from it. A failure exits with -255 and a message asking for sales-year data.
            PO_UriHd.DEN_YMD = PI_SyukkaData.Toksk.KonSimeYmd
            If FK01.FK01_CalcKessanYmd(PO_UriHd.DEN_YMD, PO_UriHd.SETL_YMD) <> C_ERR_NONE Then
                PO_ErrMsg = "売上伝票の決算年月日を設定できませんでした。" & vbCrLf & _
                             "" & ToYMDFormat(PO_UriHd.DEN_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & "を含む決算期の販売年度情報を登録して下さい。"
                Exit Function
            End If
            FK01.FK01_CalcMonSimYmd(PO_UriHd.DEN_YMD, PO_UriHd.MON_SIMYMD)

            PO_UriHd.SEQSK_CD = PI_SyukkaData.Toksk.SEQSK_CD
            PO_UriHd.TOKSK_CD = PI_SyukkaData.TOKSK_CD
            PO_UriHd.TOKSK_NM1 = PI_SyukkaData.JyuHd.TOKSK_NM1
            PO_UriHd.TOKSK_NM2 = PI_SyukkaData.JyuHd.TOKSK_NM2

            PO_UriHd.GENBA_CD = PI_SyukkaData.GENBA_CD
            PO_UriHd.GENBA_NM1 = PI_SyukkaData.JyuHd.GENBA_NM1
            PO_UriHd.GENBA_NM2 = PI_SyukkaData.JyuHd.GENBA_NM2
            PO_UriHd.TELNO = PI_SyukkaData.JyuHd.TELNO
            PO_UriHd.GOTANTOU = PI_SyukkaData.JyuHd.GOTANTOU

            PO_UriHd.SIME_TYPE = PI_SyukkaData.JyuHd.SIME_TYPE
            PO_UriHd.TAX_PROC_FL = PI_SyukkaData.JyuHd.TAX_PROC_FL    '20140203 税区分・現金掛け区分追加 Start -->>
            PO_UriHd.GENKAKE_FL = PI_SyukkaData.JyuHd.GENKAKE_FL      '20140203 税区分・現金掛け区分追加 Start -->>
            ' Tax-included (0) combined with cash is switched to on-account billing.
            If PO_UriHd.TAX_PROC_FL = 0 AndAlso PO_UriHd.GENKAKE_FL = genmGenKakeFl.Cash Then  '内税かつ現金で登録された場合,掛け請求とする
                PO_UriHd.GENKAKE_FL = genmGenKakeFl.Kake
            End If

            PO_UriHd.JDATA_NO = PI_SyukkaData.JDATA_NO
            PO_UriHd.JYU_NO = PI_SyukkaData.JYU_NO
            PO_UriHd.JMEI_SEQ = PI_SyukkaData.JMEI_SEQ
            PO_UriHd.SYUKKA_DATA_NO = PI_SyukkaData.SYUKKA_DATA_NO

            '売上責任日付型以降
            PO_UriHd.START_YMD = PI_SyukkaData.START_YMD
            PO_UriHd.HENK_YMD = ""
            ' When the previous closing date, converted by Com06_99toDD, is before START_YMD, the
            ' rental started in this period and KEIZOKU_FL is 0. Otherwise it is a continuing
            ' rental and KEIZOKU_FL is 1.
            If Com06_99toDD(PI_SyukkaData.Toksk.PreSimeYmd_with_ChuHonKet) < PI_SyukkaData.START_YMD Then
                PO_UriHd.KEIZOKU_FL = 0
            Else
                PO_UriHd.KEIZOKU_FL = 1
            End If

            ' Delivery date and time are carried only for a rental new in this period. A
            ' continuing one gets blanks.
            If PO_UriHd.KEIZOKU_FL = 0 Then
                PO_UriHd.HAIT_YMD = PI_SyukkaData.HAIT_YMD
                PO_UriHd.HAIT_TIME = PI_SyukkaData.JyuHd.HAIT_TIME
            Else
                PO_UriHd.HAIT_YMD = ""
                PO_UriHd.HAIT_TIME = ""
            End If

            PO_UriHd.RENTAL_FL = 1  '1:レンタル
            PO_UriHd.TOKSK_TNO = PI_SyukkaData.JyuHd.TOKSK_TNO
            PO_UriHd.TAN_CD = PI_SyukkaData.JyuHd.TAN_CD
            PO_UriHd.BUKA_CD = PI_SyukkaData.JyuHd.BUKA_CD
            PO_UriHd.JIGYOU_CD = PI_SyukkaData.JyuHd.JIGYOU_CD
            PO_UriHd.KENMEI = PI_SyukkaData.JyuHd.KENMEI
            PO_UriHd.SIME_YMD = Com06_DDto99(PI_SyukkaData.Toksk.KonSimeYmd)     '20130524 修正 伝票日付を請求時締日とする-->

            PO_UriHd.KEIJO_FL = genmKeijoFl.Sumi
            PO_UriHd.TEKI_CD = PI_SyukkaData.JyuHd.TEKI_CD
            PO_UriHd.TEKI_NM = PI_SyukkaData.JyuHd.TEKI_NM
            PO_UriHd.MEMO = PI_SyukkaData.JyuHd.MEMO
            PO_UriHd.CHECK_FL = 0
            ' DEN_FL follows KEIZOKU_FL, so a new rental starts unreconciled and a continuing one
            ' starts complete.
            If PO_UriHd.KEIZOKU_FL = 0 Then
                PO_UriHd.DEN_FL = 0         '0:中締め未消込
            Else
                PO_UriHd.DEN_FL = 1         '1:完了
            End If

            '20140220 月次伝票の得意先決算処理追加 -------------------------------->>>
            '例外的処理
            If PI_SyukkaData.HIN_SYU_BNR = genmHinSyuBnr.Rent_TukigimeOnly AndAlso _
               PO_UriHd.SIME_YMD.Substring(6, 2) <> PI_SyukkaData.Toksk.SimeYmdChkArgs.SIME_YMD(1) Then
                ' This inner check is reached only for Rent_TukigimeOnly shipments whose closing
                ' day (characters 6–7 of SIME_YMD) differs from SimeYmdChkArgs.SIME_YMD(1). If the
                ' month and day (characters 4–7) match either KET_MD entry, the slip becomes a
                ' customer-settlement slip and non-rental. Both Substring calls need SIME_YMD to
                ' be at least 8 characters.
                If PO_UriHd.SIME_YMD.Substring(4, 4) = PI_SyukkaData.Toksk.SimeYmdChkArgs.KET_MD(0) Or _
                   PO_UriHd.SIME_YMD.Substring(4, 4) = PI_SyukkaData.Toksk.SimeYmdChkArgs.KET_MD(1) Then
                    PO_UriHd.TOKSK_KESSAN_FL = 1    '得意先決算締の場合,1:得意先決算有
                    PO_UriHd.RENTAL_FL = 0          '得意先決算締の場合,0:非レンタル
                End If
            End If
            ' Set unconditionally, after the settlement exception, so every header built here
            ' starts as not transferred.
            PO_UriHd.TENSO_FL = genmTensoFl.Mi
            '20140220 月次伝票の得意先決算処理追加 --------------------------------<<<

            PO_UriHd.SEIQ_FL = 0    '0:未請求
            '入力者にログインユーザーをセット
            PO_UriHd.INPMAN = gstrInpMan
            ' The Jyu-prefixed fields keep the order's own start date, delivery date, warranty
            ' flag and counter alongside the slip.
            PO_UriHd.JyuStartYmd = PI_SyukkaData.START_YMD
            PO_UriHd.JyuHaitYmd = PI_SyukkaData.HAIT_YMD
            PO_UriHd.JyuHosyoFromFl = PI_SyukkaData.JyuHd.HOSYO_FROM_FL
            PO_UriHd.CNTER_Jyu = PI_SyukkaData.JyuHd.CNTER

            PO_UriHd.M32_CNTER = -1    '請求時に使用、編集時には使用なし
            PO_UriHd.M32_TAN_CD = PI_SyukkaData.Toksk.EIG_TNT_CD
            PO_UriHd.M32_KNG_HSU_FL = PI_SyukkaData.Toksk.KNG_HSU_FL
            PO_UriHd.M32_TAX_HSU_FL = PI_SyukkaData.Toksk.TAX_HSU_FL

            ' Marks the header for insertion as a new record.
            PO_UriHd.KousinSiji = CLS_D11_Uri.enmKouSiji.Add

            ' Success is set only after every field is assigned.
            SetUriHdStruct_MiHen = C_ERR_NONE

        Catch ex As Exception
            ' Builds the error text from this method's frame; the result stays -255.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        End Try

    End Function
End Module
