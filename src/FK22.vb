' FK22 — per tax-rate totals and slip-level tax . Module: gtypTotalByZeirit is used unqualified
' (CLS_D11_Uri.18.vb:313).
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Public Module FK22

    ''' <summary>Totals of one (KAZEI_CD, ZEIRIT) group (CLS_D11_Uri.18.vb:395-417).</summary>
    Public Structure gtypTotalByZeirit
        Public KAZEI_CD As String
        Public ZEIRIT As Integer
        ''' <summary>Slip-level tax of the group.</summary>
        Public IKKATUZEI As Decimal
        ''' <summary>Rounding remainder to put on a line.</summary>
        Public HasuuZei As Decimal
    End Structure

    ''' <summary>Adds one line's amounts to the matching (kazeiCd, zeirit) group of lst (CLS_D11_Uri.18.vb:371).</summary>
    Public Sub FK22_AddToTotalByZeirit(ByRef lst As List(Of gtypTotalByZeirit), ByVal kazeiCd As String, ByVal kazeiRm As String,
                                       ByVal zeirit As Integer, ByVal kin As Decimal, ByVal zeioff As Decimal, ByVal zei As Decimal)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Computes IKKATUZEI and HasuuZei of each group for the tax mode (CLS_D11_Uri.18.vb:383/386).</summary>
    Public Sub FK22_CalcDenpyoZei(ByVal taxProcFl As FKDef.genmTaxProcFl, ByVal taxHsuFl As FKDef.genmTaxHsuFl,
                                  ByRef lst As List(Of gtypTotalByZeirit), ByVal flag As Boolean)
        Throw New NotImplementedException()
    End Sub

End Module
