' FK02 — master look-ups (item, site, payer) into global record variables . Module:
' FK02_Search_Genba/gusrFK02_Genba are used unqualified (CLS_D11_Uri.5.vb:168/182).
Option Strict On
Option Explicit On

Imports System

Public Module FK02

    ''' <summary>Usage-state filter of a master look-up / code box.</summary>
    Public Enum FK02Siyokbn
        SiyoAll = 0 ' GUESS (all records)
        SiyoOn = 1  ' GUESS (records in use only; FRM_DL18_001.Designer.vb txtSeqskCdFr)
    End Enum

    ''' <summary>Item master record (M52_HIN) filled by FK02_Search_Hin. Prices are tax-excluded (NUKI).</summary>
    Public Structure gtypFK02Hin
        Public HIN_SYU_CD As String
        Public KAKERITU_YOUHI As FKDef.genmKakerituYouhi
        Public HURI_TNK_NUKI As Decimal
        Public URI_TNK1_NUKI As Decimal
        Public URI_TNK2_NUKI As Decimal
        Public URI_TNK3_NUKI As Decimal
        Public URI_TNK4_NUKI As Decimal
        Public HGEN_TNK_NUKI As Decimal
        Public MESSON_TNK_NUKI As Decimal
        Public HSIR_TNK_NUKI As Decimal
        Public HURI_TNK_NUKI_RENT As Decimal
        Public URI_TNK1_NUKI_RENT As Decimal
        Public URI_TNK2_NUKI_RENT As Decimal
        Public URI_TNK3_NUKI_RENT As Decimal
        Public URI_TNK4_NUKI_RENT As Decimal
        Public HGEN_TNK_NUKI_RENT As Decimal
        Public HURI_TNK_NUKI_HI As Decimal
        Public URI_TNK1_NUKI_HI As Decimal
        Public URI_TNK2_NUKI_HI As Decimal
        Public URI_TNK3_NUKI_HI As Decimal
        Public URI_TNK4_NUKI_HI As Decimal
        Public HGEN_TNK_NUKI_HI As Decimal
        Public HURI_TNK_NUKI_TUKI As Decimal
        Public URI_TNK1_NUKI_TUKI As Decimal
        Public URI_TNK2_NUKI_TUKI As Decimal
        Public URI_TNK3_NUKI_TUKI As Decimal
        Public URI_TNK4_NUKI_TUKI As Decimal
        Public HGEN_TNK_NUKI_TUKI As Decimal
        Public HURI_TNK_NUKI_KIHON As Decimal
        Public URI_TNK1_NUKI_KIHON As Decimal
        Public URI_TNK2_NUKI_KIHON As Decimal
        Public URI_TNK3_NUKI_KIHON As Decimal
        Public URI_TNK4_NUKI_KIHON As Decimal
        Public HURI_TNK_NUKI_HOSYO As Decimal
        Public URI_TNK1_NUKI_HOSYO As Decimal
        Public URI_TNK2_NUKI_HOSYO As Decimal
        Public URI_TNK3_NUKI_HOSYO As Decimal
        Public URI_TNK4_NUKI_HOSYO As Decimal
    End Structure

    ''' <summary>Site master record (M33_GENBA) filled by FK02_Search_Genba.</summary>
    Public Structure gtypFK02Genba
        ''' <summary>Numeric/enum (Strict On CLS_D11_Uri.5.vb:182).</summary>
        Public SIYO_KBN As FKDef.genmSiyoKbn
    End Structure

    ''' <summary>Payer master record (M32_TOKSK) filled by FK02_Search_Seqsk.</summary>
    Public Structure gtypFK02Seqsk
        Public TAX_PROC_FL As FKDef.genmTaxProcFl
        Public TAX_GENBA_BETU As FKDef.genmTaxGenbaBetu
    End Structure

    ''' <summary>Last item looked up.</summary>
    Public gusrFK02_Hin As gtypFK02Hin
    ''' <summary>Last site looked up.</summary>
    Public gusrFK02_Genba As gtypFK02Genba
    ''' <summary>Last payer looked up.</summary>
    Public gusrFK02_Seqsk As gtypFK02Seqsk

    ''' <summary>Looks up an item into gusrFK02_Hin; 0 found, 15 not found, other = error (FK23Uri.vb:86, FK08.vb:549).</summary>
    Public Function FK02_Search_Hin(ByVal hinCd As String, ByVal flag As Boolean, ByVal ctl As Object, ByVal siyo As FK02Siyokbn) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Looks up a site into gusrFK02_Genba; 0 found, 15 not found/deleted (CLS_D11_Uri.4.vb:449).</summary>
    Public Function FK02_Search_Genba(ByVal tokskCd As String, ByVal genbaCd As String, ByVal flag As Boolean, ByVal siyo As FK02Siyokbn) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Looks up a payer into gusrFK02_Seqsk (MDL_FK26_SEIQ.vb:829, FRM_DL18_001.5.vb:31; result ignored there).</summary>
    Public Function FK02_Search_Seqsk(ByVal seqskCd As String, ByVal flag As Boolean, ByVal siyo As FK02Siyokbn, ByVal opt As String) As Integer
        Throw New NotImplementedException()
    End Function

End Module
