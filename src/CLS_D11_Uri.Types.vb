' Declares the data shapes that CLS_D11_Uri works with: a header structure, gtypUriHd, that owns a
' list of gtypUriBd rows through Bd, plus search criteria, a record with an array of extra lines,
' two private helper records, and enums for per-record actions and modes. None of the structures
' declares a constructor, so each exposes Initialize to create its lists and arrays and set
' starting values, and callers must run it before using them. Copying a header or row by
' assignment copies only references to its lists, so gtypUriHd.Clone rebuilds the row list for
' both the source and the copy.
Imports MiteRio.FKDef
Imports System.Windows.Forms
Imports System.Data.SqlClient

Partial Public Class CLS_D11_Uri

    ''' <summary>
    '''   処理のとき、修正、削除などの区別
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enmKouSiji
        ''' <summary>
        ''' Skip is 0, the default of any enum field, so a KousinSiji field in a structure that
        ''' never ran Initialize still reads as Skip. Del is the only negative value, so a test for
        ''' less than zero picks out deletions alone.
        ''' </summary>
        Del = -1        '削除
        Skip = 0        '変化なし
        Add = 1         '追加
        Upd = 2         '修正
    End Enum

    ''' <summary>
    ''' None is 3, not 0, so an unset field of this type, or a zero cast to it, means
    ''' CheckAndUpdate. A caller that wants None must pass it explicitly.
    ''' </summary>
    Public Enum enmCnterCheck
        CheckAndUpdate = 0
        CheckOnly = 1
        UpdateOnly = 2
        None = 3
    End Enum

    ''' <summary>
    ''' None and Not_ReMake share the value 0, so they compare equal, and ToString on a 0 value may
    ''' give either name. Only DeleteOnly (1) and ReMake (2) are distinct non-zero modes.
    ''' </summary>
    Public Enum enmAutoMakeKaisyuYotei
        None = 0
        DeleteOnly = 1
        ReMake = 2
        Not_ReMake = 0
    End Enum

    ''' <summary>
    ''' Private, so usable only inside CLS_D11_Uri. It pairs one number and a counter with a list of
    ''' sequence numbers.
    ''' </summary>
    Private Structure typJyuUpd
        Dim JDATA_NO As Integer
        Dim CNTER As Integer
        ''' <summary>
        ''' Nothing until Initialize runs, because a structure's reference fields start empty, so
        ''' call Initialize before adding sequence numbers.
        ''' </summary>
        Dim JMEI_SEQ As List(Of Integer)
        Public Sub Initialize()
            JDATA_NO = 0
            ' CNTER starts at -1 rather than 0, so an untouched record can be told apart from one
            ' holding a counter of 0.
            CNTER = -1
            JMEI_SEQ = New List(Of Integer)
            JMEI_SEQ.Clear()
        End Sub
    End Structure

    ''' <summary>
    ''' Private record holding two codes, a data number, two text fields, a type flag and two
    ''' decimal amounts. Initialize blanks the strings, zeroes the amounts and sets the flag to
    ''' Nasi.
    ''' </summary>
    Private Structure typKaisyuYotei
        Dim KAISYA_CD As String
        Dim SEQSK_CD As String
        Dim DATA_NO As Integer
        Dim SIME_YMD As String
        Dim KAISYU_YMD As String
        Dim KAISYU_SYU_FL As genmKaisyuSyuFl
        Dim KAISYU_KIN As Decimal
        Dim SEIQ_ZAN As Decimal
        Public Sub Initialize()
            KAISYA_CD = ""
            SEQSK_CD = ""
            DATA_NO = 0
            SIME_YMD = ""
            KAISYU_YMD = ""
            KAISYU_SYU_FL = genmKaisyuSyuFl.Nasi
            KAISYU_KIN = 0
            SEIQ_ZAN = 0
        End Sub
    End Structure

    ''' <summary>
    ''' One row of the Bd list held by gtypUriHd. Besides the upper-case columns, it carries fields
    ''' with Jyu, Syukka, Hin_ and GenTnk_ prefixes, *_RM name fields, and the two nested gtypUriBd2
    ''' values KihonLine and HosyoLine, and Initialize resets all of them.
    ''' </summary>
    Public Structure gtypUriBd
        Dim DelChk As Boolean
        Dim MEI_SEQ As Integer
        Dim LINE_NO As Integer
        Dim DENKU_CD As String
        Dim JDATA_NO As Integer
        Dim JYU_NO As String
        Dim CNTER_Jyu As Integer
        Dim JMEI_SEQ As Integer
        Dim JLINE_NO As Integer
        Dim SYUKKA_DATA_NO As Integer
        Dim HENK_YMD As String
        Dim HENK_DATA_NO As Integer
        Dim KEIZOKU_FL As Integer
        Dim RENTAL_FL As Integer
        Dim RENT_MEIS_TYPE As genmRentMeisType
        Dim TUKITANKA_KOTEI_FL As Integer
        Dim SOUKO_CD As String
        Dim HIN_CD As String
        Dim HIN_NM1 As String
        Dim KIKAKU As String
        Dim HIN_SYU_CD As String
        Dim KAZEI_CD As String
        Dim ZEIRIT As Integer
        Dim SUR As Decimal
        Dim TANI_NM As String
        Dim TUKISU As Decimal
        Dim NISSU As Decimal
        Dim OFF_YMD As String
        ''' <summary>
        ''' A reference-type list: plain assignment of the structure and Clone both copy only the
        ''' reference, so two rows can end up sharing one list.
        ''' </summary>
        Dim OFF_YMD_Lst As List(Of String)
        Dim NISSU_HOSYO_NASI As Decimal
        Dim TANKA As Decimal
        Dim KIN As Decimal
        Dim ZEIOFF As Decimal
        Dim ZEI As Decimal
        Dim IKKATUZEI As Decimal
        Dim GENTANKA As Decimal
        Dim GENKA As Decimal
        Dim GEN_ZEIOFF As Decimal
        Dim GEN_ZEI As Decimal
        Dim HAIT_KBN As String
        Dim KIKAN_FROM As String
        Dim KIKAN_TO As String
        Dim BIKOU As String
        Dim ODOMETER_START As Integer
        Dim ODOMETER_END As Integer
        Dim SIRSK_CD As String
        Dim SIR_DATA_NO As Integer
        Dim SET_OYAKO_FL As genmSetOyakoFl
        Dim CHECK_MK As Integer
        Dim TRK_YMD As String
        Dim MNT_YMD As String
        Dim CHG_YMD As String
        Dim INPMAN As String
        Dim CNTER As Integer
        Dim JyuHinSyuCd As String
        Dim JyuSur As Decimal
        Dim JyuTanka As Decimal
        Dim JyuTankaHiwari As Decimal
        Dim JyuKirikaeNissu As Integer
        Dim JyuKin As Decimal
        Dim JyuGentanka As Decimal
        Dim JyuGenka As Decimal
        Dim JyuStartYmd As String
        Dim JyuHenkKbn As String
        Dim JyuTukisu As Decimal
        Dim JyuNissu As Decimal
        Dim JyuHosyoNissu As Decimal
        Dim JyuBikou As String
        Dim SYUKKA_FL As genmSyukkaFl
        Dim SyukkaCnt_Other As Integer
        Dim SyukkaSur_Other As Decimal
        Dim SyukkaKin_Other As Decimal
        Dim Syukka_OFF_YMD As String
        ''' <summary>
        ''' Per-row action, kept separately from the header's own KousinSiji.
        ''' </summary>
        Dim KousinSiji As enmKouSiji
        Dim KihonLine As gtypUriBd2
        Dim HosyoLine As gtypUriBd2
        Dim DENKU_RM As String
        Dim SOUKO_RM As String
        Dim HIN_SYU_RM As String
        Dim HIN_SYU_BNR As genmHinSyuBnr
        Dim KAZEI_RM As String
        Dim SIRSK_RM As String
        Dim Hin_JIGYOU_CD As String
        Dim Hin_KAZEI_URICD As String
        Dim Hin_KAZEI_SIRCD As String
        Dim Hin_KAZEI_URICD_HOSYO As String
        Dim Hin_HOSYO_TYPE_FL As genmHosyoTypeFl
        Dim Hin_HOSYO_RITU As Integer
        Dim Hin_HGEN_TNK_NUKI As Decimal
        Dim Hin_HGEN_TNK_NUKI_RENT As Decimal
        Dim Hin_HGEN_TNK_NUKI_HI As Decimal
        Dim Hin_HGEN_TNK_NUKI_TUKI As Decimal
        Dim Hin_HGEN_TNK_NUKI_KIHON As Decimal
        Dim Hin_HGEN_TNK_NUKI_HOSYO As Decimal
        Dim Hin_HURI_TNK_NUKI_KIHON As Decimal
        Dim Hin_MESSON_TNK_NUKI As Decimal
        Dim Hin_TANI_JUR As Decimal
        Dim Hin_ZAIKO_YOUHI As genmZaikoYouhi
        Dim Hin_TANPIN_FL As Boolean
        Dim Hin_GENKA_HOU As genmGenkaHou
        Dim KirikaeNissu_addOffYmd As Integer
        Dim KirikaeYmd_addOffYmd As String
        Dim OutouYmd_addOffYmd As String
        Dim GenTnk_Standard As Decimal
        Dim GenTnk_LastSir As Decimal
        Dim GenTnk_SoukoAvg As Decimal

        ''' <summary>
        ''' Must run before a new row is used. Because it creates a fresh OFF_YMD_Lst, calling it on
        ''' an existing row also breaks the link to any list that row shared with another.
        ''' </summary>
        Public Sub Initialize()
            DelChk = False
            MEI_SEQ = 0
            LINE_NO = 0
            DENKU_CD = ""
            JDATA_NO = 0
            JYU_NO = ""
            ' Both counter fields, CNTER_Jyu here and CNTER below, start at -1, while the other
            ' integers start at 0.
            CNTER_Jyu = -1
            JMEI_SEQ = 0
            JLINE_NO = 0
            SYUKKA_DATA_NO = 0
            HENK_YMD = ""
            HENK_DATA_NO = 0
            KEIZOKU_FL = 0
            RENTAL_FL = 0
            RENT_MEIS_TYPE = genmRentMeisType.Mihen
            TUKITANKA_KOTEI_FL = 0
            SOUKO_CD = ""
            HIN_CD = ""
            HIN_NM1 = ""
            KIKAKU = ""
            HIN_SYU_CD = ""
            KAZEI_CD = ""
            ZEIRIT = 0
            SUR = 0
            TANI_NM = ""
            TUKISU = 0
            NISSU = 0
            OFF_YMD = ""
            OFF_YMD_Lst = New List(Of String)
            OFF_YMD_Lst.Clear()
            NISSU_HOSYO_NASI = 0
            TANKA = 0
            KIN = 0
            ZEIOFF = 0
            ZEI = 0
            IKKATUZEI = 0
            GENTANKA = 0
            GENKA = 0
            GEN_ZEIOFF = 0
            GEN_ZEI = 0
            HAIT_KBN = ""
            KIKAN_FROM = ""
            KIKAN_TO = ""
            BIKOU = ""
            ODOMETER_START = 0
            ODOMETER_END = 0
            SIRSK_CD = ""
            SIR_DATA_NO = 0
            SET_OYAKO_FL = genmSetOyakoFl.Nasi
            CHECK_MK = 0
            TRK_YMD = ""
            MNT_YMD = ""
            CHG_YMD = ""
            INPMAN = ""
            CNTER = -1
            JyuHinSyuCd = ""
            JyuSur = 0
            JyuTanka = 0
            JyuTankaHiwari = 0
            JyuKirikaeNissu = 0
            JyuKin = 0
            JyuGentanka = 0
            JyuGenka = 0
            JyuStartYmd = ""
            JyuHenkKbn = ""
            JyuTukisu = 0
            JyuNissu = 0
            JyuHosyoNissu = 0
            JyuBikou = ""
            SYUKKA_FL = genmSyukkaFl.Mi
            SyukkaCnt_Other = 0
            SyukkaSur_Other = 0
            SyukkaKin_Other = 0
            Syukka_OFF_YMD = ""
            KousinSiji = enmKouSiji.Skip
            ' The two nested lines are reset through their own Initialize, so their starting
            ' values are whatever gtypUriBd2 defines.
            KihonLine.Initialize()
            HosyoLine.Initialize()
            DENKU_RM = ""
            SOUKO_RM = ""
            HIN_SYU_RM = ""
            HIN_SYU_BNR = genmHinSyuBnr.Hanbai
            KAZEI_RM = ""
            SIRSK_RM = ""
            Hin_JIGYOU_CD = ""
            Hin_KAZEI_URICD = ""
            Hin_KAZEI_SIRCD = ""
            Hin_KAZEI_URICD_HOSYO = ""
            Hin_HOSYO_TYPE_FL = genmHosyoTypeFl.TeiRitu
            Hin_HOSYO_RITU = 0
            Hin_HGEN_TNK_NUKI = 0
            Hin_HGEN_TNK_NUKI_RENT = 0
            Hin_HGEN_TNK_NUKI_HI = 0
            Hin_HGEN_TNK_NUKI_TUKI = 0
            Hin_HGEN_TNK_NUKI_KIHON = 0
            Hin_HGEN_TNK_NUKI_HOSYO = 0
            Hin_HURI_TNK_NUKI_KIHON = 0
            Hin_MESSON_TNK_NUKI = 0
            Hin_TANI_JUR = 0
            Hin_ZAIKO_YOUHI = genmZaikoYouhi.NotNeed
            Hin_TANPIN_FL = False
            Hin_GENKA_HOU = genmGenkaHou.StandardCost
            KirikaeNissu_addOffYmd = 0
            KirikaeYmd_addOffYmd = ""
            OutouYmd_addOffYmd = ""
            GenTnk_Standard = 0
            GenTnk_LastSir = 0
            GenTnk_SoukoAvg = 0
        End Sub

        ''' <summary>
        ''' MemberwiseClone on a structure boxes Me and copies each field, and DirectCast unboxes
        ''' the copy. Value fields are duplicated, but OFF_YMD_Lst, and any reference held inside
        ''' KihonLine or HosyoLine, stays shared with the source row.
        ''' </summary>
        Public Function Clone() As gtypUriBd
            Return DirectCast(Me.MemberwiseClone(), gtypUriBd)
        End Function

    End Structure

    ''' <summary>
    ''' Header record that owns its rows through Bd. Because Bd is a reference, assigning one
    ''' gtypUriHd to another makes both share the same row list, so use Clone when an independent
    ''' copy is needed.
    ''' </summary>
    Public Structure gtypUriHd
        Dim KAISYA_CD As String
        Dim DATA_NO As Integer
        Dim DEN_NO As Integer
        Dim JDATA_NO As Integer
        Dim JYU_NO As String
        Dim JMEI_SEQ As Integer
        Dim SYUKKA_DATA_NO As Integer     '出荷元データNo(未使用) 
        Dim SETL_YMD As String
        Dim MON_SIMYMD As String   '消しこみ時に、締め日付から自動生成する月次締め日付
        Dim DEN_YMD As String
        Dim SIME_YMD As String    '    [SIME_YMD] 締め
        Dim SIME_YMD_INIT As String   '自動計算された時のSIME_YMD
        Dim KEIJO_FL As genmKeijoFl
        Dim SEQSK_CD As String    '請求先[SEQSK_CD] 請求先コード
        Dim TOKSK_CD As String    '得意先[TOKSK_CD] 得意先コード
        Dim TOKSK_NM1 As String   '        [TOKSK_NM1]
        Dim TOKSK_NM2 As String   '        [TOKSK_NM2]
        Dim GENBA_CD As String    '現場[GENBA_CD] 現場コード
        Dim GENBA_NM1 As String   '        [GENBA_NM1]
        Dim GENBA_NM2 As String   '        [GENBA_NM2]
        Dim TELNO As String       '電話番号
        Dim GOTANTOU As String    '御担当者
        Dim GENKAKE_FL As genmGenKakeFl  '    [GENKAKE_FL] 現金掛け区分(掛け/現金/セット)
        Dim SIME_TYPE As genmSimeType  '請求書(<-SimeType)    [SIME_TYPE] 請求パターン
        Dim TAX_PROC_FL As genmTaxProcFl
        Dim START_YMD As String
        Dim HAIT_YMD As String  '    [HAIT_YMD] 廃停日付
        Dim HAIT_TIME As String
        Dim HENK_YMD As String  '    [HENK_YMD] 変更日
        Dim HENK_DATA_NO As Integer
        Dim KEIZOKU_FL As Integer
        Dim RENTAL_FL As Integer    '    [RENTAL_FL] レンタル明細を含むフラグ
        Dim TOKSK_TNO As String
        Dim TAN_CD As String
        Dim BUKA_CD As String
        Dim JIGYOU_CD As String   '    [JIGYOU_CD] 事業所区分１
        Dim KENMEI As String      '      [KENMEI] 件名
        Dim TEKI_CD As String     '    [TEKI_CD] 適用コード
        Dim TEKI_NM As String     '    [TEKI_NM] 適用名
        Dim MEMO As String        '　　[MEMO]　　メモ(署名など)
        Dim CHECK_FL As Integer
        Dim DEN_FL As Integer       '　　[DEN_FL]　　伝票区分の自動採番を行ったか否か　(依頼により)
        Dim OKURI_FL As Integer
        Dim RABEL_FL As Integer
        Dim TOKSK_KESSAN_FL As Integer
        Dim KESSAN_SETL_YMD As String
        Dim TENSO_FL As genmTensoFl
        Dim SEIQ_FL As Integer
        Dim IMPORT_FL As Integer
        Dim TOTAL_KIN As Decimal   '    [TOTAL_KIN] 全体金額
        Dim TRK_YMD As String
        Dim MNT_YMD As String
        Dim CHG_YMD As String
        Dim INPMAN As String      '    [INPMAN] 入力担当者
        Dim CNTER As Integer
        Dim JyuStartYmd As String
        Dim JyuHaitYmd As String   '2011.08 廃停処理フラグを見るのではなく、日付をみる
        Dim JyuHosyoFromFl As genmHosyoFromFl
        Dim CNTER_Jyu As Integer
        Dim M32_CNTER As Integer
        Dim M32_TAN_CD As String
        Dim M32_KNG_HSU_FL As genmKngHsuFl
        Dim M32_TAX_HSU_FL As genmTaxHsuFl
        Dim M32_KAISYU_CD_TUDO As String   '2014.07 収入種類でもなく、何の意味があるのか不明 -> 使わない！
        Dim M32_HOSYO_SEIQ_FL As genmHosyoSeiqFl
        ''' <summary>
        ''' Nothing until Initialize runs or a list is assigned. Clone reads Bd.Count, so it throws
        ''' on a header that has neither.
        ''' </summary>
        Dim Bd As List(Of gtypUriBd)
        Dim KousinSiji As enmKouSiji       '2010.07 +2 選択削除などの特殊な場合に指示される更新区分
        Dim IsGenkaOnlyEdit As Boolean     '2015.03 原価だけ修正する場合（一括）

        Dim TOKSK_RM As String
        Dim TAN_RM As String
        Dim JIGYOU_RM As String
        Dim INPMAN_RM As String

        Dim Max_MEI_SEQ As Integer '2021.09 数量計算バッチで使用

        ''' <summary>
        ''' Starts as None (0), which also equals Not_ReMake.
        ''' </summary>
        Dim AutoMake_KaisyuYoteiData As enmAutoMakeKaisyuYotei '2014.08
        Dim GokeiKin_for_KaisyuYoteiData As Decimal  '2014.08

        Dim KaisyuMstRec As CLS_M23_Kaisyu.gtypKaisyu  '2018.02

        ''' <summary>
        ''' Bd becomes a new empty list, so rows in the previous list are not cleared, only detached
        ''' from this header.
        ''' </summary>
        Public Sub Initialize()

            KAISYA_CD = ""
            DATA_NO = 0
            DEN_NO = 0
            JDATA_NO = 0
            JYU_NO = ""
            JMEI_SEQ = 0
            SYUKKA_DATA_NO = 0
            SETL_YMD = ""
            MON_SIMYMD = ""
            DEN_YMD = ""
            SIME_YMD = ""
            SIME_YMD_INIT = ""
            KEIJO_FL = genmKeijoFl.Mi
            SEQSK_CD = ""
            TOKSK_CD = ""
            TOKSK_NM1 = ""
            TOKSK_NM2 = ""
            GENBA_CD = ""
            GENBA_NM1 = ""
            GENBA_NM2 = ""
            TELNO = ""
            GOTANTOU = ""
            GENKAKE_FL = genmGenKakeFl.Kake
            SIME_TYPE = genmSimeType.Tuki
            TAX_PROC_FL = genmTaxProcFl.SeiqSoto
            START_YMD = ""
            HAIT_YMD = ""
            HAIT_TIME = ""
            HENK_YMD = ""
            HENK_DATA_NO = 0
            KEIZOKU_FL = 0  '継続区分
            RENTAL_FL = 0
            TOKSK_TNO = ""
            TAN_CD = ""
            BUKA_CD = ""
            JIGYOU_CD = ""
            KENMEI = ""
            TEKI_CD = ""
            TEKI_NM = ""
            MEMO = ""
            CHECK_FL = 0
            DEN_FL = 0
            OKURI_FL = 0
            RABEL_FL = 0
            TOKSK_KESSAN_FL = 0
            KESSAN_SETL_YMD = ""
            TENSO_FL = genmTensoFl.Mi
            SEIQ_FL = 0
            IMPORT_FL = 0
            TOTAL_KIN = 0
            TRK_YMD = ""
            MNT_YMD = ""
            CHG_YMD = ""
            INPMAN = ""
            ' CNTER, CNTER_Jyu and M32_CNTER all start at -1, while the other integers start at 0.
            CNTER = -1
            JyuStartYmd = ""
            JyuHaitYmd = ""
            JyuHosyoFromFl = genmHosyoFromFl.Kaishi_Bi
            CNTER_Jyu = -1
            M32_CNTER = -1
            M32_TAN_CD = ""
            M32_KNG_HSU_FL = genmKngHsuFl.Down
            M32_TAX_HSU_FL = genmTaxHsuFl.Down
            M32_KAISYU_CD_TUDO = ""
            M32_HOSYO_SEIQ_FL = genmHosyoSeiqFl.Syu
            Bd = New List(Of gtypUriBd)
            Bd.Clear()
            KousinSiji = enmKouSiji.Skip
            IsGenkaOnlyEdit = False

            TOKSK_RM = ""
            TAN_RM = ""
            JIGYOU_RM = ""
            INPMAN_RM = ""

            Max_MEI_SEQ = 0

            AutoMake_KaisyuYoteiData = enmAutoMakeKaisyuYotei.None
            GokeiKin_for_KaisyuYoteiData = 0

            ' KaisyuMstRec is reset through its own Initialize, so its starting values come from
            ' CLS_M23_Kaisyu.
            KaisyuMstRec.Initialize()
        End Sub

        ''' <summary>
        ''' Builds two parallel lists of row clones: one replaces Me.Bd and one goes to the returned
        ''' copy, so neither header shares a row structure with the other or with the old list. For
        ''' example, with 2 rows the loop runs for i = 0 and 1, cloning each row twice, and
        ''' afterward each header holds its own 2-row list. Because Me.Bd is reassigned, the call
        ''' also changes the header it is called on.
        ''' </summary>
        Public Function Clone() As gtypUriHd
            ' This memberwise copy still shares Bd with Me until wLst2 is assigned below.
            Dim wHd As gtypUriHd = DirectCast(Me.MemberwiseClone(), gtypUriHd)
            Dim wLst As List(Of gtypUriBd) = New List(Of gtypUriBd)
            Dim wLst2 As List(Of gtypUriBd) = New List(Of gtypUriBd)

            ' With an empty Bd, Count - 1 is -1, so the loop body never runs and both headers get
            ' new empty lists.
            For i As Integer = 0 To Me.Bd.Count - 1
                ' Row Clone is shallow, so each row's OFF_YMD_Lst stays shared among the old list,
                ' wLst and wLst2.
                wLst.Add(Me.Bd(i).Clone)
                wLst2.Add(Me.Bd(i).Clone)
            Next i

            ' Replacing Me.Bd detaches this header from the old list. Code still holding that
            ' list, such as an earlier plain copy of this header, no longer sees row changes made
            ' through this header.
            Me.Bd = wLst
            wHd.Bd = wLst2

            Return wHd
        End Function

    End Structure

    ''' <summary>
    ''' Search criteria made mostly of _Fr/_To pairs, _Jogai switches and flag fields that a caller
    ''' fills in after Initialize.
    ''' </summary>
    Public Structure gtypSearch
        Dim DataNo_Fr As Integer
        Dim DataNo_To As Integer
        Dim DenNo_Fr As String
        Dim DenNo_To As String
        Dim GenkakeFl As genmGenKakeFl
        Dim JDataNo_Fr As Integer
        Dim JDataNo_To As Integer
        Dim JMeiSeq_Fr As Integer
        Dim JMeiSeq_To As Integer
        Dim JyuNo_Fr As String
        Dim JyuNo_To As String
        Dim SyukkaDataNo As Integer
        Dim HenkYmdIsNasi As Boolean
        Dim HenkYmd As String
        Dim HenkDataNo As Integer
        Dim SeqskCd As String
        Dim TokskCd_Fr As String
        Dim TokskCd_To As String

        Dim GenbaCd_IsNasi As Boolean
        Dim GenbaCd_Fr As String
        Dim GenbaCd_To As String
        Dim GenbaNm_Like As String

        Dim Ikkatuzei_Jogai As Boolean
        Dim TokskSeiq_Jogai As Boolean
        Dim Kessan_Jogai As Boolean
        Dim SeiqKakuteiZumi_Jogai As Boolean

        Dim SimeType As Integer
        Dim TanCd As String
        Dim JigyouCd As String

        Dim DenYmd_Fr As String
        Dim DenYmd_To As String

        Dim SimeYmdInit_Fr As String
        Dim SimeYmdInit_To As String
        Dim SimeYmdInit_Ato As String
        Dim SimeYmdInit_Jogai As String

        Dim SimeYmd_Fr As String '最終工程部分で確定した締め日付
        Dim SimeYmd_To As String

        Dim KeijoFl As Integer
        Dim KeizokuFl As Integer
        Dim RentalFl As Integer
        Dim TokskKessanFl As Integer
        Dim ImportFl As Integer

        Dim Trk_Ymd_Fr As String
        Dim Trk_Ymd_To As String
        Dim Chg_Ymd_Fr As String
        Dim Chg_Ymd_To As String

        Dim Inpman As String
        Dim OrderBy As String

        ''' <summary>
        ''' Strings start empty and range numbers start at 0, while SimeType and the five flag
        ''' fields (KeijoFl, KeizokuFl, RentalFl, TokskKessanFl, ImportFl) start at -1. An explicit
        ''' 0 from a caller therefore differs from an untouched field.
        ''' </summary>
        Public Sub Initialize()
            DataNo_Fr = 0
            DataNo_To = 0
            DenNo_Fr = ""
            DenNo_To = ""
            GenkakeFl = genmGenKakeFl.None
            JDataNo_Fr = 0
            JDataNo_To = 0
            JMeiSeq_Fr = 0
            JMeiSeq_To = 0
            JyuNo_Fr = ""
            JyuNo_To = ""
            SyukkaDataNo = 0
            HenkYmdIsNasi = False
            HenkYmd = ""
            HenkDataNo = 0
            SeqskCd = ""
            TokskCd_Fr = ""
            TokskCd_To = ""
            GenbaCd_IsNasi = False
            GenbaCd_Fr = ""
            GenbaCd_To = ""
            GenbaNm_Like = ""
            Ikkatuzei_Jogai = False  '一括請求書を除くか否か
            TokskSeiq_Jogai = False
            Kessan_Jogai = False
            SeiqKakuteiZumi_Jogai = False
            SimeType = -1
            TanCd = ""
            JigyouCd = ""
            DenYmd_Fr = ""
            DenYmd_To = ""
            SimeYmdInit_Fr = ""
            SimeYmdInit_To = ""
            SimeYmdInit_Ato = ""
            SimeYmdInit_Jogai = ""
            SimeYmd_Fr = ""
            SimeYmd_To = ""
            KeijoFl = -1
            KeizokuFl = -1
            RentalFl = -1
            TokskKessanFl = -1
            ImportFl = -1
            Trk_Ymd_Fr = ""
            Trk_Ymd_To = ""
            Chg_Ymd_Fr = ""
            Chg_Ymd_To = ""
            Inpman = ""
            Inpman = ""
            OrderBy = ""
        End Sub

    End Structure

    ''' <summary>
    ''' One extra line held in the addLine array of gtypUriHenkyak.
    ''' </summary>
    Public Structure gtypHenkAddLine
        Dim HIN_CD As String
        Dim HIN_NM1 As String
        Dim KIKAKU As String
        Dim SUR As Decimal
        Dim TANKA As Decimal
        Dim BIKOU As String
        Dim SOUKO_CD As String
        Public Sub Initialize()
            HIN_CD = ""
            HIN_NM1 = ""
            KIKAKU = ""
            SUR = 0
            TANKA = 0
            BIKOU = ""
            SOUKO_CD = ""
        End Sub
    End Structure

    ''' <summary>
    ''' Carries a data number, order references (JDATA_NO, JYU_NO, JMEI_SEQ), warehouse codes and an
    ''' array of gtypHenkAddLine entries. Initialize must run before addLine is indexed, since the
    ''' array is Nothing until then.
    ''' </summary>
    Public Structure gtypUriHenkyak
        Dim SYUKKA_DATA_NO As Integer     '追加
        Dim HENK_YMD As String
        Dim END_YMD As String
        Dim HENK_TIME As String
        Dim HENK_SUR As Decimal
        Dim OFF_YMD As String
        Dim HOSYO_TO_FL As genmHosyoToFl
        Dim SOUKO_CD As String
        Dim ODOMETER_END As Integer
        ''' <summary>
        ''' Starts at 0, unlike the CNTER fields of the other structures, which start at -1.
        ''' </summary>
        Dim D06_Cnter As Integer
        ''' <summary>
        ''' Only Initialize sets this array's size here; after it runs, the valid indexes are 0 to
        ''' 2.
        ''' </summary>
        Dim addLine() As gtypHenkAddLine   '追加行
        Dim KAISYA_CD As String
        Dim HENK_DATA_NO As Integer
        Dim JDATA_NO As Integer '2016.01
        Dim JYU_NO As String
        Dim JMEI_SEQ As Integer
        Dim SOUKO_CD_Syukka As String '2016.04
        Dim HIN_SYU_BNR As genmHinSyuBnr  '2017.07, 2020.11 4->genmHinSyuBnr
        Public Sub Initialize()
            SYUKKA_DATA_NO = 0 'V6.0.2 追加 
            HENK_YMD = ""
            JDATA_NO = 0   '2016.01
            JYU_NO = ""   '2016.01
            JMEI_SEQ = 0   '2016.01
            END_YMD = ""
            HENK_TIME = ""
            HENK_SUR = 0
            OFF_YMD = ""
            HOSYO_TO_FL = genmHosyoToFl.Henkyaku_Bi
            SOUKO_CD = ""
            ODOMETER_END = 0
            D06_Cnter = 0
            ' ReDim addLine(2) sets upper bound 2, giving three elements. Any earlier array is
            ' discarded rather than resized, and each slot is then reset by its own Initialize.
            ReDim addLine(2)
            addLine(0).Initialize()
            addLine(1).Initialize()
            addLine(2).Initialize()
            KAISYA_CD = ""
            HENK_DATA_NO = 0
            SOUKO_CD_Syukka = "" '2016.04
            HIN_SYU_BNR = genmHinSyuBnr.Rent_Higime '2017.07, 2020.11 4->genmHinSyuBnr
        End Sub
    End Structure

End Class
