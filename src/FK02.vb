' FK02 — master look-ups (item, site, payer) into global record variables. Module:
' FK02_Search_Genba/gusrFK02_Genba are used unqualified.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Reflection

Public Module FK02

    ''' <summary>Usage-state filter of a master look-up / code box.</summary>
    Public Enum FK02Siyokbn
        SiyoAll = 0 ' all records
        SiyoOn = 1  ' records in use only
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
        ''' <summary>Numeric/enum (Strict On).</summary>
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

    ''' <summary>Looks up an item into gusrFK02_Hin; 0 found, 15 not found, other = error.
    ''' 品目マスタ M52_HIN を読み、gusrFK02_Hin の各項目に同名の列の値を入れる。siyo = SiyoOn のときは使用中
    ''' （SIYO_KBN = SiyoOn）のみ。flag・ctl は画面表示用（呼出し元はすべて False, Nothing）。</summary>
    Public Function FK02_Search_Hin(ByVal hinCd As String, ByVal flag As Boolean, ByVal ctl As Object, ByVal siyo As FK02Siyokbn) As Integer
        Dim w_Rec As New gtypFK02Hin
        Dim w_Ret As Integer = SearchOne("SELECT * FROM M52_HIN WHERE KAISYA_CD = @p0 AND HIN_CD = @p1",
                                         New Object() {FK01.gstrKaiCd, hinCd}, siyo, w_Rec)
        gusrFK02_Hin = w_Rec
        Return w_Ret
    End Function

    ''' <summary>Looks up a site into gusrFK02_Genba; 0 found, 15 not found/deleted.
    ''' 現場マスタ M33_GENBA（得意先コード＋現場コード）。</summary>
    Public Function FK02_Search_Genba(ByVal tokskCd As String, ByVal genbaCd As String, ByVal flag As Boolean, ByVal siyo As FK02Siyokbn) As Integer
        Dim w_Rec As New gtypFK02Genba
        Dim w_Ret As Integer = SearchOne("SELECT * FROM M33_GENBA WHERE KAISYA_CD = @p0 AND TOKSK_CD = @p1 AND GENBA_CD = @p2",
                                         New Object() {FK01.gstrKaiCd, tokskCd, genbaCd}, siyo, w_Rec)
        gusrFK02_Genba = w_Rec
        Return w_Ret
    End Function

    ''' <summary>Looks up a payer into gusrFK02_Seqsk.
    ''' 請求先 = 得意先マスタ M32_TOKSK の TOKSK_CD。0 = あり、15 = なし、-255 = エラー。opt は未使用（呼出し元は ""）。</summary>
    Public Function FK02_Search_Seqsk(ByVal seqskCd As String, ByVal flag As Boolean, ByVal siyo As FK02Siyokbn, ByVal opt As String) As Integer
        Dim w_Rec As New gtypFK02Seqsk
        Dim w_Ret As Integer = SearchOne("SELECT * FROM M32_TOKSK WHERE KAISYA_CD = @p0 AND TOKSK_CD = @p1",
                                         New Object() {FK01.gstrKaiCd, seqskCd}, siyo, w_Rec)
        gusrFK02_Seqsk = w_Rec
        Return w_Ret
    End Function

    ''' <summary>マスタを 1 件読み、構造体の各項目に同名の列の値を入れる（列のない項目・NULL は初期値のまま）。
    ''' 0 = あり、15 = なし（siyo = SiyoOn で SIYO_KBN が使用中でないときも）、-255 = エラー。</summary>
    Private Function SearchOne(Of T)(ByVal sql As String, ByVal prms() As Object, ByVal siyo As FK02Siyokbn, ByRef rec As T) As Integer
        Dim w_Ds As New DataSet
        Try
            Select Case FK01.gcnnMain.ExecuteAdapter(sql, w_Ds, "", prms)
                Case Com01Def.Com01Err.Ok
                Case Com01Def.Com01Err.Inv
                    Return 15
                Case Else
                    Return -255
            End Select
            Dim w_Row As DataRow = w_Ds.Tables(0).Rows(0)
            If siyo = FK02Siyokbn.SiyoOn AndAlso w_Row.Table.Columns.Contains("SIYO_KBN") AndAlso Not IsDBNull(w_Row("SIYO_KBN")) _
               AndAlso CInt(w_Row("SIYO_KBN")) <> FKDef.genmSiyoKbn.SiyoOn Then
                Return 15
            End If
            Dim w_Box As ValueType = CType(CObj(rec), ValueType)
            For Each w_Fld As FieldInfo In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If Not w_Row.Table.Columns.Contains(w_Fld.Name) OrElse IsDBNull(w_Row(w_Fld.Name)) Then Continue For
                Dim w_Val As Object = w_Row(w_Fld.Name)
                If w_Fld.FieldType Is GetType(String) Then
                    w_Fld.SetValue(w_Box, CStr(w_Val).Trim())
                ElseIf w_Fld.FieldType.IsEnum Then
                    w_Fld.SetValue(w_Box, [Enum].ToObject(w_Fld.FieldType, CInt(w_Val)))
                Else
                    w_Fld.SetValue(w_Box, Convert.ChangeType(w_Val, w_Fld.FieldType))
                End If
            Next
            rec = CType(CObj(w_Box), T)
            Return 0
        Catch ex As Exception
            Return -255
        Finally
            w_Ds.Dispose()
        End Try
    End Function

End Module
