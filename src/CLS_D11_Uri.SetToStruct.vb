' Copies one header data row and one detail data row into the gtypUriHd and gtypUriBd structures,
' field by field. Each routine first resets its output structure and then fills it from the row.
' Text columns are trimmed, numbers go through CInt or CDec, code columns are cast to their enums,
' and timestamps become fixed-format strings. The detail row holds both header-level and
' detail-level columns, so detail values are read from "Bd_" prefixed columns wherever the names
' would clash. The detail routine also derives shipment totals for the other lines by taking this
' line's own quantity and amount out of the row's aggregates.
Option Strict On
Option Explicit On

Imports GrapeCity.Win.Editors
Imports GrapeCity.Win.Editors.Fields

Imports MiteRio.CLS_HOSYO


Partial Public Class CLS_D11_Uri

#Region "SetToStruct"

    ''' <summary>
    ''' SetToStructHd  :  構造体にデータセット（ヘッダ）
    ''' </summary>
    ''' <param name="PI_dr">(INP ) データ行</param>
    ''' <param name="PO_Struct">(OUT) 出力情報</param>
    ''' <remarks></remarks>
    Private Sub SetToStructHd(ByRef PI_dr As DataRow, _
                              ByRef PO_Struct As gtypUriHd)
        ' Resetting first matters because the structure is passed ByRef and may be reused. Any
        ' field not assigned below, such as one skipped by a later condition, keeps its Initialize
        ' value rather than data from a previous row.
        PO_Struct.Initialize()

        ' Every column read here must exist in the row and hold a non-null value. A missing column
        ' throws ArgumentException, and DBNull makes CStr, CInt, CDec and CDate throw
        ' InvalidCastException. Trimming strips padding so later string comparisons match.
        PO_Struct.KAISYA_CD = CStr(PI_dr("KAISYA_CD")).Trim
        PO_Struct.DATA_NO = CInt(PI_dr("DATA_NO"))
        PO_Struct.DEN_NO = CInt(PI_dr("DEN_NO"))
        'リース受注伝票番号_8桁　20240924
        PO_Struct.JDATA_NO = CInt(PI_dr("JDATA_NO"))
        PO_Struct.JYU_NO = CStr(PI_dr("JYU_NO")).Trim
        PO_Struct.JMEI_SEQ = CInt(PI_dr("JMEI_SEQ"))
        'リース出荷データ番号_8桁　20240924
        PO_Struct.SYUKKA_DATA_NO = CInt(PI_dr("SYUKKA_DATA_NO"))
        PO_Struct.SETL_YMD = CStr(PI_dr("SETL_YMD")).Trim
        PO_Struct.MON_SIMYMD = CStr(PI_dr("MON_SIMYMD")).Trim
        PO_Struct.DEN_YMD = CStr(PI_dr("DEN_YMD")).Trim
        PO_Struct.SIME_YMD = CStr(PI_dr("SIME_YMD")).Trim
        PO_Struct.SIME_YMD_INIT = CStr(PI_dr("SIME_YMD_INIT")).Trim
        ' CType turns the stored integer into the enum without checking it against the enum's
        ' defined members. A code outside that set is kept as a raw value.
        PO_Struct.KEIJO_FL = CType(PI_dr("KEIJO_FL"), genmKeijoFl)
        PO_Struct.SEQSK_CD = CStr(PI_dr("SEQSK_CD")).Trim
        PO_Struct.TOKSK_CD = CStr(PI_dr("TOKSK_CD")).Trim
        PO_Struct.TOKSK_NM1 = CStr(PI_dr("TOKSK_NM1")).Trim
        PO_Struct.TOKSK_NM2 = CStr(PI_dr("TOKSK_NM2")).Trim
        PO_Struct.GENBA_CD = CStr(PI_dr("GENBA_CD")).Trim
        PO_Struct.GENBA_NM1 = CStr(PI_dr("GENBA_NM1")).Trim
        PO_Struct.GENBA_NM2 = CStr(PI_dr("GENBA_NM2")).Trim
        PO_Struct.TELNO = CStr(PI_dr("TELNO")).Trim
        PO_Struct.GOTANTOU = CStr(PI_dr("GOTANTOU")).Trim
        PO_Struct.GENKAKE_FL = CType(PI_dr("GENKAKE_FL"), genmGenKakeFl)
        PO_Struct.SIME_TYPE = CType(PI_dr("SIME_TYPE"), genmSimeType)
        PO_Struct.TAX_PROC_FL = CType(PI_dr("TAX_PROC_FL"), genmTaxProcFl)
        PO_Struct.START_YMD = CStr(PI_dr("START_YMD")).Trim
        PO_Struct.HAIT_YMD = CStr(PI_dr("HAIT_YMD")).Trim
        PO_Struct.HAIT_TIME = CStr(PI_dr("HAIT_TIME")).Trim
        PO_Struct.HENK_YMD = CStr(PI_dr("HENK_YMD")).Trim
        PO_Struct.HENK_DATA_NO = CInt(PI_dr("HENK_DATA_NO"))
        PO_Struct.KEIZOKU_FL = CInt(PI_dr("KEIZOKU_FL"))
        PO_Struct.RENTAL_FL = CInt(PI_dr("RENTAL_FL"))
        PO_Struct.TOKSK_TNO = CStr(PI_dr("TOKSK_TNO")).Trim
        PO_Struct.TAN_CD = CStr(PI_dr("TAN_CD")).Trim
        PO_Struct.BUKA_CD = CStr(PI_dr("BUKA_CD")).Trim
        PO_Struct.JIGYOU_CD = CStr(PI_dr("JIGYOU_CD")).Trim
        PO_Struct.KENMEI = CStr(PI_dr("KENMEI")).Trim
        PO_Struct.TEKI_CD = CStr(PI_dr("TEKI_CD")).Trim
        PO_Struct.TEKI_NM = CStr(PI_dr("TEKI_NM")).Trim
        PO_Struct.MEMO = CStr(PI_dr("MEMO")).Trim
        PO_Struct.CHECK_FL = CInt(PI_dr("CHECK_FL"))
        PO_Struct.DEN_FL = CInt(PI_dr("DEN_FL"))
        PO_Struct.OKURI_FL = CInt(PI_dr("OKURI_FL"))
        PO_Struct.RABEL_FL = CInt(PI_dr("RABEL_FL"))
        PO_Struct.TOKSK_KESSAN_FL = CInt(PI_dr("TOKSK_KESSAN_FL"))
        ' Unlike most text columns, this value is copied without Trim, so any padding stays in the
        ' field.
        PO_Struct.KESSAN_SETL_YMD = CStr(PI_dr("KESSAN_SETL_YMD"))
        PO_Struct.TENSO_FL = CType(PI_dr("TENSO_FL"), genmTensoFl)
        PO_Struct.SEIQ_FL = CInt(PI_dr("SEIQ_FL"))
        PO_Struct.IMPORT_FL = CInt(PI_dr("IMPORT_FL"))
        PO_Struct.TOTAL_KIN = CDec(PI_dr("TOTAL_KIN"))
        ' The invariant format info keeps "/" and ":" literal whatever the machine culture, and HH
        ' is a 24-hour clock. A value of 2:05:09 PM on 3 Jan 2024 becomes "2024/01/03 14:05:09".
        PO_Struct.TRK_YMD = CDate(PI_dr("TRK_YMD")).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        PO_Struct.MNT_YMD = CDate(PI_dr("MNT_YMD")).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        PO_Struct.CHG_YMD = CDate(PI_dr("CHG_YMD")).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        PO_Struct.INPMAN = CStr(PI_dr("INPMAN")).Trim
        PO_Struct.CNTER = CInt(PI_dr("CNTER"))
        PO_Struct.JyuStartYmd = CStr(PI_dr("JyuStartYmd")).Trim
        '受注終了年月日追加 20231012
        PO_Struct.JyuHaitYmd = CStr(PI_dr("JyuHaitYmd")).Trim
        '現行の保証対象システム変更対応 20230808
        PO_Struct.JyuHosyoFromFl = CType(PI_dr("JyuHosyoFromFl"), genmHosyoFromFl)
        PO_Struct.CNTER_Jyu = CInt(PI_dr("CNTER_Jyu"))
        PO_Struct.M32_CNTER = CInt(PI_dr("M32_CNTER"))
        PO_Struct.M32_TAN_CD = CStr(PI_dr("M32_TAN_CD")).Trim
        PO_Struct.M32_KNG_HSU_FL = CType(PI_dr("M32_KNG_HSU_FL"), genmKngHsuFl)
        PO_Struct.M32_TAX_HSU_FL = CType(PI_dr("M32_TAX_HSU_FL"), genmTaxHsuFl)
        ' This value is also copied without Trim.
        PO_Struct.M32_KAISYU_CD_TUDO = CStr(PI_dr("M32_KAISYU_CD_TUDO"))
        PO_Struct.M32_HOSYO_SEIQ_FL = CType(PI_dr("M32_HOSYO_SEIQ_FL"), genmHosyoSeiqFl)
        ' The field name and the column name differ here. TOKSK_RM is filled from the column
        ' "M32_TOKSK_RM".
        PO_Struct.TOKSK_RM = CStr(PI_dr("M32_TOKSK_RM")).Trim
        PO_Struct.TAN_RM = CStr(PI_dr("TAN_RM")).Trim
        PO_Struct.JIGYOU_RM = CStr(PI_dr("JIGYOU_RM")).Trim
        PO_Struct.INPMAN_RM = CStr(PI_dr("INPMAN_RM")).Trim
    End Sub
    ''' <summary>
    ''' SetToStructBd  :  構造体にデータセット（ボディ）
    ''' </summary>
    ''' <param name="PI_dr">(INP ) データ行</param>
    ''' <param name="PO_BdStruct">(OUT) 出力情報</param>
    ''' <remarks></remarks>
    Private Sub SetToStructBd(ByRef PI_dr As DataRow, _
                              ByRef PO_BdStruct As gtypUriBd)
        ' Resetting the detail structure first means SYUKKA_FL and the three _Other totals stay at
        ' their Initialize values whenever the shipment block below is skipped.
        PO_BdStruct.Initialize()

        PO_BdStruct.MEI_SEQ = CInt(PI_dr("MEI_SEQ"))
        PO_BdStruct.LINE_NO = CInt(PI_dr("LINE_NO"))

        PO_BdStruct.DENKU_CD = CStr(PI_dr("DENKU_CD")).Trim
        ' The row also carries header columns with the same base names. The "Bd_" prefix selects
        ' this detail line's own value, for example Bd_JDATA_NO rather than JDATA_NO.
        PO_BdStruct.JDATA_NO = CInt(PI_dr("Bd_JDATA_NO"))
        PO_BdStruct.JYU_NO = CStr(PI_dr("Bd_JYU_NO")).Trim
        PO_BdStruct.CNTER_Jyu = CInt(PI_dr("Bd_CNTER_Jyu"))
        PO_BdStruct.JMEI_SEQ = CInt(PI_dr("Bd_JMEI_SEQ"))

        PO_BdStruct.JLINE_NO = CInt(PI_dr("Bd_JLINE_NO"))

        PO_BdStruct.SYUKKA_DATA_NO = CInt(PI_dr("Bd_SYUKKA_DATA_NO"))
        PO_BdStruct.HENK_YMD = CStr(PI_dr("Bd_HENK_YMD")).Trim

        PO_BdStruct.HENK_DATA_NO = CInt(PI_dr("Bd_HENK_DATA_NO"))
        PO_BdStruct.KEIZOKU_FL = CInt(PI_dr("Bd_KEIZOKU_FL"))
        PO_BdStruct.RENTAL_FL = CInt(PI_dr("Bd_RENTAL_FL")) '=環境関連契約
        PO_BdStruct.RENT_MEIS_TYPE = CType(PI_dr("RENT_MEIS_TYPE"), genmRentMeisType)
        PO_BdStruct.TUKITANKA_KOTEI_FL = CInt(PI_dr("TUKITANKA_KOTEI_FL"))
        PO_BdStruct.SOUKO_CD = CStr(PI_dr("SOUKO_CD")).Trim
        PO_BdStruct.HIN_CD = CStr(PI_dr("HIN_CD")).Trim
        PO_BdStruct.HIN_NM1 = CStr(PI_dr("HIN_NM1")).Trim
        PO_BdStruct.KIKAKU = CStr(PI_dr("KIKAKU")).Trim
        PO_BdStruct.HIN_SYU_CD = CStr(PI_dr("HIN_SYU_CD")).Trim
        PO_BdStruct.KAZEI_CD = CStr(PI_dr("KAZEI_CD")).Trim
        PO_BdStruct.ZEIRIT = CInt(PI_dr("ZEIRIT"))
        PO_BdStruct.SUR = CDec(PI_dr("SUR"))
        PO_BdStruct.TANI_NM = CStr(PI_dr("TANI_NM")).Trim
        PO_BdStruct.TUKISU = CDec(PI_dr("TUKISU"))
        PO_BdStruct.NISSU = CDec(PI_dr("NISSU"))
        PO_BdStruct.OFF_YMD = CStr(PI_dr("OFF_YMD")).Trim
        ' This must run after OFF_YMD is assigned, because the trimmed string is split on spaces
        ' by Com06_StrToList to build OFF_YMD_Lst.
        PO_BdStruct.OFF_YMD_Lst = Com06_StrToList(PO_BdStruct.OFF_YMD, " ")
        '断り対応　20240116
        PO_BdStruct.NISSU_HOSYO_NASI = CDec(PI_dr("NISSU_HOSYO_NASI"))
        PO_BdStruct.TANKA = CDec(PI_dr("TANKA"))
        PO_BdStruct.KIN = CDec(PI_dr("KIN"))
        PO_BdStruct.ZEIOFF = CDec(PI_dr("ZEIOFF"))
        PO_BdStruct.ZEI = CDec(PI_dr("ZEI"))
        PO_BdStruct.IKKATUZEI = CDec(PI_dr("IKKATUZEI"))
        PO_BdStruct.GENTANKA = CDec(PI_dr("GENTANKA"))
        PO_BdStruct.GENKA = CDec(PI_dr("GENKA"))
        PO_BdStruct.GEN_ZEIOFF = CDec(PI_dr("GEN_ZEIOFF"))
        PO_BdStruct.GEN_ZEI = CDec(PI_dr("GEN_ZEI"))
        PO_BdStruct.HAIT_KBN = CStr(PI_dr("HAIT_KBN")).Trim
        PO_BdStruct.KIKAN_FROM = CStr(PI_dr("KIKAN_FROM")).Trim
        PO_BdStruct.KIKAN_TO = CStr(PI_dr("KIKAN_TO")).Trim
        PO_BdStruct.BIKOU = CStr(PI_dr("BIKOU")).Trim
        PO_BdStruct.SIRSK_CD = CStr(PI_dr("SIRSK_CD")).Trim
        PO_BdStruct.SIR_DATA_NO = CInt(PI_dr("SIR_DATA_NO"))
        PO_BdStruct.SET_OYAKO_FL = CType(PI_dr("SET_OYAKO_FL"), genmSetOyakoFl)
        PO_BdStruct.CHECK_MK = CInt(PI_dr("CHECK_MK"))
        PO_BdStruct.TRK_YMD = CDate(PI_dr("Bd_TRK_YMD")).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        PO_BdStruct.MNT_YMD = CDate(PI_dr("Bd_MNT_YMD")).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        PO_BdStruct.CHG_YMD = CDate(PI_dr("Bd_CHG_YMD")).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)

        PO_BdStruct.INPMAN = CStr(PI_dr("Bd_INPMAN")).Trim
        PO_BdStruct.CNTER = CInt(PI_dr("Bd_CNTER"))

        PO_BdStruct.JyuHinSyuCd = CStr(PI_dr("JyuHinSyuCd")).Trim
        PO_BdStruct.JyuSur = CDec(PI_dr("JyuSur"))
        PO_BdStruct.JyuTanka = CDec(PI_dr("JyuTanka"))
        PO_BdStruct.JyuTankaHiwari = CDec(PI_dr("JyuTankaHiwari"))
        PO_BdStruct.JyuKirikaeNissu = CInt(PI_dr("JyuKirikaeNissu"))
        PO_BdStruct.JyuKin = CDec(PI_dr("JyuKin"))
        PO_BdStruct.JyuGentanka = CDec(PI_dr("JyuGentanka"))
        PO_BdStruct.JyuGenka = CDec(PI_dr("JyuGenka"))
        PO_BdStruct.JyuStartYmd = CStr(PI_dr("Bd_JyuStartYmd")).Trim
        PO_BdStruct.JyuHenkKbn = CStr(PI_dr("JyuHenkKbn")).Trim
        PO_BdStruct.JyuTukisu = CDec(PI_dr("JyuTukisu"))
        PO_BdStruct.JyuNissu = CDec(PI_dr("JyuNissu"))
        PO_BdStruct.JyuHosyoNissu = CDec(PI_dr("JyuHosyoNissu"))
        PO_BdStruct.JyuBikou = CStr(PI_dr("JyuBikou")).Trim
        '出荷フラグ 20240328
        If CInt(PI_dr("KEIZOKU_FL")) = 0 Then
            PO_BdStruct.SYUKKA_FL = CType(PI_dr("SYUKKA_FL"), genmSyukkaFl)
            ' SyukkaCnt is tested as a Decimal but converted with CInt below. When it is 0, the
            ' _Other fields keep their reset values.
            If CDec(PI_dr("SyukkaCnt")) <> 0 Then
                ' The aggregates include this line, so its share is taken out to leave the totals
                ' for the other lines. With SyukkaCnt 3, SyukkaSur 10, SUR 4, SyukkaKin 5000 and
                ' KIN 2000, the results are 2 lines, quantity 6 and amount 3000.
                PO_BdStruct.SyukkaCnt_Other = CInt(PI_dr("SyukkaCnt")) - 1
                PO_BdStruct.SyukkaSur_Other = CDec(PI_dr("SyukkaSur")) - CDec(PI_dr("SUR"))
                PO_BdStruct.SyukkaKin_Other = CDec(PI_dr("SyukkaKin")) - CDec(PI_dr("KIN"))
            End If
        End If
        ' The odometer readings are read with CInt. A stored value with a fraction is rounded to
        ' the nearest integer, with halves going to the even number.
        PO_BdStruct.ODOMETER_START = CInt(PI_dr("ODOMETER_START"))
        PO_BdStruct.ODOMETER_END = CInt(PI_dr("ODOMETER_END"))
        PO_BdStruct.Syukka_OFF_YMD = CStr(PI_dr("Syukka_OFF_YMD")).Trim

        ' No columns feed the two nested line structures in this routine. They are only reset, so
        ' nothing from an earlier use of PO_BdStruct remains in them.
        PO_BdStruct.KihonLine.Initialize()
        PO_BdStruct.HosyoLine.Initialize()

        PO_BdStruct.DENKU_RM = CStr(PI_dr("DENKU_RM")).Trim
        PO_BdStruct.SOUKO_RM = CStr(PI_dr("SOUKO_RM")).Trim
        PO_BdStruct.HIN_SYU_RM = CStr(PI_dr("HIN_SYU_RM")).Trim
        ' HIN_SYU_BNR is cast to genmHinSyuBnr the same way as the other code columns, with no
        ' range check.
        PO_BdStruct.HIN_SYU_BNR = CType(PI_dr("HIN_SYU_BNR"), genmHinSyuBnr)
        PO_BdStruct.KAZEI_RM = CStr(PI_dr("KAZEI_RM")).Trim
        PO_BdStruct.SIRSK_RM = CStr(PI_dr("SIRSK_RM")).Trim
        PO_BdStruct.Hin_JIGYOU_CD = CStr(PI_dr("Hin_JIGYOU_CD")).Trim
        PO_BdStruct.Hin_KAZEI_URICD = CStr(PI_dr("Hin_KAZEI_URICD")).Trim
        PO_BdStruct.Hin_KAZEI_SIRCD = CStr(PI_dr("Hin_KAZEI_SIRCD")).Trim
        PO_BdStruct.Hin_KAZEI_URICD_HOSYO = CStr(PI_dr("Hin_KAZEI_URICD_HOSYO")).Trim

        '保証料計算用 20240328
        PO_BdStruct.Hin_HOSYO_TYPE_FL = CType(PI_dr("Hin_HOSYO_TYPE_FL"), genmHosyoTypeFl) '保証料区分
        ' CInt rounds any fractional rate stored in this column.
        PO_BdStruct.Hin_HOSYO_RITU = CInt(PI_dr("Hin_HOSYO_RITU")) '保証料率
        PO_BdStruct.Hin_HGEN_TNK_NUKI = CDec(PI_dr("Hin_HGEN_TNK_NUKI")) '変動減額単価（抜）
        PO_BdStruct.Hin_HGEN_TNK_NUKI_RENT = CDec(PI_dr("Hin_HGEN_TNK_NUKI_RENT")) '変動減額単価（抜）（レンタル）
        PO_BdStruct.Hin_HGEN_TNK_NUKI_HI = CDec(PI_dr("Hin_HGEN_TNK_NUKI_HI")) '変動減額単価（抜）（１日）
        PO_BdStruct.Hin_HGEN_TNK_NUKI_TUKI = CDec(PI_dr("Hin_HGEN_TNK_NUKI_TUKI")) '変動減額単価（抜）（１月）
        PO_BdStruct.Hin_HGEN_TNK_NUKI_KIHON = CDec(PI_dr("Hin_HGEN_TNK_NUKI_KIHON")) '変動減額単価（抜）（買取基本）
        PO_BdStruct.Hin_HGEN_TNK_NUKI_HOSYO = CDec(PI_dr("Hin_HGEN_TNK_NUKI_HOSYO")) '変動減額単価（抜）（買取保証）
        PO_BdStruct.Hin_HURI_TNK_NUKI_KIHON = CDec(PI_dr("Hin_HURI_TNK_NUKI_KIHON")) '不足額単価（買取基本）
        PO_BdStruct.Hin_MESSON_TNK_NUKI = CDec(PI_dr("Hin_MESSON_TNK_NUKI")) '目減額（金額）
        PO_BdStruct.Hin_TANI_JUR = CDec(PI_dr("Hin_TANI_JUR")) '単位重量
        PO_BdStruct.Hin_ZAIKO_YOUHI = CType(PI_dr("Hin_ZAIKO_YOUHI"), genmZaikoYouhi) '在庫用品
        ' The flag becomes True only when the stored value is exactly 1. Any other value, such as
        ' 0 or 2, gives False.
        PO_BdStruct.Hin_TANPIN_FL = (CInt(PI_dr("Hin_TANPIN_FL")) = 1) '単品フラグ
        PO_BdStruct.Hin_GENKA_HOU = CType(PI_dr("Hin_GENKA_HOU"), genmGenkaHou) '原価計算法
    End Sub

#End Region

End Class
