' MDL_FK14 — tax-class master (M01_KAZEI) and tax rates. FK14_GetZeirit is called unqualified;
' its caller also imports MiteRio.FK14, which is left unresolved (warning). Declaring
' FK14_GetZeirit in both would make the call ambiguous.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Data

Public Module MDL_FK14

    ''' <summary>課税区分 1 件（M01_KAZEI_HD）と適用日付き税率（M01_KAZEI_BD、適用開始日の昇順）。</summary>
    Public Structure gtypFK14Kazei
        Public KAZEI As String              '課税区分コード
        Public KAZEI_RM As String           '課税区分略称
        Public TEKIYO_YMD As List(Of String) '税率の適用開始日 yyyyMMdd（昇順）
        Public ZEIRIT As List(Of Integer)    '適用開始日ごとの税率(%)
    End Structure

    ''' <summary>課税区分とその税率を arr に読み込む。0 = 正常、15 = 課税区分なし、-255 = エラー。</summary>
    Public Function FK14_SetKazeiInfo(ByRef arr() As gtypFK14Kazei, ByRef errMsg As String) As Integer
        Dim w_Ds As New DataSet
        Try
            errMsg = ""
            ' arr is emptied before the query, so on 15, -255 or an exception the caller gets an
            ' empty array, never the contents it passed in.
            arr = New gtypFK14Kazei() {}
            Dim w_Sql As String = "SELECT HD.KAZEI, HD.KAZEI_RM, BD.TEKIYO_YMD, BD.ZEIRIT FROM M01_KAZEI_HD AS HD " &
                                  "LEFT JOIN M01_KAZEI_BD AS BD ON BD.KAZEI = HD.KAZEI " &
                                  "WHERE HD.ZEIBUN = @p0 ORDER BY HD.KAZEI, BD.TEKIYO_YMD"
            Select Case FK01.gcnnMain.ExecuteAdapter(w_Sql, w_Ds, "", New Object() {1})
                Case Com01Def.Com01Err.Ok
                Case Com01Def.Com01Err.Inv
                    errMsg = "課税区分マスタが登録されていません。"
                    Return 15
                Case Else
                    errMsg = "課税区分マスタの読込に失敗しました。"
                    Return -255
            End Select
            Dim w_Lst As New List(Of gtypFK14Kazei)
            ' Rows arrive sorted by KAZEI then TEKIYO_YMD, so a new entry starts only when the
            ' trimmed code differs from the last one; without that ORDER BY, one code could split
            ' into several entries.
            For Each w_Row As DataRow In w_Ds.Tables(0).Rows
                Dim w_Cd As String = CStr(w_Row("KAZEI")).Trim()
                If w_Lst.Count = 0 OrElse w_Lst(w_Lst.Count - 1).KAZEI <> w_Cd Then
                    Dim w_New As New gtypFK14Kazei
                    w_New.KAZEI = w_Cd
                    w_New.KAZEI_RM = If(IsDBNull(w_Row("KAZEI_RM")), "", CStr(w_Row("KAZEI_RM")).Trim())
                    w_New.TEKIYO_YMD = New List(Of String)
                    w_New.ZEIRIT = New List(Of Integer)
                    w_Lst.Add(w_New)
                End If
                ' The LEFT JOIN gives one row with a null TEKIYO_YMD for a class that has no
                ' rates; that entry keeps empty lists, and FK14_GetZeirit then gives 0 for it.
                If Not IsDBNull(w_Row("TEKIYO_YMD")) Then
                    w_Lst(w_Lst.Count - 1).TEKIYO_YMD.Add(CStr(w_Row("TEKIYO_YMD")).Trim())
                    w_Lst(w_Lst.Count - 1).ZEIRIT.Add(CInt(w_Row("ZEIRIT")))
                End If
            Next
            arr = w_Lst.ToArray()
            Return 0
        Catch ex As Exception
            errMsg = ex.Message & vbCrLf & "FK14_SetKazeiInfo"
            Return -255
        Finally
            w_Ds.Dispose()
        End Try
    End Function

    ''' <summary>課税区分 kazeiCd の ymd 時点の税率(%)：適用開始日が ymd 以前で最も新しい税率。
    ''' 課税区分が無い・適用前のときは 0（非課税扱い）。</summary>
    Public Function FK14_GetZeirit(ByVal arr() As gtypFK14Kazei, ByVal kazeiCd As String, ByVal ymd As String) As Integer
        If arr Is Nothing Then Return 0
        Dim w_Cd As String = If(kazeiCd, "").Trim()
        ' Slashes are removed so that "2019/10/01" and "20191001" both compare as yyyyMMdd;
        ' ordinal comparison of digit strings of equal length orders them by date.
        Dim w_Ymd As String = If(ymd, "").Replace("/", "")
        For Each w_Kazei As gtypFK14Kazei In arr
            If w_Kazei.KAZEI <> w_Cd Then Continue For
            Dim w_Rit As Integer = 0
            For i As Integer = 0 To w_Kazei.TEKIYO_YMD.Count - 1
                ' Keeps the last start date not after w_Ymd, so it relies on ascending order: with
                ' dates {"20140401","20191001"} and rates {8,10}, "20190930" gives 8, "20191001"
                ' gives 10 and "20140331" gives 0.
                If String.CompareOrdinal(w_Kazei.TEKIYO_YMD(i), w_Ymd) <= 0 Then w_Rit = w_Kazei.ZEIRIT(i)
            Next
            ' Returns at the first matching code; an unknown code falls through to 0.
            Return w_Rit
        Next
        Return 0
    End Function

End Module
