' Converts shipment rows into Uri header and body structures and writes them to the database in
' one transaction. SetToStruct_SyukkaData copies one joined DataRow into a gtypSyukkaData value
' and records the Toksk of each SEQSK_CD not seen before in the module-level m_SeqskLst.
' Calc_PreSimeYmd derives a previous closing date from a current closing date, a monthly closing
' day and optional Chuket and Honket month-days. AutoKeizokuProc clears the shared lists, reads
' the shipments, calls AddToTokskKessanAkaLst once per m_SeqskLst index, and builds every Uri
' header in memory. Only then does it open a transaction to lock and update each Jyu header,
' insert the m_AkaHdLst slips and insert the headers marked Add; any exit before the commit rolls
' back.
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MiteRio.FK01
Imports MiteRio.FKDef

Partial Public Module FK23Uri

    ''' <summary>
    ''' 出荷データのレコードをもとに、構造体にセットする関数
    ''' </summary>
    ''' <param name="PI_dr">[IN] 出荷データのレコード</param>
    ''' <param name="PI_KonSimeYmd">[IN] データ読込のもとになった締め指定年月日</param>
    ''' <param name="PO_OneSyukka">[OUT] 構造体に書出した１出荷分</param>
    ''' <param name="PO_ErrMsg">[OUT] エラー発生時：エラーメッセージ格納</param>
    ''' <returns>0:正常終了、0以外:エラー発生</returns>
    ''' <remarks></remarks>
    Private Function SetToStruct_SyukkaData(ByRef PI_dr As DataRow _
                        , ByVal PI_KonSimeYmd As String _
                        , ByRef PO_OneSyukka As gtypSyukkaData _
                        , ByRef PO_ErrMsg As String _
                        ) As Integer

        ' The result stays RTN_NG unless every column below converts without throwing; the caller
        ' then gets the message in PO_ErrMsg.
        Dim lc_RtnCode As Integer = RTN_NG

        Try

            PO_ErrMsg = ""

            ' Initialize runs first so that the fields this function does not assign, and the
            ' nested JyuHd, JyuBd and Toksk parts, start from their initial state instead of
            ' keeping values from an earlier row.
            PO_OneSyukka.Initialize()

            '出荷データ

            PO_OneSyukka.KAISYA_CD = CStr(PI_dr("KAISYA_CD")).Trim
            ' Each column is converted directly with CStr, CInt or CDec, so a DBNull or
            ' non-numeric value throws here and ends in the Catch. The row must therefore come
            ' from a query that supplies every column named below with a usable value.
            PO_OneSyukka.SYUKKA_DATA_NO = CInt(PI_dr("SYUKKA_DATA_NO"))
            PO_OneSyukka.JDATA_NO = CInt(PI_dr("JDATA_NO"))
            PO_OneSyukka.JYU_NO = CStr(PI_dr("JYU_NO")).Trim
            PO_OneSyukka.JMEI_SEQ = CInt(PI_dr("JMEI_SEQ"))
            PO_OneSyukka.URI_DATA_NO = CInt(PI_dr("URI_DATA_NO"))
            PO_OneSyukka.MEI_SEQ = CInt(PI_dr("MEI_SEQ"))
            PO_OneSyukka.URI_SUR = CDec(PI_dr("URI_SUR"))
            PO_OneSyukka.URI_KIN = CDec(PI_dr("URI_KIN"))
            PO_OneSyukka.START_YMD = CStr(PI_dr("START_YMD")).Trim
            PO_OneSyukka.HAIT_YMD = CStr(PI_dr("HAIT_YMD")).Trim
            PO_OneSyukka.TOKSK_CD = CStr(PI_dr("TOKSK_CD")).Trim
            PO_OneSyukka.GENBA_CD = CStr(PI_dr("GENBA_CD")).Trim
            PO_OneSyukka.SOUKO_CD = CStr(PI_dr("SOUKO_CD")).Trim
            PO_OneSyukka.HIN_CD = CStr(PI_dr("HIN_CD")).Trim
            PO_OneSyukka.HIN_NM1 = CStr(PI_dr("HIN_NM1")).Trim
            PO_OneSyukka.KIKAKU = CStr(PI_dr("KIKAKU")).Trim
            PO_OneSyukka.HIN_SYU_CD = CStr(PI_dr("HIN_SYU_CD")).Trim
            PO_OneSyukka.HIN_SYU_BNR = CInt(PI_dr("HIN_SYU_BNR"))
            PO_OneSyukka.OFF_YMD = CStr(PI_dr("OFF_YMD")).Trim
            PO_OneSyukka.M52_KAZEI_URICD_HOSYO = CStr(PI_dr("M52_KAZEI_URICD_HOSYO")).Trim
            PO_OneSyukka.M52_HOSYO_TYPE_FL = CInt(PI_dr("M52_HOSYO_TYPE_FL"))
            PO_OneSyukka.M52_HOSYO_RITU = CInt(PI_dr("M52_HOSYO_RITU"))
            PO_OneSyukka.M52_HGEN_TNK_NUKI = CDec(PI_dr("M52_HGEN_TNK_NUKI"))
            PO_OneSyukka.M52_HGEN_TNK_NUKI_HI = CDec(PI_dr("M52_HGEN_TNK_NUKI_HI"))
            PO_OneSyukka.M52_HGEN_TNK_NUKI_TUKI = CDec(PI_dr("M52_HGEN_TNK_NUKI_TUKI"))
            PO_OneSyukka.M52_HURI_TNK_NUKI_KIHON = CDec(PI_dr("M52_HURI_TNK_NUKI_KIHON"))
            PO_OneSyukka.D09_KIKAKU_MAE = CStr(PI_dr("D09_KIKAKU_MAE"))

            '受注ヘッダ
            With PO_OneSyukka.JyuHd
                .TOKSK_NM1 = CStr(PI_dr("D06_TOKSK_NM1")).Trim
                .TOKSK_NM2 = CStr(PI_dr("D06_TOKSK_NM2")).Trim
                .GENBA_NM1 = CStr(PI_dr("D06_GENBA_NM1")).Trim
                .GENBA_NM2 = CStr(PI_dr("D06_GENBA_NM2")).Trim
                .TELNO = CStr(PI_dr("D06_TELNO")).Trim
                .HAIT_TIME = CStr(PI_dr("D06_HAIT_TIME")).Trim
                .TOKSK_TNO = CStr(PI_dr("D06_TOKSK_TNO")).Trim
                .GOTANTOU = CStr(PI_dr("D06_GOTANTOU")).Trim
                .GENKAKE_FL = CInt(PI_dr("D06_GENKAKE_FL"))
                .SIME_TYPE = CInt(PI_dr("D06_SIME_TYPE"))
                .TAX_PROC_FL = CInt(PI_dr("D06_TAX_PROC_FL"))
                .TAN_CD = CStr(PI_dr("D06_TAN_CD")).Trim
                .BUKA_CD = CStr(PI_dr("D06_BUKA_CD")).Trim
                .JIGYOU_CD = CStr(PI_dr("D06_JIGYOU_CD")).Trim
                .KENMEI = CStr(PI_dr("D06_KENMEI")).Trim
                .TEKI_CD = CStr(PI_dr("D06_TEKI_CD")).Trim
                .TEKI_NM = CStr(PI_dr("D06_TEKI_NM")).Trim
                .MEMO = CStr(PI_dr("D06_MEMO")).Trim
                .HOSYO_FROM_FL = CInt(PI_dr("D06_HOSYO_FROM_FL"))
                .CNTER = CInt(PI_dr("D06_CNTER"))
            End With

            '受注明細
            With PO_OneSyukka.JyuBd
                .LINE_NO = CInt(PI_dr("D07_LINE_NO"))
                .DENKU_CD = CStr(PI_dr("D07_DENKU_CD")).Trim
                .KAZEI_CD = CStr(PI_dr("D07_KAZEI_CD")).Trim
                .TANI_NM = CStr(PI_dr("D07_TANI_NM")).Trim
                .TANKA = CDec(PI_dr("D07_TANKA"))
                .TANKA_HIWARI = CDec(PI_dr("D07_TANKA_HIWARI"))
                .KIRIKAE_NISSU = CInt(PI_dr("D07_KIRIKAE_NISSU"))
                .GENTANKA = CDec(PI_dr("D07_GENTANKA"))
                .HAIT_KBN = CStr(PI_dr("D07_HAIT_KBN")).Trim
                .HOSYO_NISSU = CDec(PI_dr("D07_HOSYO_NISSU"))
                .BIKOU = CStr(PI_dr("D07_BIKOU")).Trim
                .SIRSK_CD = CStr(PI_dr("D07_SIRSK_CD")).Trim
                .SET_OYAKO_FL = CInt(PI_dr("D07_SET_OYAKO_FL"))
                .CHECK_MK = CInt(PI_dr("D07_CHECK_MK"))
            End With

            Dim IsExistSeqsk As Boolean

            With PO_OneSyukka.Toksk

                .TOKSK_CD = CStr(PI_dr("TOKSK_CD")).Trim
                .SEQSK_CD = CStr(PI_dr("M32S_SEQSK_CD")).Trim
                .EIG_TNT_CD = CStr(PI_dr("M32T_EIG_TNT_CD")).Trim
                .KNG_HSU_FL = CInt(PI_dr("M32T_KNG_HSU_FL"))
                .TAX_HSU_FL = CInt(PI_dr("M32T_TAX_HSU_FL"))
                .HOSYO_SEIQ_FL = CInt(PI_dr("M32T_HOSYO_SEIQ_FL"))

                With .SimeYmdChkArgs
                    .Initialize()
                    .KAISYU_CD(0) = CStr(PI_dr("M32S_KAISYU_CD_TUDO")).Trim
                    .KAISYU_NM(0) = ""
                    ' The day is normalised to two digits through CInt, so 5 becomes "05" and 25
                    ' stays "25". Calc_PreSimeYmd compares such day strings as text, and that
                    ' comparison only orders correctly when both sides have the same width.
                    .SIME_YMD(1) = CStr(CInt(PI_dr("M32S_SIME_YMD1"))).PadLeft(2, "0"c)
                    .KAISYU_CD(1) = CStr(PI_dr("M32S_KAISYU_CD1")).Trim
                    .KAISYU_NM(1) = ""
                    ' Only one monthly closing day comes from the row. Slots 2 and 3 are filled
                    ' with "00" and empty codes so that they hold defined values rather than
                    ' whatever Initialize left.
                    .SIME_YMD(2) = "00"
                    .KAISYU_CD(2) = ""
                    .KAISYU_NM(2) = ""
                    .SIME_YMD(3) = "00"
                    .KAISYU_CD(3) = ""
                    .KAISYU_NM(3) = ""

                    .KET_MD(0) = CStr(PI_dr("M32S_CHUKET_MD")).Trim
                    .KET_KAISYU_CD(0) = CStr(PI_dr("M32S_CHUKET_KAISYU_CD")).Trim
                    .KET_KAISYU_NM(0) = ""

                    .KET_MD(1) = CStr(PI_dr("M32S_HONKET_MD")).Trim
                    .KET_KAISYU_CD(1) = CStr(PI_dr("M32S_HONKET_KAISYU_CD")).Trim
                    .KET_KAISYU_NM(1) = ""
                End With

                ' KonSimeYmd is the caller's closing date. The two previous closing dates come
                ' already computed in the row's WF34 columns rather than being calculated here.
                .KonSimeYmd = PI_KonSimeYmd
                .PreSimeYmd = CStr(PI_dr("WF34_PreSimeYmd")).Trim
                .PreSimeYmd_with_ChuHonKet = CStr(PI_dr("WF34_PreSimeYmd_with_ChuHonKet")).Trim
                ' One calendar day after PreSimeYmd, written as yyyyMMdd with the invariant
                ' culture so the digits do not depend on the user's regional settings. For
                ' example, 20200229 gives 20200301 and 20191231 gives 20200101.
                .NextDayOfPreSimeYmd = DateAdd(DateInterval.Day, 1, Com06_ToDate(.PreSimeYmd, Com06.DATESTR_TYPE.YMD)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                .NextDayOfPreSimeYmd_with_ChuHonKet = DateAdd(DateInterval.Day, 1, Com06_ToDate(.PreSimeYmd_with_ChuHonKet, Com06.DATESTR_TYPE.YMD)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            End With

            ' The quantity still open at KonSimeYmd is URI_SUR less the total recorded before that
            ' date. For example, URI_SUR 10 with 3 already recorded gives 7; a total larger than
            ' URI_SUR gives a negative value, which is not clamped.
            PO_OneSyukka.HenkSurTotal_Before_KonSimeYmd = CDec(PI_dr("HenkSurTotal_Before_KonSimeYmd"))
            PO_OneSyukka.HenkZanSur_On_KonSimeYmd = PO_OneSyukka.URI_SUR - PO_OneSyukka.HenkSurTotal_Before_KonSimeYmd

            ' These five amounts start at zero. Nothing in this function sets them further.
            PO_OneSyukka.HenkZanSur_On_SetlYmd = 0
            PO_OneSyukka.Sur_On_SetlYmd_Mihen = 0
            PO_OneSyukka.Nissu_On_SetlYmd_Mihen = 0
            PO_OneSyukka.Kin_On_SetlYmd_Mihen = 0
            PO_OneSyukka.Genka_On_SetlYmd_Mihen = 0

            IsExistSeqsk = False
            ' This is a linear search on trimmed SEQSK_CD, so the first row seen for a code
            ' decides which Toksk is stored and later rows with the same code add nothing.
            ' AutoKeizokuProc clears m_SeqskLst at the start of each run and later walks it by
            ' index.
            For IX As Integer = 0 To m_SeqskLst.Count - 1
                If m_SeqskLst.Item(IX).SEQSK_CD.Trim = CStr(PI_dr("M32S_SEQSK_CD")).Trim Then
                    IsExistSeqsk = True
                    Exit For
                End If
            Next
            If IsExistSeqsk = False Then
                ' A Clone of Toksk is stored, not the Toksk field of PO_OneSyukka itself.
                m_SeqskLst.Add(PO_OneSyukka.Toksk.Clone)
            End If

            lc_RtnCode = RTN_OK
        Catch ex As Exception

            Dim msg As String
            Dim currentMethod As System.Diagnostics.StackFrame

            msg = ex.Message
            ' GetFrame(0) of a fresh StackTrace is this method. The message therefore reads:
            ' exception text, a blank line, the reflected type name, then the method name.
            currentMethod = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = msg & vbCrLf & vbCrLf & currentMethod.GetMethod().ReflectedType.ToString() & vbCrLf & currentMethod.GetMethod().Name
        End Try

        Return lc_RtnCode

    End Function


    ''' <summary>
    ''' 前回締め日を求める関数
    ''' </summary>
    ''' <param name="PI_KonSimeYmd">[IN] 今回締め年月日</param>
    ''' <param name="PI_SimeYmd1">[IN] 1次締め日</param>
    ''' <param name="PI_ChuketMD">[IN] (今回締めにおける)中間決算月</param>
    ''' <param name="PI_HonketMD">[IN] (今回締めにおける)本決算月</param>
    ''' <param name="PI_IsIncludeChuHonKet">[IN] TRUE=中決決算月、本決算月を考慮する FALSE=考慮しない</param>
    ''' <param name="PO_PreSimeYmd">[OUT] 前回締め年月日</param>
    ''' <param name="PO_ErrMsg">[OUT] エラー発生時：エラーメッセージ格納</param>
    ''' <returns>0:正常終了、0以外:エラー発生</returns>
    ''' <remarks></remarks>
    Public Function Calc_PreSimeYmd(ByVal PI_KonSimeYmd As String _
                                    , ByRef PI_SimeYmd1 As String _
                                    , ByRef PI_ChuketMD As String _
                                    , ByRef PI_HonketMD As String _
                                    , ByVal PI_IsIncludeChuHonKet As Boolean _
                                    , ByRef PO_PreSimeYmd As String _
                                    , ByRef PO_ErrMsg As String _
                                        ) As Integer

        ' Returns RTN_OK with PO_PreSimeYmd set, or RTN_NG with PO_ErrMsg filled. PO_PreSimeYmd is
        ' eight spaces when the failure happens before any date is assigned.
        Dim lc_RtnCode As Integer = RTN_NG

        Try

            PO_PreSimeYmd = VB.Space(8)

            Dim ChkKonSimeYmd As String
            Dim ChkKonSimeYmd_YM_Slash As String
            Dim ChkKonSimeYmd_Year_with_Slash As String
            Dim ChkKonSimeYmd_Date As String

            ' Every later comparison uses this converted value, except the final window checks,
            ' which compare against PI_KonSimeYmd as passed in.
            ChkKonSimeYmd = Com06_DDto99(PI_KonSimeYmd)

            ' The first seven characters of the slash form later get "/01" appended to make a
            ' month start. The last two are the day compared with PI_SimeYmd1.
            ChkKonSimeYmd_YM_Slash = ToYMDFormat(ChkKonSimeYmd, Com06.FORMAT_DATE_TYPE.SLASH_YMD)
            ChkKonSimeYmd_Year_with_Slash = VB.Left(ChkKonSimeYmd_YM_Slash, 7)
            ChkKonSimeYmd_Date = VB.Right(ChkKonSimeYmd_YM_Slash, 2)

            ' The comparison is on text, so PI_SimeYmd1 must be a two-digit day. A closing day
            ' equal to the current day falls to the Else branch: day "20" with 20200220 gives
            ' 20200120, not 20200220.
            If PI_SimeYmd1 < ChkKonSimeYmd_Date Then
                'ex.)
                'ChkKonSimeYmd = 20200220、PI_SimeYmd1 = 10の場合
                PO_PreSimeYmd = VB.Left(PI_KonSimeYmd, 6) & PI_SimeYmd1
                ' In the same-month case, "202002" & "10" gives 20200210. Every candidate date
                ' passes through Com06_99toDD before it is returned or compared.
                PO_PreSimeYmd = Com06_99toDD(PO_PreSimeYmd)
            Else
                'ex.)
                'ChkKonSimeYmd = 20200220、PI_SimeYmd1 = 25の場合(仮に今回締め年月日の１ヶ月前時点でも１次締め日に存在する年月とする)
                PO_PreSimeYmd = ChkKonSimeYmd_Year_with_Slash & "/01"
                ' Steps back one month from the first of the current month, so day 25 with
                ' 20200220 becomes 20200101 and then 20200125. Starting from day 01 keeps DateAdd
                ' from clamping a day that does not exist in the previous month.
                PO_PreSimeYmd = DateAdd("m", -1, PO_PreSimeYmd).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                PO_PreSimeYmd = VB.Left(PO_PreSimeYmd, 6) & PI_SimeYmd1
                PO_PreSimeYmd = Com06_99toDD(PO_PreSimeYmd)
            End If

            Dim PreChuketSimeYmd As String
            Dim PreHonketSimeYmd As String

            ' When PI_IsIncludeChuHonKet is False, the result is just the date found from the
            ' monthly closing day.
            If PI_IsIncludeChuHonKet Then


                If PI_ChuketMD.Trim <> "" Then
                    ' The month-day is placed in the current year when it comes strictly before
                    ' the current month-day, and otherwise in the previous year. With 20200220,
                    ' "0131" gives 20200131, while "0930" and "0220" give 20190930 and 20190220.
                    If PI_ChuketMD < VB.Right(ChkKonSimeYmd, 4) Then
                        PreChuketSimeYmd = VB.Left(ChkKonSimeYmd, 4) & PI_ChuketMD
                    Else
                        ' The year is decremented as an integer and then concatenated, so 2020 - 1
                        ' & "0930" becomes "20190930".
                        PreChuketSimeYmd = CInt(VB.Left(ChkKonSimeYmd, 4)) - 1 & PI_ChuketMD
                    End If
                    PreChuketSimeYmd = Com06_99toDD(PreChuketSimeYmd)
                Else
                    PreChuketSimeYmd = Space(8)
                End If

                If PI_HonketMD.Trim <> "" Then
                    If PI_HonketMD < VB.Right(ChkKonSimeYmd, 4) Then
                        PreHonketSimeYmd = VB.Left(ChkKonSimeYmd, 4) & PI_HonketMD
                    Else
                        PreHonketSimeYmd = CInt(VB.Left(ChkKonSimeYmd, 4)) - 1 & PI_HonketMD
                    End If
                    PreHonketSimeYmd = Com06_99toDD(PreHonketSimeYmd)
                Else
                    PreHonketSimeYmd = VB.Space(8)
                End If


                ' A Honket date strictly between the cycle-based date and PI_KonSimeYmd takes
                ' precedence. The Chuket date is tried only when Honket is blank or outside that
                ' window, and it is always tested against the cycle-based date, not against
                ' Honket. Example: cycle 20200125, Kon 20200220 and Honket 20200131 give 20200131.
                If PreHonketSimeYmd.Trim <> "" Then
                    If PO_PreSimeYmd < PreHonketSimeYmd AndAlso PreHonketSimeYmd < PI_KonSimeYmd Then
                        PO_PreSimeYmd = PreHonketSimeYmd
                    Else
                        If PreChuketSimeYmd.Trim <> "" Then
                            If PO_PreSimeYmd < PreChuketSimeYmd AndAlso PreChuketSimeYmd < PI_KonSimeYmd Then
                                PO_PreSimeYmd = PreChuketSimeYmd
                            End If
                        End If
                    End If
                Else
                    ' With no Honket month-day configured, only Chuket can move the result later.
                    If PreChuketSimeYmd.Trim <> "" Then
                        If PO_PreSimeYmd < PreChuketSimeYmd AndAlso PreChuketSimeYmd < PI_KonSimeYmd Then
                            PO_PreSimeYmd = PreChuketSimeYmd
                        End If
                    End If
                End If
            End If

            lc_RtnCode = RTN_OK
        Catch ex As Exception

            Dim msg As String
            Dim currentMethod As System.Diagnostics.StackFrame

            msg = ex.Message
            currentMethod = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = msg & vbCrLf & vbCrLf & currentMethod.GetMethod().ReflectedType.ToString() & vbCrLf & currentMethod.GetMethod().Name
        End Try

        Return lc_RtnCode

    End Function


    ''' <summary>
    ''' Returns RTN_OK only after the commit. It returns RTN_CANCEL when the user cancels or
    ''' ReadSyukkaData returns 100, RTN_NODATA or -150 when those come back from a step, and RTN_NG
    ''' otherwise. PO_TrkHdCnt counts the headers inserted by the Add step.
    ''' </summary>
    Public Function AutoKeizokuProc(ByVal PI_OwnerForm As Form _
                                , ByRef PI_Joken As gtypKeizokuJoken _
                                , ByRef PO_TrkHdCnt As Integer _
                                , ByRef PO_ErrMsg As String _
                                , ByRef PO_SaiWrnMsg As String _
                                ) As Integer

        ' This stays RTN_NG for every Exit Try that does not set a more specific code first.
        Dim lc_RtnCode As Integer = RTN_NG

        Dim lc_Ret As Integer

        Dim nowDateStr As String
        ' TransBegin is the only signal the Finally block uses to decide on a rollback. It must
        ' become True right after BeginTrans succeeds and False right after Commit.
        Dim TransBegin As Boolean = False

        Dim frmMsg As FRM_COM09_001 = Nothing


        Dim OneSyukka As gtypSyukkaData = Nothing
        Dim clsTarget_input As CLS_D11_Uri.gtypUriHd = Nothing
        Dim OneUriBd As CLS_D11_Uri.gtypUriBd = Nothing
        Dim AkaHdLstWk As New List(Of CLS_D11_Uri.gtypUriHd)
        Dim clsTarget_Del As CLS_D11_Uri.gtypUriHd = Nothing

        Dim SyukkaDataLst As New List(Of gtypSyukkaData)


        Try

            PO_TrkHdCnt = 0
            PO_ErrMsg = ""
            PO_SaiWrnMsg = ""

            ' These module-level lists are shared with the helper functions, so they are emptied
            ' first to keep a previous run's headers, locks or SEQSK entries out of this one.
            m_UpdHdLst.Clear()
            m_DelHdLst.Clear()
            m_AkaHdLst.Clear()
            m_JyuCnterLst.Clear()
            m_SeqskLst.Clear()

            '自動継続データ作成対象データの出荷データの読込み
            lc_Ret = ReadSyukkaData(PI_OwnerForm _
                                    , PI_Joken _
                                    , SyukkaDataLst _
                                    , PO_ErrMsg _
                                    )
            ' Only results 0 and 15 continue. A cancel (100) returns RTN_CANCEL; any other result
            ' returns RTN_NG with the message set by ReadSyukkaData.
            If lc_Ret = 100 Then lc_RtnCode = RTN_CANCEL : PO_ErrMsg = "処理を中止しました。"
            ' Results 0 and 15 are the only ones that enter this block, which is also the only
            ' path to RTN_OK.
            If lc_Ret = 0 OrElse lc_Ret = 15 Then


                ' ShowProgress's first argument selects a stage from 0 to 3, in the same order as
                ' the four notices listed here: building, Jyu locking, Aka slips, inserting.
                frmMsg = New FRM_COM09_001(PI_OwnerForm _
                                                , True _
                                                , {C_NOTICE_EDIT_URIDATA _
                                                    , C_NOTICE_CHECK_JYU_WARIKOMI _
                                                    , C_NOTICE_CHECK_TOKSK_KESSAN _
                                                    , C_NOTICE_INSERT_URIDATA} _
                                               )

                '得意先決算伝票データ取得・・・・・・枠のみのデータをBEGIN TRAN前に読込み
                m_AkaHdLst.Clear()

                ' This runs before the transaction opens, so a failure here needs no rollback.
                ' Only a negative result stops the run; zero or positive results continue.
                For IX As Integer = 0 To m_SeqskLst.Count - 1
                    lc_Ret = AddToTokskKessanAkaLst(IX _
                                                                , PO_ErrMsg _
                                                                )
                    If lc_Ret < 0 Then
                        PO_ErrMsg = PO_ErrMsg & vbCrLf & "[得意先決算伝票取得]"
                        Exit Try
                    End If
                Next

                frmMsg.ShowProgress(0, 0, SyukkaDataLst.Count)
                ' This loop only reads and builds structures in memory; no database row is written
                ' until BeginTrans. Each shipment registers its JDATA_NO and CNTER pair, gets a
                ' header and one body row, and is queued in m_UpdHdLst.
                For I As Integer = 0 To SyukkaDataLst.Count - 1
                    OneSyukka = SyukkaDataLst.Item(I)

                    'EXCLUSIVEロック中の伝票がなく、かつ、データ更新可能な履歴Noにて
                    'ＳＥＬＥＣＴした受注データヘッダレコードに対して、
                    '売上データ更新を行う(現在得意先未払の受注データ単位で更新)
                    lc_Ret = AddToJyuCnterLst(OneSyukka.JDATA_NO, OneSyukka.JyuHd.CNTER, PO_ErrMsg)
                    If lc_Ret <> RTN_OK Then
                        ' Only RTN_NODATA is passed on; any other failure from AddToJyuCnterLst
                        ' returns RTN_NG.
                        If lc_Ret = RTN_NODATA Then
                            lc_RtnCode = RTN_NODATA
                        End If
                        Exit Try
                    End If

                    lc_Ret = SetUriHdStruct_MiHen(OneSyukka, clsTarget_input, PO_ErrMsg)
                    If lc_Ret <> RTN_OK Then
                        Exit Try
                    End If

                    lc_Ret = SetUriBdStruct_MiHen(OneSyukka, clsTarget_input, OneUriBd, PO_ErrMsg)
                    If lc_Ret <> RTN_OK Then
                        Exit Try
                    End If

                    ' The body row must be attached before UpdateUriStruct, which receives the
                    ' header together with its Bd list.
                    clsTarget_input.Bd.Add(OneUriBd)

                    lc_Ret = UpdateUriStruct(clsTarget_input, PO_ErrMsg)
                    If lc_Ret <> RTN_OK Then
                        Exit Try
                    End If

                    '登録用クラスリストに追加
                    m_UpdHdLst.Add(clsTarget_input)


                    ' OneSyukka was taken out of the list and passed ByRef to the helpers. Writing
                    ' it back keeps the list in step with any change they made.
                    SyukkaDataLst.Item(I) = OneSyukka

                    frmMsg.ShowProgress(0, I + 1, SyukkaDataLst.Count)
                    ' DoEvents lets the progress dialog repaint and register a Cancel click.
                    ' Cancelling at this point leaves the database untouched.
                    System.Windows.Forms.Application.DoEvents()
                    If frmMsg.CancelClicked Then
                        lc_RtnCode = RTN_CANCEL
                        PO_ErrMsg = "処理を中止しました。"
                        Exit Try
                    End If
                Next

                '登録データ格納
                nowDateStr = gcnnMain.GetSvrTime(False)

                '登録処理を行う
                lc_Ret = gcnnMain.BeginTrans()
                ' A nonzero result means the transaction did not open. TransBegin stays False, so
                ' no rollback is attempted.
                If lc_Ret <> 0 Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Exit Try
                End If
                ' From here on, every Exit Try, cancel or exception leads to the rollback in
                ' Finally.
                TransBegin = True


                '受注データロック処理
                frmMsg.ShowProgress(1, 0, m_JyuCnterLst.Count)
                For IX As Integer = 0 To m_JyuCnterLst.Count - 1

                    ' Each Jyu header is locked with the CNTER recorded while reading. -150 and
                    ' RTN_NODATA are returned unchanged so the caller can tell them apart from a
                    ' general RTN_NG failure.
                    lc_Ret = m_clsUri.Lock_D06_JYU_HD(gstrKaiCd, m_JyuCnterLst.Item(IX).JDATA_NO, PO_ErrMsg, m_JyuCnterLst.Item(IX).CNTER)
                    If lc_Ret = -150 OrElse lc_Ret = RTN_NODATA Then
                        lc_RtnCode = lc_Ret
                        Exit Try
                    ElseIf lc_Ret <> RTN_OK Then
                        Exit Try
                    End If

                    ' The update runs in the same transaction as the lock, so a later failure
                    ' rolls it back together with the lock.
                    lc_Ret = m_clsUri.Update_D06_JYU_HD(gstrKaiCd, m_JyuCnterLst.Item(IX).JDATA_NO, PO_ErrMsg)
                    If lc_Ret <> RTN_OK Then
                        Exit Try
                    End If
                    frmMsg.ShowProgress(1, IX + 1, m_JyuCnterLst.Count)
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling inside the transaction discards every lock and update done so far
                    ' through the rollback in Finally.
                    If frmMsg.CancelClicked Then
                        lc_RtnCode = RTN_CANCEL
                        PO_ErrMsg = "処理を中止しました。"
                        Exit Try
                    End If
                Next


                '前回締め日付におけるゼロ基準の仮データ、一律仮登録データ、
                '売上がマイナスになる上の仮登録データを取り消すための
                '得意先決算・赤伝データ(売上数量マイナス)を作成しておく
                frmMsg.ShowProgress(2, 0, m_AkaHdLst.Count)
                ' All m_AkaHdLst slips are inserted before any header in m_UpdHdLst. The same
                ' nowDateStr server time is passed to every insert of this run.
                For IX As Integer = 0 To m_AkaHdLst.Count - 1
                    clsTarget_Del = m_AkaHdLst.Item(IX)

                    lc_Ret = m_clsUri.InsertOneDenpyo(clsTarget_Del _
                                                , nowDateStr _
                                                , False _
                                                , PO_ErrMsg _
                                                , PO_SaiWrnMsg _
                                                , False _
                                                , False _
                                                , 0D _
                                                , True _
                                                )
                    If lc_Ret = -150 OrElse lc_Ret = RTN_NODATA Then
                        lc_RtnCode = lc_Ret
                        Exit Try
                    ElseIf lc_Ret <> RTN_OK Then
                        ' Only failures other than -150 and RTN_NODATA get this suffix, which
                        ' marks the Aka step in the message.
                        PO_ErrMsg = PO_ErrMsg & vbCrLf & "（得意先決算伝票の赤伝作成）"
                        Exit Try
                    End If

                    frmMsg.ShowProgress(2, IX + 1, m_AkaHdLst.Count)
                    System.Windows.Forms.Application.DoEvents()
                    If frmMsg.CancelClicked Then
                        lc_RtnCode = RTN_CANCEL
                        PO_ErrMsg = "処理を中止しました。"
                        Exit Try
                    End If
                Next


                '-----------------------------------------------------
                '追加指示の売上データを1伝票単位に登録する。
                frmMsg.ShowProgress(3, 0, m_UpdHdLst.Count)
                For IX As Integer = 0 To m_UpdHdLst.Count - 1
                    clsTarget_input = m_UpdHdLst.Item(IX)

                    ' Headers whose KousinSiji is not Add stay in m_UpdHdLst but are neither
                    ' inserted nor counted in PO_TrkHdCnt.
                    If clsTarget_input.KousinSiji = CLS_D11_Uri.enmKouSiji.Add Then

                        lc_Ret = m_clsUri.InsertOneDenpyo(clsTarget_input _
                                                    , nowDateStr _
                                                    , False _
                                                    , PO_ErrMsg _
                                                    , PO_SaiWrnMsg _
                                                    , False _
                                                    , False _
                                                    , 0D _
                                                    , True _
                                                    )
                        If lc_Ret = -150 OrElse lc_Ret = RTN_NODATA Then
                            lc_RtnCode = lc_Ret
                            Exit Try
                        ElseIf lc_Ret <> RTN_OK Then
                            Exit Try
                        End If

                        PO_TrkHdCnt = PO_TrkHdCnt + 1

                    End If
                    ' InsertOneDenpyo receives the header ByRef, and the possibly changed value is
                    ' stored back into the list.
                    m_UpdHdLst.Item(IX) = clsTarget_input
                    frmMsg.ShowProgress(3, IX + 1, m_UpdHdLst.Count)
                    System.Windows.Forms.Application.DoEvents()
                    If frmMsg.CancelClicked Then
                        lc_RtnCode = RTN_CANCEL
                        PO_ErrMsg = "処理を中止しました。"
                        Exit Try
                    End If
                Next

                ' Commit is reached only after all three write loops finish without an error or a
                ' cancel.
                gcnnMain.Commit()
                ' Clearing the flag right after Commit keeps Finally from rolling back a committed
                ' transaction.
                TransBegin = False

                lc_RtnCode = RTN_OK
            End If

        Catch ex As Exception

            Dim msg As String
            Dim currentMethod As System.Diagnostics.StackFrame

            msg = ex.Message
            currentMethod = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = msg & vbCrLf & vbCrLf & currentMethod.GetMethod().ReflectedType.ToString() & vbCrLf & currentMethod.GetMethod().Name


        Finally
            ' This covers every exit between BeginTrans and Commit, including cancels, error codes
            ' and exceptions caught above.
            If TransBegin Then
                gcnnMain.RollBack()
                TransBegin = False
            End If

            Try
                ' The dialog is closed whatever the outcome. An exception raised while closing is
                ' swallowed so it cannot replace the return code.
                If frmMsg IsNot Nothing Then
                    frmMsg.Close()
                    frmMsg = Nothing
                End If
            Catch ex As Exception
                'WindowsタスクバーにPreviewの表示が残る為。
            End Try
        End Try

        ' On a failure, PO_ErrMsg holds the message set by the step that failed, or by the Catch.
        Return lc_RtnCode
    End Function

End Module
