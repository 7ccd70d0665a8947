' CLS_M23_Kaisyu — collection/payment-method master (M23) access class .
Option Strict On
Option Explicit On

Imports System

Public Class CLS_M23_Kaisyu

    ''' <summary>One M23 row (collection method for an amount band).</summary>
    Public Structure gtypKaisyu
        Public HAIBUN_HOU_FL As FKDef.genmHaibunHouFl
        Public KIJUN_KIN As Decimal
        Public HAIBUN_RITU As Decimal
        Public KAISYU_SYU_FL_1 As FKDef.genmKaisyuSyuFl
        Public KAISYU_MON_1 As Integer
        Public KAISYU_DAY_1 As Integer
        Public KAISYU_SYU_FL_2 As FKDef.genmKaisyuSyuFl
        Public KAISYU_MON_2 As Integer
        Public KAISYU_DAY_2 As Integer
        ''' <summary>Resets the fields (CLS_D11_Uri.19.vb:501).</summary>
        Public Sub Initialize()
            Throw New NotImplementedException()
        End Sub
    End Structure

    ''' <summary>Uses the caller's connection (and its transaction) (CLS_D11_Uri.18.vb:585, FK23Uri.vb:59).</summary>
    Public Sub New(ByRef com As Com01)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>The M23 row of kaisyuCd whose amount band contains amount; 0 = found, 15 = none (CLS_D11_Uri.18.vb:613).</summary>
    Public Function GetOneKaisyu(ByVal kaisyuCd As String, ByVal amount As Decimal, ByRef rec As gtypKaisyu, ByRef errMsg As String) As Integer
        Throw New NotImplementedException()
    End Function

End Class
