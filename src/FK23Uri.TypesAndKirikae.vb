' Defines the value structures that carry order header and detail, customer, shipment and
' billed-total data for the module, and provides the day-count and date helpers used when pricing
' a rental line by the day or by the month. Dates throughout are 8-character yyyyMMdd strings, so
' plain string comparison orders them correctly. Off-day lists arrive as one space-separated
' string and are split with Com06_StrToList. SetNissuTanka_Kirikae_Tudo first calls
' Calc_OutouYmd_addOffYmd and Calc_KirikaeYmd_addOffYmd to fill the line's pushed-back dates, then
' chooses daily or monthly pricing. AllOffYmd_Upd_KonOffYmd rebuilds the stored off-day list when
' a period's off days are re-entered.
Option Explicit On
Imports System.Data.SqlClient
Partial Public Module FK23Uri

    Public Structure gtypJyuHd
        Dim TOKSK_NM1 As String
        Dim TOKSK_NM2 As String
        Dim GENBA_NM1 As String
        Dim GENBA_NM2 As String
        Dim TELNO As String
        Dim HAIT_TIME As String
        Dim TOKSK_TNO As String
        Dim GOTANTOU As String
        Dim GENKAKE_FL As FKDef.genmGenKakeFl
        Dim SIME_TYPE As FKDef.genmSimeType
        Dim TAX_PROC_FL As FKDef.genmTaxProcFl
        Dim TAN_CD As String
        Dim BUKA_CD As String
        Dim JIGYOU_CD As String
        Dim KENMEI As String
        Dim TEKI_CD As String
        Dim TEKI_NM As String
        Dim MEMO As String
        Dim HOSYO_FROM_FL As FKDef.genmHosyoFromFl

        'D310_JIZEN_URI_HEADにはない項目
        Dim CNTER As Integer

        ''' <summary>
        ''' Resets every field to empty or a fixed default, because a newly declared structure
        ''' leaves its String fields as Nothing.
        ''' </summary>
        Public Sub Initialize()
            TOKSK_NM1 = ""
            TOKSK_NM2 = ""
            GENBA_NM1 = ""
            GENBA_NM2 = ""
            TELNO = ""
            HAIT_TIME = ""
            TOKSK_TNO = ""
            GOTANTOU = ""
            GENKAKE_FL = FKDef.genmGenKakeFl.Kake
            SIME_TYPE = FKDef.genmSimeType.Tuki
            TAX_PROC_FL = FKDef.genmTaxProcFl.SeiqSoto
            TAN_CD = ""
            BUKA_CD = ""
            JIGYOU_CD = ""
            KENMEI = ""
            TEKI_CD = ""
            TEKI_NM = ""
            MEMO = ""
            HOSYO_FROM_FL = FKDef.genmHosyoFromFl.Haitatu_Bi

            ' CNTER starts at -1, not 0, so a header that was never given a counter can be told
            ' apart from one holding a real value.
            CNTER = -1
        End Sub
    End Structure

    Public Structure gtypJyuBd
        Dim LINE_NO As Integer
        Dim DENKU_CD As String
        Dim KAZEI_CD As String
        Dim TANI_NM As String
        Dim TANKA As Decimal
        Dim TANKA_HIWARI As Decimal
        Dim KIRIKAE_NISSU As Integer
        Dim GENTANKA As Decimal
        Dim HAIT_KBN As String
        Dim HOSYO_NISSU As Decimal
        Dim BIKOU As String
        Dim SIRSK_CD As String  '登録中仕入先コード(Create by 倉庫Ｍ）
        Dim SET_OYAKO_FL As FKDef.genmSetOyakoFl
        Dim CHECK_MK As Integer

        Public Sub Initialize()
            LINE_NO = 0
            DENKU_CD = ""
            KAZEI_CD = ""
            TANI_NM = ""
            TANKA = 0
            TANKA_HIWARI = 0
            KIRIKAE_NISSU = 0
            GENTANKA = 0
            HAIT_KBN = ""
            HOSYO_NISSU = 0
            BIKOU = ""
            SIRSK_CD = ""
            SET_OYAKO_FL = FKDef.genmSetOyakoFl.Nasi
            CHECK_MK = 0
        End Sub
    End Structure

    Public Structure gtypKeizokuJoken
        Dim SIME_YMD As String
        Dim SEQSK_CD_List As List(Of String)
        Dim SEQSK_CD_csv As String

        Public Sub Initialize()
            SIME_YMD = ""
            ' A new list is created here; until Initialize is called, SEQSK_CD_List is Nothing
            ' because the structure's default leaves reference fields unset.
            SEQSK_CD_List = New List(Of String)
            SEQSK_CD_csv = ""
        End Sub
    End Structure

    Public Structure gtypToksk
        Dim TOKSK_CD As String
        Dim SEQSK_CD As String
        Dim EIG_TNT_CD As String
        Dim KNG_HSU_FL As FKDef.genmKngHsuFl '四捨五入区分追加
        Dim TAX_HSU_FL As FKDef.genmTaxHsuFl '消費税端数区分追加
        Dim HOSYO_SEIQ_FL As FKDef.genmHosyoSeiqFl
        Dim SimeYmdChkArgs As FK01.gtypSimeYmdChkArgs
        Dim KonSimeYmd As String
        Dim PreSimeYmd As String
        Dim PreSimeYmd_with_ChuHonKet As String
        Dim NextDayOfPreSimeYmd As String
        Dim NextDayOfPreSimeYmd_with_ChuHonKet As String

        ''' <summary>
        ''' Returns a shallow copy through MemberwiseClone, so every member is copied the same way
        ''' as in plain structure assignment.
        ''' </summary>
        Public Function Clone() As gtypToksk
            Return CType(Me.MemberwiseClone(), gtypToksk)
        End Function

        Public Sub Initialize()
            TOKSK_CD = ""
            SEQSK_CD = ""
            EIG_TNT_CD = ""
            KNG_HSU_FL = FKDef.genmKngHsuFl.Down
            TAX_HSU_FL = FKDef.genmTaxHsuFl.Down
            HOSYO_SEIQ_FL = FKDef.genmHosyoSeiqFl.Nyu
            ' Nested structures must be reset through their own Initialize; setting the outer
            ' fields alone would leave SimeYmdChkArgs in its default state.
            SimeYmdChkArgs.Initialize()
            KonSimeYmd = ""
            PreSimeYmd = ""
            PreSimeYmd_with_ChuHonKet = ""
            NextDayOfPreSimeYmd = ""
            NextDayOfPreSimeYmd_with_ChuHonKet = ""
        End Sub
    End Structure

    Public Structure gtypSyukkaData
        Dim KAISYA_CD As String
        Dim SYUKKA_DATA_NO As Integer
        Dim JDATA_NO As Integer
        Dim JYU_NO As String
        Dim JMEI_SEQ As Integer
        Dim URI_DATA_NO As Integer
        Dim MEI_SEQ As Integer
        Dim URI_SUR As Decimal
        Dim URI_KIN As Decimal
        Dim START_YMD As String
        Dim HAIT_YMD As String
        Dim TOKSK_CD As String
        Dim GENBA_CD As String
        Dim SOUKO_CD As String
        Dim HIN_CD As String
        Dim HIN_NM1 As String

        Dim KIKAKU As String
        Dim HIN_SYU_CD As String
        Dim HIN_SYU_BNR As FKDef.genmHinSyuBnr

        Dim OFF_YMD As String
        Dim SOKUDEN_MARK As Decimal
        Dim DEN_FL As Integer
        Dim M52_KAZEI_URICD_HOSYO As String
        Dim M52_HOSYO_TYPE_FL As FKDef.genmHosyoTypeFl
        Dim M52_HOSYO_RITU As Integer
        Dim M52_HGEN_TNK_NUKI As Decimal '保険料原単価抜き
        Dim M52_HGEN_TNK_NUKI_HI As Decimal '保険料原単価抜き_日割
        Dim M52_HGEN_TNK_NUKI_TUKI As Decimal '保険料原単価抜き_月単価
        Dim M52_HURI_TNK_NUKI_KIHON As Decimal

        Dim D09_KIKAKU_MAE As String

        '受注 (D01_JYU_HED) の情報
        Dim JyuHd As gtypJyuHd

        '受注明細 (D02_DETAIL)の情報
        Dim JyuBd As gtypJyuBd

        Dim Toksk As gtypToksk

        Dim HenkSurTotal_Before_KonSimeYmd As Decimal
        Dim HenkZanSur_On_KonSimeYmd As Decimal
        Dim HenkZanSur_On_PreSimeYmd As Decimal
        Dim HenkZanSur_On_SetlYmd As Decimal
        Dim Sur_On_SetlYmd_Mihen As Decimal
        Dim Nissu_On_SetlYmd_Mihen As Decimal
        Dim Kin_On_SetlYmd_Mihen As Decimal
        Dim Genka_On_SetlYmd_Mihen As Decimal

        Public Sub Initialize()
            KAISYA_CD = ""
            SYUKKA_DATA_NO = 0
            JDATA_NO = 0
            JYU_NO = ""
            JMEI_SEQ = 0
            URI_DATA_NO = 0
            MEI_SEQ = 0
            URI_SUR = 0
            URI_KIN = 0
            START_YMD = ""
            HAIT_YMD = ""
            TOKSK_CD = ""
            GENBA_CD = ""
            SOUKO_CD = ""
            HIN_CD = ""
            HIN_NM1 = ""
            KIKAKU = ""
            HIN_SYU_CD = ""
            HIN_SYU_BNR = FKDef.genmHinSyuBnr.Hanbai

            OFF_YMD = ""
            SOKUDEN_MARK = 0
            DEN_FL = 0
            M52_KAZEI_URICD_HOSYO = ""
            M52_HOSYO_TYPE_FL = FKDef.genmHosyoTypeFl.TeiRitu
            M52_HOSYO_RITU = 0
            M52_HGEN_TNK_NUKI = 0
            M52_HGEN_TNK_NUKI_HI = 0
            M52_HGEN_TNK_NUKI_TUKI = 0
            M52_HURI_TNK_NUKI_KIHON = 0
            D09_KIKAKU_MAE = ""
            ' The nested header, detail and customer structures are fields of this structure, so
            ' these calls reset them in place rather than working on copies.
            JyuHd.Initialize()
            JyuBd.Initialize()
            Toksk.Initialize()

            HenkSurTotal_Before_KonSimeYmd = 0
            HenkZanSur_On_KonSimeYmd = 0
            HenkZanSur_On_PreSimeYmd = 0
            HenkZanSur_On_SetlYmd = 0
            Sur_On_SetlYmd_Mihen = 0
            Nissu_On_SetlYmd_Mihen = 0
            Kin_On_SetlYmd_Mihen = 0
            Genka_On_SetlYmd_Mihen = 0
        End Sub
    End Structure

    Public Structure gtypSeiqZumiInfo
        Dim First_SimeYmd As String
        Dim Last_SimeYmd As String
        Dim DenpyoCnt As Integer
        Dim Total_Tukisu As Decimal
        Dim Total_Nissu As Decimal
        Dim Top_Tanka As Decimal
        Dim Top_GenTanka As Decimal
        Dim Total_Kin As Decimal
        Dim Total_Genka As Decimal
        Dim Total_HosyoKin As Decimal
        Dim Total_HosyoGenka As Decimal

        Public Sub Initialize()
            First_SimeYmd = ""
            Last_SimeYmd = ""
            DenpyoCnt = 0
            Total_Tukisu = 0
            Total_Nissu = 0
            Top_Tanka = 0
            Top_GenTanka = 0
            Total_Kin = 0
            Total_Genka = 0
            Total_HosyoKin = 0
            Total_HosyoGenka = 0
        End Sub
    End Structure

    Private Enum enmStepNo
        CalcSimeYmd
        ReadUriData
        EditUriData
        CheckJyuWarikomi
        KessanAkaUriData
        InsertUriData
    End Enum

    Private Structure typBdTotal
        Dim LineCnt As Integer
        Dim KIN As Decimal
        Dim ZEIOFF As Decimal
        Dim ZEI As Decimal
        Public Sub Initialize()
            LineCnt = 0
            KIN = 0
            ZEIOFF = 0
            ZEI = 0
        End Sub
    End Structure

    Private Structure typJyuCnter
        Dim JDATA_NO As Integer
        Dim CNTER As Integer
    End Structure

    Private Structure typTaxLine
        Dim MeiSeq As Integer
        Dim LineZei As Decimal
        Dim IkkatuZei As Decimal

        Public Sub Initialize()
            MeiSeq = 0
            LineZei = 0
            IkkatuZei = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Returns 0 on success and -255 on an exception, with PO_ErrMsg set. The line gets monthly
    ''' pricing only when the usable days cover the switch-over days plus every off day; otherwise
    ''' it is priced by the day.
    ''' </summary>
    Public Function SetNissuTanka_Kirikae_Tudo(ByVal PI_StartYmd As String _
                    , PI_KikanTo As String _
                    , ByRef PI_KikanOffYmdStr As String _
                    , ByVal PI_HosyoSeiqFl As FKDef.genmHosyoSeiqFl _
                    , ByVal PI_JyuKirikaeNissu As Integer _
                    , ByVal PI_HosyoNissu As Decimal _
                    , ByVal PI_TankaTuki As Decimal _
                    , ByVal PI_TankaHi As Decimal _
                    , ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd _
                    , ByRef PO_ErrMsg As String) As Integer

        SetNissuTanka_Kirikae_Tudo = -255
        Try
            PO_ErrMsg = ""

            ' The count of this list is used as the number of off days inside the period, both in
            ' the threshold below and in the daily day count.
            Dim KikanOffYmdList As List(Of String) = Com06_StrToList(PI_KikanOffYmdStr, " ")

            ' Both pushed-back dates are stored on the line in every case, even when it ends up
            ' priced by the day.
            PO_UriBd.OutouYmd_addOffYmd = Calc_OutouYmd_addOffYmd(PI_KikanOffYmdStr, PI_StartYmd)
            PO_UriBd.KirikaeYmd_addOffYmd = Calc_KirikaeYmd_addOffYmd(PI_KikanOffYmdStr, PI_StartYmd, PI_JyuKirikaeNissu)

            Dim NobeNissu As Decimal = 0
            FK21.CalcNobeNissu(PI_StartYmd, PI_KikanTo, NobeNissu, 0, 0)

            ' A valid guarantee setting can only raise the usable days to PI_HosyoNissu, never
            ' lower them below the elapsed days.
            Dim UsableNissu As Decimal = NobeNissu
            If PI_HosyoSeiqFl <> FKDef.genmHosyoSeiqFl.inValid Then
                If PI_HosyoNissu > 0 AndAlso
                    PI_HosyoNissu > NobeNissu Then
                    UsableNissu = PI_HosyoNissu
                End If
            End If
            ' Example: 20 switch-over days and 2 off days give a threshold of 22; if usable days
            ' are 15, the line is daily-priced with NISSU = 15 - 2 = 13.
            If UsableNissu < PI_JyuKirikaeNissu + KikanOffYmdList.Count Then
                PO_UriBd.TUKITANKA_KOTEI_FL = 0
                PO_UriBd.TANKA = PI_TankaHi
                PO_UriBd.TUKISU = 0
                PO_UriBd.NISSU = UsableNissu - KikanOffYmdList.Count
            Else
                PO_UriBd.TUKITANKA_KOTEI_FL = 1
                PO_UriBd.TANKA = PI_TankaTuki
                ' If the period ends on or before the pushed-back monthly date, the charge is
                ' exactly one month with no extra days.
                If PI_KikanTo <= PO_UriBd.OutouYmd_addOffYmd Then
                    PO_UriBd.TUKISU = 1
                    PO_UriBd.NISSU = 0
                ElseIf PO_UriBd.OutouYmd_addOffYmd < PI_KikanTo Then
                    Dim KonNobeNissu As Decimal = 0
                    ' The extra days are counted from the monthly date to the period end, and off
                    ' days inside that span are subtracted below.
                    FK21.CalcNobeNissu(PO_UriBd.OutouYmd_addOffYmd, PI_KikanTo, KonNobeNissu, 0, 0)

                    PO_UriBd.TUKISU = 1
                    Dim KonNisuu As Integer = 0
                    ' Only off days strictly after the monthly date and up to the period end are
                    ' subtracted, which matches the span measured above.
                    For i As Integer = 0 To KikanOffYmdList.Count - 1
                        If PO_UriBd.OutouYmd_addOffYmd < KikanOffYmdList(i) AndAlso
                            KikanOffYmdList(i) <= PI_KikanTo Then
                            KonNisuu += 1
                        End If
                    Next
                    ' Example: if KonNobeNissu is 10 and two off days fall in the span, NISSU = 10
                    ' - 1 - 2 = 7 extra days on top of one month.
                    PO_UriBd.NISSU = KonNobeNissu - 1 - KonNisuu
                End If
            End If

            ' Success is set only after all the fields are filled, so any exception leaves the
            ' -255 result.
            SetNissuTanka_Kirikae_Tudo = 0
        Catch ex As Exception
            ' The message records the exception text plus the type and name of this method, taken
            ' from the current stack frame.
            Dim st As New StackFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf &
                                    st.GetMethod.Name
        End Try
    End Function

    ''' <summary>
    ''' Returns a new sorted list; the input string and PI_KikanOffYmdList are not changed.
    ''' </summary>
    Public Function AllOffYmd_Upd_KonOffYmd(ByVal PI_AllOffYmd As String _
                                    , PI_KikanFrom As String _
                                    , PI_KikanTo As String _
                                    , ByRef PI_KikanOffYmdList As List(Of String)) As List(Of String)

        '前回までのOFF日一覧(AllOffYmd)から、期間(KikanFrom～KikanTo)内の日付を一旦削除する
        Dim AllOffYmdList As List(Of String) = Com06_StrToList(PI_AllOffYmd, " ")
        ' The loop runs backward so that RemoveAt does not shift the indexes of entries still to
        ' be checked.
        For i As Integer = AllOffYmdList.Count - 1 To 0 Step -1
            If PI_KikanFrom <= AllOffYmdList(i) AndAlso
                AllOffYmdList(i) <= PI_KikanTo Then
                AllOffYmdList.RemoveAt(i)
            End If
        Next

        '(削除後の)前回までのOFF日一覧(AllOffYmdList)にいま手入力したOFF日一覧を追加
        For i As Integer = 0 To PI_KikanOffYmdList.Count - 1

            ' Entered dates are added without a duplicate check, so an entered date outside the
            ' period that is already in the stored list will appear twice.
            AllOffYmdList.Add(PI_KikanOffYmdList(i))
        Next
        ' Example: stored "20240103 20240110 20240201", period 20240101 to 20240131, entered
        ' [20240115] gives [20240115, 20240201].
        AllOffYmdList.Sort()

        Return AllOffYmdList
    End Function

    ''' <summary>
    ''' (前回までのOFFYmdListから、)期間開始日に振替納品するYmdを返す
    ''' </summary>
    Public Function Calc_KirikaeYmd_addOffYmd(ByVal PI_AllOffYmd As String _
                                        , ByVal PI_StartYmd As String _
                                        , ByVal PI_JyuKirikaeNissu As Integer) As String

        Dim OffYmdList As List(Of String)
        OffYmdList = Com06_StrToList(PI_AllOffYmd, " ")
        OffYmdList.Sort()
        ' The list is sorted before trimming because the loop below relies on ascending order to
        ' stop early.
        FK21.Trim_OffYmdLst_OutRange(OffYmdList, PI_StartYmd, "29991231")

        Dim KirikaeYmd As DateTime = Com06_ToDate(PI_StartYmd, Com06.DATESTR_TYPE.YMD)
        ' The switch-over date starts on the last of the switch-over days, counting the start date
        ' as day one; a count of 0 gives the day before the start.
        KirikaeYmd = KirikaeYmd.AddDays(PI_JyuKirikaeNissu - 1)
        For i As Integer = 0 To OffYmdList.Count - 1
            ' Each off day on or before the current candidate pushes the candidate one day later,
            ' and the first off day after it ends the search.
            If OffYmdList(i) > KirikaeYmd.ToString("yyyyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo) Then
                Exit For
            End If
            ' Example: start 20240101 with 3 days gives 20240103; off days 20240102 and 20240104
            ' move it to 20240104 and then to 20240105.
            KirikaeYmd = KirikaeYmd.AddDays(1)
        Next
        Return KirikaeYmd.ToString("yyyyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo)
    End Function

    ''' <summary>
    ''' (前回までのOFFYmdListから、)期間開始日にに納品書を発行するYmdを返す
    ''' ※当日営業日なら、当日のYmdを返す
    ''' </summary>
    Public Function Calc_OutouYmd_addOffYmd(ByVal PI_AllOffYmd As String _
                                        , ByVal PI_StartYmd As String) As String

        Dim OffYmdList As List(Of String)
        OffYmdList = Com06_StrToList(PI_AllOffYmd, " ")
        OffYmdList.Sort()
        ' Trimming uses the start date, not the base date below, so off days between the start and
        ' the base date also push the result later.
        FK21.Trim_OffYmdLst_OutRange(OffYmdList, PI_StartYmd, "29991231")

        ' The base date comes from Com06_CorrespondingDay(PI_StartYmd, 1) and is then moved
        ' forward one day for each off day that falls on or before it.
        Dim OutouYmd As DateTime = Com06_ToDate(Com06_CorrespondingDay(PI_StartYmd, 1), Com06.DATESTR_TYPE.YMD)
        ' Because the list is sorted, an off day that falls on the newly shifted date is caught on
        ' the next pass and shifts the date again.
        For i As Integer = 0 To OffYmdList.Count - 1
            If OffYmdList(i) > OutouYmd.ToString("yyyyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo) Then
                Exit For
            End If
            OutouYmd = OutouYmd.AddDays(1)

        Next
        Return OutouYmd.ToString("yyyyMMdd", Globalization.DateTimeFormatInfo.InvariantInfo)
    End Function

End Module
