' FK07 — slip-kind (C06_DENKU) and item-kind (M62_HIN_SYU) list loaders .
Option Strict On
Option Explicit On

Imports System
Imports System.Data

''' <summary>
''' Loads slip kinds and item kinds for the current company gstrKaiCd into arrays owned by the
''' caller. FK07_ReturnHinSyuBnr then reads the array that FK07_SetHinsyuLst filled, so the list
''' must be loaded first or every look-up falls back to Hanbai. Each loader clears its array before
''' reading, so after a 15, a -255 or an exception the caller holds an empty array, and errMsg says
''' why. Parameters beyond the code, list and errMsg are not read.
''' </summary>
Public Module FK07

    ''' <summary>One slip kind (C06_DENKU row).</summary>
    Public Structure gtypFK07Denku
        Public DENKU_CD As String   '伝区コード
        Public DENKU_RM As String   '伝区略称
    End Structure

    ''' <summary>One item kind (M62_HIN_SYU row).</summary>
    Public Structure gtypFK07Hinsyu
        Public HIN_SYU_CD As String                 '品種コード
        Public HIN_SYU_RM As String                 '品種略称
        Public HIN_SYU_BNR As FKDef.genmHinSyuBnr   '品種分類
    End Structure

    ''' <summary>伝票分類 denBnrCd（"5" = 売上）の伝区を伝区コード順に lst へ読み込む（伝票分類 = 伝区コードの先頭 1 桁）。
    ''' 呼出し元はすべて ctl = Nothing, mode = 1, filter = "", flag = False
    ''' （コンボ設定なし・全伝区）。0 = 正常、15 = マスタ不足（該当なし）、-255 = エラー。</summary>
    Public Function FK07_SetDenkuLst(ByVal denBnrCd As String, ByRef lst() As gtypFK07Denku, ByVal ctl As Object, ByRef errMsg As String,
                                     ByVal mode As Integer, ByVal filter As String, ByVal flag As Boolean) As Integer
        ' The result stays -255 unless the copy loop finishes, so an exception caught below
        ' returns -255 with errMsg set to the message plus the function name.
        Dim w_Ret As Integer = -255
        Dim w_Ds As New DataSet
        Try
            errMsg = ""
            ' The array is reset first so a failed read never leaves the previous list in the
            ' caller's array.
            lst = New gtypFK07Denku() {}
            ' LEFT(DENKU_CD, 1) compares only the first character, so denBnrCd "5" matches the
            ' codes "501" and "5A", while a denBnrCd of two or more characters matches no row.
            Dim w_Sql As String = "SELECT DENKU_CD, DENKU_RM FROM C06_DENKU WHERE KAISYA_CD = @p0 AND LEFT(DENKU_CD, 1) = @p1 ORDER BY DENKU_CD"
            Select Case FK01.gcnnMain.ExecuteAdapter(w_Sql, w_Ds, "", New Object() {FK01.gstrKaiCd, denBnrCd})
                ' Ok falls through to copy the rows. Inv is reported as missing master data rather
                ' than as a read error.
                Case Com01Def.Com01Err.Ok
                Case Com01Def.Com01Err.Inv
                    errMsg = "伝区マスタに伝票分類[" & denBnrCd & "]の伝区が登録されていません。"
                    Return 15
                Case Else
                    errMsg = "伝区マスタの読込に失敗しました。"
                    Return -255
            End Select
            Dim w_Tbl As DataTable = w_Ds.Tables(0)
            ' The array is sized to the row count, so three rows give ReDim lst(2), which is three
            ' elements.
            ReDim lst(w_Tbl.Rows.Count - 1)
            For i As Integer = 0 To w_Tbl.Rows.Count - 1
                lst(i).DENKU_CD = CStr(w_Tbl.Rows(i)("DENKU_CD")).Trim()
                ' A NULL short name becomes an empty string rather than Nothing.
                lst(i).DENKU_RM = If(IsDBNull(w_Tbl.Rows(i)("DENKU_RM")), "", CStr(w_Tbl.Rows(i)("DENKU_RM")).Trim())
            Next
            w_Ret = 0
        Catch ex As Exception
            errMsg = ex.Message & vbCrLf & "FK07_SetDenkuLst"
        Finally
            w_Ds.Dispose()
        End Try
        Return w_Ret
    End Function

    ''' <summary>品種を品種コード順に lst へ読み込む。呼出し元は flag1 = True, ctl = Nothing,
    ''' flag2 = True, flag3 = False（コンボ設定なし・全品種）。0 = 正常、15 = マスタ不足、-255 = エラー。</summary>
    Public Function FK07_SetHinsyuLst(ByVal flag1 As Boolean, ByRef lst() As gtypFK07Hinsyu, ByVal ctl As Object, ByRef errMsg As String,
                                      ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Integer
        Dim w_Ret As Integer = -255
        Dim w_Ds As New DataSet
        Try
            errMsg = ""
            lst = New gtypFK07Hinsyu() {}
            Dim w_Sql As String = "SELECT HIN_SYU_CD, HIN_SYU_RM, HIN_SYU_BNR FROM M62_HIN_SYU WHERE KAISYA_CD = @p0 ORDER BY HIN_SYU_CD"
            ' Only the company code is bound and no flag narrows the query, so every item kind for
            ' the company is loaded.
            Select Case FK01.gcnnMain.ExecuteAdapter(w_Sql, w_Ds, "", New Object() {FK01.gstrKaiCd})
                Case Com01Def.Com01Err.Ok
                Case Com01Def.Com01Err.Inv
                    errMsg = "品種マスタが登録されていません。"
                    Return 15
                Case Else
                    errMsg = "品種マスタの読込に失敗しました。"
                    Return -255
            End Select
            Dim w_Tbl As DataTable = w_Ds.Tables(0)
            ReDim lst(w_Tbl.Rows.Count - 1)
            For i As Integer = 0 To w_Tbl.Rows.Count - 1
                With w_Tbl.Rows(i)
                    lst(i).HIN_SYU_CD = CStr(.Item("HIN_SYU_CD")).Trim()
                    lst(i).HIN_SYU_RM = If(IsDBNull(.Item("HIN_SYU_RM")), "", CStr(.Item("HIN_SYU_RM")).Trim())
                    ' A NULL classification becomes 0, the same value FK07_ReturnHinSyuBnr falls
                    ' back to when a code is not found.
                    lst(i).HIN_SYU_BNR = CType(If(IsDBNull(.Item("HIN_SYU_BNR")), 0, CInt(.Item("HIN_SYU_BNR"))), FKDef.genmHinSyuBnr)
                End With
            Next
            w_Ret = 0
        Catch ex As Exception
            errMsg = ex.Message & vbCrLf & "FK07_SetHinsyuLst"
        Finally
            w_Ds.Dispose()
        End Try
        Return w_Ret
    End Function

    ''' <summary>品種コード hinSyuCd の品種分類を lst から返す。見つからない（空の品種コードを含む）ときは
    ''' Hanbai（= 0、SQL の ISNULL(M62.HIN_SYU_BNR, 0) と同じ既定値）。</summary>
    Public Function FK07_ReturnHinSyuBnr(ByVal lst() As gtypFK07Hinsyu, ByVal hinSyuCd As String) As FKDef.genmHinSyuBnr
        ' Nothing and blank codes both become "", so they only match an entry whose trimmed code
        ' is empty.
        Dim w_Cd As String = If(hinSyuCd, "").Trim()
        If lst IsNot Nothing Then
            ' This is a linear scan that returns the first match, so with duplicate codes the
            ' entry earlier in code order wins.
            For Each w_Rec As gtypFK07Hinsyu In lst
                If w_Rec.HIN_SYU_CD = w_Cd Then Return w_Rec.HIN_SYU_BNR
            Next
        End If
        ' This is reached for a Nothing list, an empty list or an unknown code, for example before
        ' FK07_SetHinsyuLst has run or after it failed.
        Return FKDef.genmHinSyuBnr.Hanbai
    End Function

End Module
