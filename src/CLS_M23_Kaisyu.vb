' CLS_M23_Kaisyu — collection/payment-method master (M23) access class .
Option Strict On
Option Explicit On

Imports System
Imports System.Data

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
        ''' <summary>Resets the fields.</summary>
        Public Sub Initialize()
            ' Gives a known empty record: both collection types and the allocation method become
            ' Nasi, and every amount, rate, month and day becomes 0.
            HAIBUN_HOU_FL = FKDef.genmHaibunHouFl.Nasi
            KIJUN_KIN = 0D
            HAIBUN_RITU = 0D
            KAISYU_SYU_FL_1 = FKDef.genmKaisyuSyuFl.Nasi
            KAISYU_MON_1 = 0
            KAISYU_DAY_1 = 0
            KAISYU_SYU_FL_2 = FKDef.genmKaisyuSyuFl.Nasi
            KAISYU_MON_2 = 0
            KAISYU_DAY_2 = 0
        End Sub
    End Structure

    '呼出し元の接続（トランザクションも共有する）
    Private m_Com01 As Com01

    ''' <summary>Uses the caller's connection (and its transaction).</summary>
    Public Sub New(ByRef com As Com01)
        ' Only the reference is kept; this class never opens, commits or disposes the connection,
        ' so the caller owns its lifetime.
        m_Com01 = com
    End Sub

    ''' <summary>The M23 row of kaisyuCd whose amount band contains amount; 0 = found, 15 = none.
    ''' 金額帯は KIN_FROM 以上 KIN_TO 以下。複数該当するときは KIN_FROM の大きい方。-255 = エラー。</summary>
    Public Function GetOneKaisyu(ByVal kaisyuCd As String, ByVal amount As Decimal, ByRef rec As gtypKaisyu, ByRef errMsg As String) As Integer
        Dim w_Ds As New DataSet
        Try
            errMsg = ""
            Dim w_Sql As String = "SELECT HAIBUN_HOU_FL, KIJUN_KIN, HAIBUN_RITU, KAISYU_SYU_FL_1, KAISYU_MON_1, KAISYU_DAY_1, " &
                                  "KAISYU_SYU_FL_2, KAISYU_MON_2, KAISYU_DAY_2 FROM M23_KAISYU " &
                                  "WHERE KAISYA_CD = @p0 AND KAISYU_CD = @p1 AND KIN_FROM <= @p2 AND KIN_TO >= @p2 ORDER BY KIN_FROM DESC"
            ' @p2 appears twice in the SQL but is bound once. ORDER BY KIN_FROM DESC puts the band
            ' with the highest start first: with bands 0–99999 and 50000–99999, an amount of 60000
            ' matches both and the 50000 row is read.
            Select Case m_Com01.ExecuteAdapter(w_Sql, w_Ds, "", New Object() {FK01.gstrKaiCd, kaisyuCd, amount})
                Case Com01Def.Com01Err.Ok
                ' Inv means zero rows, so no band covers the amount; rec is left exactly as the
                ' caller passed it.
                Case Com01Def.Com01Err.Inv
                    Return 15
                Case Else
                    errMsg = "回収方法マスタの読込に失敗しました。"
                    Return -255
            End Select
            ' Ok from ExecuteAdapter means Fill returned at least one row, so Rows(0) exists; any
            ' further matching rows are ignored.
            With w_Ds.Tables(0).Rows(0)
                ' A NULL in any of these columns makes CInt or CDec throw, and the Catch turns
                ' that into -255 with the exception text in errMsg.
                rec.HAIBUN_HOU_FL = CType(CInt(.Item("HAIBUN_HOU_FL")), FKDef.genmHaibunHouFl)
                rec.KIJUN_KIN = CDec(.Item("KIJUN_KIN"))
                rec.HAIBUN_RITU = CDec(.Item("HAIBUN_RITU"))
                rec.KAISYU_SYU_FL_1 = CType(CInt(.Item("KAISYU_SYU_FL_1")), FKDef.genmKaisyuSyuFl)
                rec.KAISYU_MON_1 = CInt(.Item("KAISYU_MON_1"))
                rec.KAISYU_DAY_1 = CInt(.Item("KAISYU_DAY_1"))
                rec.KAISYU_SYU_FL_2 = CType(CInt(.Item("KAISYU_SYU_FL_2")), FKDef.genmKaisyuSyuFl)
                rec.KAISYU_MON_2 = CInt(.Item("KAISYU_MON_2"))
                rec.KAISYU_DAY_2 = CInt(.Item("KAISYU_DAY_2"))
            End With
            Return 0
        Catch ex As Exception
            errMsg = ex.Message & vbCrLf & "CLS_M23_Kaisyu.GetOneKaisyu"
            Return -255
        Finally
            ' Runs on every path, including the early returns from the Select Case, so the DataSet
            ' is released whatever the outcome.
            w_Ds.Dispose()
        End Try
    End Function

End Class
