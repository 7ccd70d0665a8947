' Com07 — rounding and tax calculation. Module: its members are used unqualified.
Option Strict On
Option Explicit On

Imports System

Public Module Com07

    ''' <summary>端数処理区分。FKDef.genmKngHsuFl / genmTaxHsuFl をそのまま CType で変換して渡される
    ''' ので、値はそれらと一致させる（0 = 切捨て：ISNULL(M32.KNG_HSU_FL, 0) の既定値が Down）。</summary>
    Public Enum Com07_RoundKbn
        Down = 0   ' 切捨て（genmKngHsuFl.Down / genmTaxHsuFl.Down と同値）
        UpDown = 1 ' 四捨五入（genmKngHsuFl.UpDown と同値）
    End Enum

    ''' <summary>COM07_CalcZeiOff の税計算区分</summary>
    Public Enum Com07_Zeikbn
        Soto = 1 ' 外税：金額は税抜額、税額 = 金額 × 税率
    End Enum

    ''' <summary>value を小数 digits 桁に kbn の方法で丸める。
    ''' flag = True：負数は絶対値で丸めて符号を戻す（−1.5 → −2 のように 0 を中心に対称）。
    ''' flag = False：数直線どおりに丸める（切捨て = 小さい方、四捨五入 = +0.5 して切捨て）。</summary>
    Public Function COM07_RoundDecimal(ByVal value As Decimal, ByVal digits As Integer, ByVal kbn As Com07_RoundKbn, ByVal flag As Boolean) As Decimal
        Dim w_Scale As Decimal = 1D
        For i As Integer = 1 To digits
            w_Scale *= 10D
        Next
        Dim w_Sign As Integer = 1
        Dim w_Val As Decimal = value * w_Scale
        If flag AndAlso w_Val < 0D Then
            ' 絶対値で丸める
            w_Sign = -1
            w_Val = -w_Val
        End If
        Select Case kbn
            Case Com07_RoundKbn.UpDown
                w_Val = Decimal.Floor(w_Val + 0.5D)
            Case Else
                w_Val = Decimal.Floor(w_Val)
        End Select
        Return w_Sign * w_Val / w_Scale
    End Function

    ''' <summary>金額 kin を税率 zeirit(%) で税抜額と税額に分ける。外税：税抜額 = kin、税額 = kin × zeirit / 100 を
    ''' roundKbn で円未満処理（負の金額は絶対値で処理）。</summary>
    Public Sub COM07_CalcZeiOff(ByVal kin As Decimal, ByVal zeirit As Integer, ByVal kbn As Com07_Zeikbn, ByVal roundKbn As Com07_RoundKbn,
                                ByRef zeioff As Decimal, ByRef zei As Decimal)
        ' 税計算区分は外税のみ（呼出し元が使う区分）
        zeioff = kin
        zei = COM07_RoundDecimal(kin * zeirit / 100D, 0, roundKbn, True)
    End Sub

End Module
