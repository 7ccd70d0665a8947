' FKDef — shared enum/structure definitions. Must be a Module in namespace MiteRio: several files use its
' enums unqualified without Imports MiteRio.FKDef. Only the members the existing files use are declared.
Option Strict On
Option Explicit On

Imports System

Public Module FKDef

    ''' <summary>WebReport (electronic ledger upload) licence option (FK01.gunyWEB_REPORT_OPTION).</summary>
    Public Enum genmWebReportOption
        Ari = 1
    End Enum

    ''' <summary>Closing type of a customer/slip (M32/D06/D11.SIME_TYPE).</summary>
    Public Enum genmSimeType
        Tuki = 0        ' 月締
        SimeSyori = 0   ' 締処理あり = 月締
        Tudo = 1        ' 都度請求。都度は締処理・請求確定チェック (Lock_M32_TOKSK) の対象外で R12 も書かない。
    End Enum

    ''' <summary>Default office for searches (FK01.gunyKNSK_INIT_JIGYOU).</summary>
    Public Enum genmKnskInitJigyou
        LoginJigyou = 1
    End Enum

    ''' <summary>Tax processing mode (TAX_PROC_FL of M32/D06/D11). Two naming schemes share this enum
    ''' (header modes Seiq/Den/Gyo… and tax-class names Soto_Zei… used by FK23Uri.AutoCalc_LineZei).</summary>
    Public Enum genmTaxProcFl
        GyoUchi = 0
        GyoNai = 0
        DenSoto = 1
        DenUti = 2
        DenMeisaiSoto = 3
        GyoSoto = 4
        SeiqSoto = 5
        Soto_Zei = 4
        Nyugaku_Tenka = 6
        Soto_SiireShizei = 7
        Nyugaku_SiireShizei = 8
    End Enum

    ''' <summary>Per-site tax calculation flag (gusrFK02_Seqsk.TAX_GENBA_BETU).</summary>
    Public Enum genmTaxGenbaBetu
        chkOff = 0 ' 0:請求先基準 1:現場基準
        chkOn = 1
    End Enum

    ''' <summary>Line kind of D07/D12 (GYO_SYU_FL). 0 = normal line (KbnDef.gyo_syu_fl.Normal).</summary>
    Public Enum genmGyoSyuFl
        KihonLine = 1 ' base-fee sub-line
        Kihon = 1
        HosyoLine = 2 ' guarantee sub-line
        Hosyo = 2
    End Enum

    ''' <summary>D07 line kind used in SQL.</summary>
    Public Enum enmGyoSyuFl
        SyouHin = 0 ' goods line = normal line
    End Enum

    ''' <summary>History log kind written to DR11/DR12.LOG_FL.</summary>
    Public Enum genmLogKbn
        Insert = 0 ' 0=追加 1=変更 2=削除
        Update = 1
        Delete = 2
    End Enum

    ''' <summary>Posting flag (KEIJO_FL).</summary>
    Public Enum genmKeijoFl
        Mi = 0
        Sumi = 1
    End Enum

    ''' <summary>Cash/credit flag (GENKAKE_FL).</summary>
    Public Enum genmGenKakeFl
        None = 0 ' filter off
        Kake = 1
        Cash = 2
    End Enum

    ''' <summary>Rounding of tax. Cast to Com07_RoundKbn: values must match it.</summary>
    Public Enum genmTaxHsuFl
        Down = 0 ' Com07_RoundKbn.Down と同値
    End Enum

    ''' <summary>Rounding of amounts. Cast to Com07_RoundKbn: values must match it.</summary>
    Public Enum genmKngHsuFl
        Down = 0   ' Com07_RoundKbn.Down と同値
        UpDown = 1 ' 四捨五入 = Com07_RoundKbn.UpDown
    End Enum

    ''' <summary>Transfer flag (TENSO_FL).</summary>
    Public Enum genmTensoFl
        Mi = 0
    End Enum

    ''' <summary>Guarantee period start (D06.HOSYO_FROM_FL).</summary>
    Public Enum genmHosyoFromFl
        Haitatu_Bi = 0 ' period from HAIT_YMD (delivery date)
        Kaishi_Bi = 1
    End Enum

    ''' <summary>Guarantee billing flag (M32.HOSYO_SEIQ_FL).</summary>
    Public Enum genmHosyoSeiqFl
        Nyu = 0
        Syu = 1
        inValid = 9
    End Enum

    ''' <summary>Rental line kind (D12.RENT_MEIS_TYPE). -1 = additional line, no name used.</summary>
    Public Enum genmRentMeisType
        Mihen = 0
    End Enum

    Public Enum genmSetOyakoFl
        Nasi = 0
    End Enum

    ''' <summary>Shipped flag of an order line (D07.SYUKKA_FL).</summary>
    Public Enum genmSyukkaFl
        Mi = 0    ' ISNULL(D07.SYUKKA_FL, 0) default
        All = 1   ' 出荷済みフラグは１：全て
        Itibu = -1 ' 0・1 以外。「件数 = SYUKKA_FL 合計」で全出荷済みとするので、正の値（例 2）だと
                   ' {未, 一部} の組合せが全出荷済みになる。負の値だけがその式を正しくする
    End Enum

    ''' <summary>Item-kind classification (M62.HIN_SYU_BNR). Sales kinds &lt; 101, rental kinds &gt;= 101.</summary>
    Public Enum genmHinSyuBnr
        Hanbai = 0                  ' goods; ISNULL(...,0) default
        Messon = 61
        SystemUse = 81
        Rent_Uri = 91               ' day-based printing for 91; day-based amount
        Rent_Ikkatu = 101           ' {101,102} = lump kinds; 101 has no days
        Rent_HigimeIkkatu = 102     ' "Case Is >= Rent_HigimeIkkatu" needs it above Rent_Ikkatu
        Rent_Higime = 111
        Rent_TukigimeOnly = 121     ' 121 always month price
        Rent_TukigimeHiwariNew = 141 ' 141 with TUKISU >= 1
        Rent_TukigimeKirikae = 151  ' 151 month price only with TUKITANKA_KOTEI_FL = 1
    End Enum

    ''' <summary>Guarantee type of an item (M52.HOSYO_TYPE_FL).</summary>
    Public Enum genmHosyoTypeFl
        TeiRitu = 0
        TeiGaku = 1 ' fixed amount; TeiGaku = days x price
    End Enum

    ''' <summary>Stock management needed (M52.ZAIKO_YOUHI); SQL "ZAIKO_YOUHI = 1" = needed.</summary>
    Public Enum genmZaikoYouhi
        NotNeed = 0
    End Enum

    Public Enum genmGenkaHou
        StandardCost = 0
    End Enum

    Public Enum genmKaisyuSyuFl
        Nasi = 0
    End Enum

    Public Enum genmHosyoToFl
        Henkyaku_Bi = 0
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
        Yes = 1
    End Enum

    ''' <summary>Master usage flag (SIYO_KBN).</summary>
    Public Enum genmSiyoKbn
        SiyoOn = 1 ' 使用中
    End Enum

    Public Enum genmDenFl
        NotComplete = 0 ' 伝票未発行
    End Enum

    Public Enum genmAkakuroTenkiKbn
        Ari = 1
    End Enum

    ''' <summary>KEIZOKU_FL: 0 = normal, 1 = continuing.</summary>
    Public Enum genmKeizokuFlag
        Tujo = 0
    End Enum

    ''' <summary>Fixed monthly price flag (D12.TUKITANKA_KOTEI_FL).</summary>
    Public Enum genmTukiTankaFl
        NotKoteiTanka = 0
        KoteiTanka = 1    ' month price
    End Enum

    ''' <summary>Rental flag of a line (D12.RENTAL_FL).</summary>
    Public Enum compRentSyuFl
        Rent = 1
    End Enum

    ''' <summary>Customer price kind (FK08).</summary>
    Public Enum genmTokskTkaSyurui
        HyojunUri = 0
        UriTka1 = 1
        UriTka2 = 2
        UriTka3 = 3
        UriTka4 = 4
        UriGenTka = 5
    End Enum

    ''' <summary>Supplier price kind (FK08).</summary>
    Public Enum genmSirskTkaSyurui
        HyojunUri = 0
        HyojunSir = 1
        HyojunGenka = 2
    End Enum

    ''' <summary>Customer item price use; compared with "&gt;= TokHin".</summary>
    Public Enum genmTokhinTankaKbn
        TokHin = 1
    End Enum

    ''' <summary>Supplier item price use; compared with "&gt;= SirHin".</summary>
    Public Enum genmSirhinTankaKbn
        SirHin = 1
    End Enum

    Public Enum genmKakerituYouhi
        NotNeed = 0
        Need = 1
    End Enum

    ''' <summary>C06_DENKU.TANKA_UPD_FL; 1 = reflect to the next slip.</summary>
    Public Enum genmSIRDENKU_TANKA_UPD_FL
        None = 0
    End Enum

    ''' <summary>Numbering result. Fields are passed ByRef to FK01_GetSaiban
    ''' from an Option Strict On file, so their types must match its parameters exactly.</summary>
    Public Structure typSaiban
        Public SAIBANHOU As genmSaibanHou
        Public DATA_NO As Integer
        Public DEN_NO As Integer
        Public MIN_NO As Integer
        Public MAX_NO As Integer
    End Structure

End Module
