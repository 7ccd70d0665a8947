' FK22 — per tax-rate totals and slip-level tax. Module: gtypTotalByZeirit is used unqualified.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

''' <summary>
''' Lines are first grouped by FK22_AddToTotalByZeirit. FK22_CalcDenpyoZei is then called with flag
''' False to set IKKATUZEI, and again with flag True to derive HasuuZei from that stored IKKATUZEI.
''' </summary>
Public Module FK22

    ''' <summary>Totals of one (KAZEI_CD, ZEIRIT) group.</summary>
    Public Structure gtypTotalByZeirit
        Public KAZEI_CD As String
        Public KAZEI_RM As String
        Public ZEIRIT As Integer
        ''' <summary>金額合計</summary>
        Public KIN As Decimal
        ''' <summary>税抜額合計</summary>
        Public ZEIOFF As Decimal
        ''' <summary>明細税額合計</summary>
        Public ZEI As Decimal
        ''' <summary>Slip-level tax of the group.</summary>
        Public IKKATUZEI As Decimal
        ''' <summary>Rounding remainder to put on a line.</summary>
        Public HasuuZei As Decimal
    End Structure

    ''' <summary>Adds one line's amounts to the matching (kazeiCd, zeirit) group of lst.
    ''' 課税区分が空の行（存在しない基本料行・補償料行）は集計しない。</summary>
    Public Sub FK22_AddToTotalByZeirit(ByRef lst As List(Of gtypTotalByZeirit), ByVal kazeiCd As String, ByVal kazeiRm As String,
                                       ByVal zeirit As Integer, ByVal kin As Decimal, ByVal zeioff As Decimal, ByVal zei As Decimal)
        Dim w_Cd As String = If(kazeiCd, "").Trim()
        ' A Nothing or blank tax code is skipped, so such a line adds nothing to any group and
        ' never creates one.
        If w_Cd = "" Then Return
        If lst Is Nothing Then lst = New List(Of gtypTotalByZeirit)
        For i As Integer = 0 To lst.Count - 1
            ' Matching compares the trimmed code exactly and case-sensitively. The KAZEI_RM of a
            ' group's first line is kept, and later lines' names are ignored.
            If lst(i).KAZEI_CD = w_Cd AndAlso lst(i).ZEIRIT = zeirit Then
                ' The structure is copied out, changed and stored back, because changing a field
                ' of lst(i) directly would not update the list element.
                Dim w_Tot As gtypTotalByZeirit = lst(i)
                w_Tot.KIN += kin
                w_Tot.ZEIOFF += zeioff
                w_Tot.ZEI += zei
                lst(i) = w_Tot
                Return
            End If
        Next
        Dim w_New As New gtypTotalByZeirit
        w_New.KAZEI_CD = w_Cd
        w_New.KAZEI_RM = If(kazeiRm, "").Trim()
        w_New.ZEIRIT = zeirit
        w_New.KIN = kin
        w_New.ZEIOFF = zeioff
        w_New.ZEI = zei
        lst.Add(w_New)
    End Sub

    ''' <summary>伝票単位の消費税を税率毎に計算する。
    ''' flag = False：伝票消費税 IKKATUZEI を計算する（DenSoto = 税抜合計×税率、DenUti = 金額合計の内税分、
    ''' DenMeisaiSoto = 明細税額の合計、その他の区分は伝票消費税なし = 0）。
    ''' flag = True：伝票消費税と明細税額合計の差（端数 HasuuZei = IKKATUZEI − ZEI）を求める。伝票単位でない区分は 0。
    ''' 端数処理は taxHsuFl（Com07_RoundKbn と同値）、負の金額は絶対値で処理する。</summary>
    Public Sub FK22_CalcDenpyoZei(ByVal taxProcFl As FKDef.genmTaxProcFl, ByVal taxHsuFl As FKDef.genmTaxHsuFl,
                                  ByRef lst As List(Of gtypTotalByZeirit), ByVal flag As Boolean)
        If lst Is Nothing Then Return
        ' The cast relies on genmTaxHsuFl sharing its numeric values with Com07_RoundKbn.
        Dim w_Rnd As Com07.Com07_RoundKbn = CType(CInt(taxHsuFl), Com07.Com07_RoundKbn)
        For i As Integer = 0 To lst.Count - 1
            Dim w_Tot As gtypTotalByZeirit = lst(i)
            Dim w_IsDen As Boolean = (taxProcFl = FKDef.genmTaxProcFl.DenSoto OrElse taxProcFl = FKDef.genmTaxProcFl.DenUti _
                                      OrElse taxProcFl = FKDef.genmTaxProcFl.DenMeisaiSoto)
            If flag = False Then
                Select Case taxProcFl
                    Case FKDef.genmTaxProcFl.DenSoto
                        ' Example: ZEIOFF 1000 at ZEIRIT 10 gives 100 before rounding to whole
                        ' units.
                        w_Tot.IKKATUZEI = Com07.COM07_RoundDecimal(w_Tot.ZEIOFF * w_Tot.ZEIRIT / 100D, 0, w_Rnd, True)
                    Case FKDef.genmTaxProcFl.DenUti
                        ' 内税：金額合計に含まれる税額
                        w_Tot.IKKATUZEI = Com07.COM07_RoundDecimal(w_Tot.KIN * w_Tot.ZEIRIT / (100D + w_Tot.ZEIRIT), 0, w_Rnd, True)
                    Case FKDef.genmTaxProcFl.DenMeisaiSoto
                        w_Tot.IKKATUZEI = w_Tot.ZEI
                    Case Else
                        w_Tot.IKKATUZEI = 0D
                End Select
            Else
                ' Example: IKKATUZEI 100 and line taxes summing to 99 give HasuuZei 1. Without an
                ' earlier False pass, IKKATUZEI is 0 and HasuuZei becomes −ZEI.
                w_Tot.HasuuZei = If(w_IsDen, w_Tot.IKKATUZEI - w_Tot.ZEI, 0D)
            End If
            ' Writing the copy back is what makes either pass's result visible in lst.
            lst(i) = w_Tot
        Next
    End Sub

End Module
