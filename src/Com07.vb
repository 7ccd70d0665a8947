' Com07 — rounding and tax calculation . Module: its members are used unqualified (FK23Uri.6.vb, FK08.vb,
' CLS_D11_Uri.8.vb).
Option Strict On
Option Explicit On

Imports System

Public Module Com07

    ''' <summary>Rounding mode. FKDef.genmKngHsuFl / genmTaxHsuFl are cast to it (FK23Uri.6.vb:196/580),
    ''' so the numeric values must match theirs.</summary>
    Public Enum Com07_RoundKbn
        UpDown = 1 ' GUESS (round half up; must equal FKDef.genmKngHsuFl.UpDown)
    End Enum

    ''' <summary>Tax calculation kind of COM07_CalcZeiOff.</summary>
    Public Enum Com07_Zeikbn
        Soto = 1 ' GUESS (exclusive tax)
    End Enum

    ''' <summary>Rounds value to digits decimals with kbn. flag: True for amounts, False for unit prices
    ''' (meaning unknown). Decimal result (callers wrap it in CDec).</summary>
    Public Function COM07_RoundDecimal(ByVal value As Decimal, ByVal digits As Integer, ByVal kbn As Com07_RoundKbn, ByVal flag As Boolean) As Decimal
        Throw New NotImplementedException()
    End Function

    ''' <summary>Splits kin at zeirit % into pre-tax amount and tax (ByRef Decimal: Strict On FK23Uri.6.vb:580).</summary>
    Public Sub COM07_CalcZeiOff(ByVal kin As Decimal, ByVal zeirit As Integer, ByVal kbn As Com07_Zeikbn, ByVal roundKbn As Com07_RoundKbn,
                                ByRef zeioff As Decimal, ByRef zei As Decimal)
        Throw New NotImplementedException()
    End Sub

End Module
