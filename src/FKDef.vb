' FKDef — shared enum/structure definitions . Must be a Module in namespace MiteRio: several files use its
' enums unqualified without Imports MiteRio.FKDef (e.g. FK08.vb, FK23Uri.5.vb, CLS_D11_Uri.18.vb). Only the
' members the existing files use are declared. Numeric values: a value without a mark is implied by code
' (file:line given); ' GUESS marks a value with no evidence.
Option Strict On
Option Explicit On

Imports System

Public Module FKDef

    ''' <summary>WebReport (electronic ledger upload) licence option (FK01.gunyWEB_REPORT_OPTION).</summary>
    Public Enum genmWebReportOption
        Ari = 1 ' GUESS (only compared by name: FRM_DL18_001.2.vb:152)
    End Enum

    ''' <summary>Closing type of a customer/slip (M32/D06/D11.SIME_TYPE).</summary>
    Public Enum genmSimeType
        Tuki = 0        ' 月締：請求書発行は R12_SEIQ を M32.SIME_TYPE = 0 で読む (MDL_FK26_SEIQ.vb:426/447)、D11 も H.SIME_TYPE = 0 (MDL_DL18_001.vb:1287)、FK23Uri.2.vb:193
        SimeSyori = 0   ' 締処理あり = 月締。R12 を書く条件が一括税伝票の追加 (CLS_D11_Uri.5.vb:368) と変更 (.7.vb:162 "= 0") で一致する
        Tudo = 1        ' 都度請求：月締と別の値 (FRM_FK26_SEIQ.vb:216 は既定 Tuki の条件を Tudo と比べて表示を変える、FK23Uri.7.vb:159)。
                        ' 0,1 以外の値は使われないので 1。都度は締処理・請求確定チェック (CLS_D11_Uri.8.vb の Lock_M32_TOKSK) の対象外で
                        ' R12 も書かない。CLS_D11_Uri.4.vb:399 の "= Tudo" は .6.vb:487 の "= 0" に合わせ Tuki に直した。
    End Enum

    ''' <summary>Default office for searches (FK01.gunyKNSK_INIT_JIGYOU).</summary>
    Public Enum genmKnskInitJigyou
        LoginJigyou = 1 ' GUESS (MDL_DL18_001.vb:67)
    End Enum

    ''' <summary>Tax processing mode (TAX_PROC_FL of M32/D06/D11). Two naming schemes share this enum
    ''' (header modes Seiq/Den/Gyo… and tax-class names Soto_Zei… used by FK23Uri.AutoCalc_LineZei).</summary>
    Public Enum genmTaxProcFl
        GyoUchi = 0             ' FK23Uri.4.vb:248 "TAX_PROC_FL = 0 '内税"; MDL_FK26_SEIQ.vb:831 tests 0 for the rule FRM_DL18_001.5.vb:354 tests with GyoUchi
        GyoNai = 0              ' GUESS alias of GyoUchi: same rule at FRM_DL18_001.7.vb:351/408
        DenSoto = 1             ' CLS_D11_Uri.18.vb:388 comment "1(伝票毎転嫁)" (weak)
        DenUti = 2              ' GUESS (FRM_DL18_001.8.vb:338 prints tax in parentheses for 2 = an inclusive mode)
        DenMeisaiSoto = 3       ' GUESS
        GyoSoto = 4             ' FRM_FK26_SEIQ.vb:449 shows line tax only for 4; FRM_DL18_001.7.vb:407 always prints line tax for GyoSoto
        SeiqSoto = 5            ' GUESS (Initialize default, CLS_D11_Uri.19.vb:444)
        Soto_Zei = 4            ' GUESS alias of GyoSoto: FK23Uri.5.vb:342 passes the header TAX_PROC_FL to AutoCalc_LineZei, which only taxes these
        Nyugaku_Tenka = 6       ' GUESS
        Soto_SiireShizei = 7    ' GUESS
        Nyugaku_SiireShizei = 8 ' GUESS
        ' (Uchiwake_Siz appears only in a comment, FK23Uri.6.vb:557; not declared)
    End Enum

    ''' <summary>Per-site tax calculation flag (gusrFK02_Seqsk.TAX_GENBA_BETU).</summary>
    Public Enum genmTaxGenbaBetu
        chkOff = 0 ' MDL_FK26_SEIQ.vb:830 comment "0:請求先基準 1:現場基準"
        chkOn = 1  ' same
    End Enum

    ''' <summary>Line kind of D07/D12 (GYO_SYU_FL). 0 = normal line (KbnDef.gyo_syu_fl.Normal).</summary>
    Public Enum genmGyoSyuFl
        KihonLine = 1 ' CLS_D11_Uri.6.vb:363 Delete_D12_URI_BD(..., 1) for the base-fee sub-line
        Kihon = 1     ' alias (CLS_D11_Uri.5.vb:112)
        HosyoLine = 2 ' CLS_D11_Uri.6.vb:390 Delete_D12_URI_BD(..., 2) for the guarantee sub-line
        Hosyo = 2     ' alias (CLS_D11_Uri.5.vb:123)
    End Enum

    ''' <summary>D07 line kind used in SQL (CLS_D11_Uri.9.vb:509). Home module guessed.</summary>
    Public Enum enmGyoSyuFl
        SyouHin = 0 ' goods line = normal line; SQL elsewhere "D07.GYO_SYU_FL = 0" (FK23Uri.2.vb:116)
    End Enum

    ''' <summary>History log kind written to DR11/DR12.LOG_FL.</summary>
    Public Enum genmLogKbn
        Insert = 0 ' CLS_D11_Uri.14.vb:311 doc "0=追加 1=変更 2=削除"
        Update = 1 ' same
        Delete = 2 ' same
    End Enum

    ''' <summary>Posting flag (KEIJO_FL).</summary>
    Public Enum genmKeijoFl
        Mi = 0   ' by elimination (only 0 and 1 occur for KEIJO_FL)
        Sumi = 1 ' SQL "KEIJO_FL = 1" '計上フラグ (MDL_FK26_SEIQ.vb:445, MDL_DL18_001.vb:1279)
    End Enum

    ''' <summary>Cash/credit flag (GENKAKE_FL).</summary>
    Public Enum genmGenKakeFl
        None = 0 ' CLS_D11_Uri.2.vb:42 "If .GenkakeFl <> 0" = filter off
        Kake = 1 ' SQL "GENKAKE_FL = 1" '現掛け区分 for credit (MDL_FK26_SEIQ.vb:425)
        Cash = 2 ' GUESS (CLS_D11_Uri.19.vb:351 comment order 掛け/現金/セット)
    End Enum

    ''' <summary>Rounding of tax. Cast to Com07_RoundKbn (FK23Uri.6.vb:580): values must match it.</summary>
    Public Enum genmTaxHsuFl
        Down = 0 ' 既定値 Down (CLS_D11_Uri.19.vb:484) と ISNULL(M32.TAX_HSU_FL, 0) (.2.vb:495) が一致。Com07_RoundKbn.Down と同値
    End Enum

    ''' <summary>Rounding of amounts. Cast to Com07_RoundKbn (FK23Uri.6.vb:196): values must match it.</summary>
    Public Enum genmKngHsuFl
        Down = 0   ' 既定値 Down (CLS_D11_Uri.19.vb:483) と ISNULL(M32.KNG_HSU_FL, 0) (.2.vb:494) が一致。Com07_RoundKbn.Down と同値
        UpDown = 1 ' 四捨五入 = Com07_RoundKbn.UpDown
    End Enum

    ''' <summary>Transfer flag (TENSO_FL). CLS_D11_Uri.14.vb:453 maps 1 -> 2 on delete.</summary>
    Public Enum genmTensoFl
        Mi = 0 ' GUESS (by elimination: 1 and 2 are the transferred states at CLS_D11_Uri.14.vb:453)
    End Enum

    ''' <summary>Guarantee period start (D06.HOSYO_FROM_FL).</summary>
    Public Enum genmHosyoFromFl
        Haitatu_Bi = 0 ' FK23Uri.5.vb:507 "HOSYO_FROM_FL = 0" -> period from HAIT_YMD (delivery date)
        Kaishi_Bi = 1  ' GUESS
    End Enum

    ''' <summary>Guarantee billing flag (M32.HOSYO_SEIQ_FL).</summary>
    Public Enum genmHosyoSeiqFl
        Nyu = 0     ' FK23Uri.7.vb:567 / FK23Uri.5.vb:246 test "= 0" where Nyu is meant (FK23Uri.7.vb:666)
        Syu = 1     ' GUESS
        inValid = 9 ' GUESS
    End Enum

    ''' <summary>Rental line kind (D12.RENT_MEIS_TYPE). -1 = additional line (FRM_DL18_001.6.vb:102), no name used.</summary>
    Public Enum genmRentMeisType
        Mihen = 0 ' SQL "D12.RENT_MEIS_TYPE = 0" (FK23Uri.2.vb:180, FK23Uri.7.vb:209)
    End Enum

    Public Enum genmSetOyakoFl
        Nasi = 0 ' GUESS
    End Enum

    ''' <summary>Shipped flag of an order line (D07.SYUKKA_FL).</summary>
    Public Enum genmSyukkaFl
        Mi = 0    ' ISNULL(D07.SYUKKA_FL, 0) default (CLS_D11_Uri.2.vb:449)
        All = 1   ' CLS_D11_Uri.7.vb:433 comment "出荷済みフラグは１：全て"
        Itibu = -1 ' 0・1 以外。CLS_D11_Uri.9.vb:492 は「件数 = SYUKKA_FL 合計」で全出荷済みとするので、正の値（例 2）だと
                   ' {未, 一部} の組合せが全出荷済みになる。負の値だけがその式を正しくする
    End Enum

    ''' <summary>Item-kind classification (M62.HIN_SYU_BNR). Sales kinds &lt; 101, rental kinds &gt;= 101.</summary>
    Public Enum genmHinSyuBnr
        Hanbai = 0                  ' FK08.vb:2647 "HIN_SYU_BNR = 0" = goods; ISNULL(...,0) default
        Messon = 61                 ' GUESS (FRM_DL18_001.6.vb:102 uses "> 61" as the non-rental limit)
        SystemUse = 81              ' GUESS
        Rent_Uri = 91               ' FRM_DL18_001.6.vb:311 day-based printing for 91; FK23Uri.6.vb:63 day-based amount
        Rent_Ikkatu = 101           ' {101,102} = lump kinds (FK23Uri.2.vb:200, FK23Uri.5.vb:105); 101 has no days (FRM_FK26_SEIQ.vb:470/497)
        Rent_HigimeIkkatu = 102     ' "Case Is >= Rent_HigimeIkkatu" (FK23Uri.6.vb:374) needs it above Rent_Ikkatu
        Rent_Higime = 111           ' by elimination of {111,121,141,151} (FK23Uri.2.vb:196)
        Rent_TukigimeOnly = 121     ' FRM_DL18_001.6.vb:257 121 always month price
        Rent_TukigimeHiwariNew = 141 ' FRM_DL18_001.6.vb:265 141 with TUKISU >= 1
        Rent_TukigimeKirikae = 151  ' FRM_DL18_001.6.vb:257 151 month price only with TUKITANKA_KOTEI_FL = 1 (FK23Uri.7.vb:585/592)
    End Enum

    ''' <summary>Guarantee type of an item (M52.HOSYO_TYPE_FL).</summary>
    Public Enum genmHosyoTypeFl
        TeiRitu = 0 ' by elimination
        TeiGaku = 1 ' FRM_FK26_SEIQ.vb:433/501 show a unit price/days on guarantee lines only when HOSYO_TYPE_FL = 1 (fixed amount; FK23Uri.5.vb:503 TeiGaku = days x price)
    End Enum

    ''' <summary>Stock management needed (M52.ZAIKO_YOUHI); SQL "ZAIKO_YOUHI = 1" = needed (CLS_D11_Uri.16.vb:440).</summary>
    Public Enum genmZaikoYouhi
        NotNeed = 0 ' by elimination
    End Enum

    Public Enum genmGenkaHou
        StandardCost = 0 ' GUESS
    End Enum

    Public Enum genmKaisyuSyuFl
        Nasi = 0 ' GUESS
    End Enum

    Public Enum genmHosyoToFl
        Henkyaku_Bi = 0 ' GUESS
    End Enum

    ''' <summary>Collection split method (CLS_M23_Kaisyu.gtypKaisyu.HAIBUN_HOU_FL).</summary>
    Public Enum genmHaibunHouFl
        Nasi = 0 ' 分割なし（回収方法マスタ M23_KAISYU.HAIBUN_HOU_FL、src/db/30_d11.sql）：回収予定は A のみ
        Over = 1 ' 基準額超過分を回収予定 B に（M23_KAISYU の区分値）
        Ritu = 2 ' 売上金額 × 分割率(%) を回収予定 B に（M23_KAISYU の区分値）
    End Enum

    ''' <summary>Numbering method returned by FK01_GetSaiban.</summary>
    Public Enum genmSaibanHou
        Nyuryoku = 1 ' 伝票No は入力（採番テーブル C16_SAIBAN.SAIBAN_HOU、src/db/10_schema.sql。0 = 自動採番）
    End Enum

    Public Enum genmRirekiKbn
        Yes = 1 ' GUESS
    End Enum

    ''' <summary>Master usage flag (SIYO_KBN).</summary>
    Public Enum genmSiyoKbn
        SiyoOn = 1 ' MDL_FK26_SEIQ は SIYO_KBN = 0（未使用）の行を除く → 使用中 = 1
    End Enum

    Public Enum genmDenFl
        NotComplete = 0 ' 伝票未発行：gtypJyuSyukka.Initialize の DEN_FL 既定値 0 '伝票発行フラグ (CLS_D11_Uri.18.vb:708)
    End Enum

    Public Enum genmAkakuroTenkiKbn
        Ari = 1 ' GUESS
    End Enum

    ''' <summary>KEIZOKU_FL: 0 = normal, 1 = continuing (FK23Uri.4.vb:265-267).</summary>
    Public Enum genmKeizokuFlag
        Tujo = 0 ' FK23Uri.4.vb:265-267 sets KEIZOKU_FL 0 (new) / 1 (continuing)
    End Enum

    ''' <summary>Fixed monthly price flag (D12.TUKITANKA_KOTEI_FL), literal 0/1 at FK23Uri.7.vb:585/592.</summary>
    Public Enum genmTukiTankaFl
        NotKoteiTanka = 0 ' FK23Uri.7.vb:585 literal 0
        KoteiTanka = 1    ' FK23Uri.7.vb:592 literal 1; FRM_DL18_001.6.vb:257 "TUKITANKA_KOTEI_FL = 1" = month price
    End Enum

    ''' <summary>Rental flag of a line (D12.RENTAL_FL); SQL "D12.RENTAL_FL = 1" (FK23Uri.2.vb:179).</summary>
    Public Enum compRentSyuFl
        Rent = 1 ' FK23Uri.2.vb:179 "D12.RENTAL_FL = 1"
    End Enum

    ''' <summary>Customer price kind (FK08).</summary>
    Public Enum genmTokskTkaSyurui
        HyojunUri = 0 ' GUESS
        UriTka1 = 1   ' GUESS
        UriTka2 = 2   ' GUESS
        UriTka3 = 3   ' GUESS
        UriTka4 = 4   ' GUESS
        UriGenTka = 5 ' GUESS
    End Enum

    ''' <summary>Supplier price kind (FK08).</summary>
    Public Enum genmSirskTkaSyurui
        HyojunUri = 0   ' GUESS
        HyojunSir = 1   ' GUESS
        HyojunGenka = 2 ' GUESS
    End Enum

    ''' <summary>Customer item price use; compared with "&gt;= TokHin" (FK08.vb:144).</summary>
    Public Enum genmTokhinTankaKbn
        TokHin = 1 ' GUESS (a smaller "not used" value must exist)
    End Enum

    ''' <summary>Supplier item price use; compared with "&gt;= SirHin" (FK08.vb:166).</summary>
    Public Enum genmSirhinTankaKbn
        SirHin = 1 ' GUESS
    End Enum

    Public Enum genmKakerituYouhi
        NotNeed = 0 ' GUESS
        Need = 1    ' GUESS
    End Enum

    ''' <summary>C06_DENKU.TANKA_UPD_FL; FK08.vb:2648 comment: 1 = reflect to the next slip.</summary>
    Public Enum genmSIRDENKU_TANKA_UPD_FL
        None = 0 ' FK08.vb:2648 comment: "TANKA_UPD_FL <> None" excludes 0
    End Enum

    ''' <summary>Numbering result (CLS_D11_Uri.4.vb:231). Fields are passed ByRef to FK01_GetSaiban
    ''' from an Option Strict On file, so their types must match its parameters exactly.</summary>
    Public Structure typSaiban
        Public SAIBANHOU As genmSaibanHou
        Public DATA_NO As Integer
        Public DEN_NO As Integer
        Public MIN_NO As Integer
        Public MAX_NO As Integer
    End Structure

End Module
