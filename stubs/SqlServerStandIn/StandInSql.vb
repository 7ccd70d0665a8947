' 代替（stand-in）：SQL Server の T-SQL を PostgreSQL 15 で動く形に書き換える部分。
' 関数・演算子で賄えるもの（ISNULL、SPACE、GETDATE、'+' 連結、文字列と数値の比較）は standin.sql にあり、
' ここでは SQL の文法そのものが違うものだけを書き換える：
'   SET LOCK_TIMEOUT n、SELECT TOP n → LIMIT n、WITH (UPDLOCK) → FOR UPDATE、CONVERT(VARCHAR, x, 121) → to_char、
'   UPDATE 表 SET … FROM 表 AS 別名 [JOIN …]（更新先が FROM の中の同じ表を指す形）。
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module StandInSql

    Private Const C_OPT As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant

    ''' <summary>T-SQL の文を PostgreSQL の文に書き換える。</summary>
    Public Function Translate(ByVal PI_Sql As String) As String
        Dim w_Sql As String = PI_Sql
        w_Sql = RewriteLockTimeout(w_Sql)
        w_Sql = RewriteConvert121(w_Sql)
        w_Sql = RewriteTop(w_Sql)
        w_Sql = RewriteUpdLock(w_Sql)
        w_Sql = RewriteUpdateFrom(w_Sql)
        Return w_Sql
    End Function

    ' 文字列リテラルの中身と注釈を空白に置き換えた写し（長さは同じ）。キーワードと括弧はこれで探す。
    Private Function MaskText(ByVal PI_Sql As String) As String
        Dim w_Sb As New StringBuilder(PI_Sql)
        Dim i As Integer = 0
        While i < PI_Sql.Length
            Dim c As Char = PI_Sql(i)
            If c = "'"c Then
                i += 1
                While i < PI_Sql.Length
                    If PI_Sql(i) = "'"c Then
                        If i + 1 < PI_Sql.Length AndAlso PI_Sql(i + 1) = "'"c Then
                            w_Sb(i) = "_"c : w_Sb(i + 1) = "_"c : i += 2 : Continue While
                        End If
                        Exit While
                    End If
                    w_Sb(i) = "_"c
                    i += 1
                End While
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < PI_Sql.Length AndAlso PI_Sql(i + 1) = "-"c Then
                While i < PI_Sql.Length AndAlso PI_Sql(i) <> vbLf
                    w_Sb(i) = " "c : i += 1
                End While
            ElseIf c = "/"c AndAlso i + 1 < PI_Sql.Length AndAlso PI_Sql(i + 1) = "*"c Then
                Dim w_End As Integer = PI_Sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                w_End = If(w_End < 0, PI_Sql.Length, w_End + 2)
                While i < w_End
                    w_Sb(i) = " "c : i += 1
                End While
            Else
                i += 1
            End If
        End While
        Return w_Sb.ToString()
    End Function

    ' 位置ごとの括弧の深さ
    Private Function Depths(ByVal PI_Mask As String) As Integer()
        Dim w_D(PI_Mask.Length) As Integer
        Dim w_Now As Integer = 0
        For i As Integer = 0 To PI_Mask.Length - 1
            If PI_Mask(i) = "("c Then w_Now += 1
            w_D(i) = w_Now
            If PI_Mask(i) = ")"c Then w_Now -= 1
        Next
        w_D(PI_Mask.Length) = w_Now
        Return w_D
    End Function

    ' PI_Pos を含む問い合わせの終わり（同じ深さを閉じる ')'、';' または文末）
    Private Function QueryEnd(ByVal PI_Mask As String, ByVal PI_Pos As Integer) As Integer
        Dim w_Depth As Integer = 0
        For i As Integer = PI_Pos To PI_Mask.Length - 1
            Select Case PI_Mask(i)
                Case "("c : w_Depth += 1
                Case ")"c
                    If w_Depth = 0 Then Return i
                    w_Depth -= 1
                Case ";"c
                    If w_Depth = 0 Then Return i
            End Select
        Next
        Return PI_Mask.Length
    End Function

    ' SET LOCK_TIMEOUT n（ミリ秒、-1 は無制限）
    Private Function RewriteLockTimeout(ByVal PI_Sql As String) As String
        Dim w_M As Match = Regex.Match(PI_Sql, "^\s*SET\s+LOCK_TIMEOUT\s+(-?\d+)\s*;?\s*$", C_OPT)
        If Not w_M.Success Then Return PI_Sql
        Dim w_Ms As Integer = Integer.Parse(w_M.Groups(1).Value)
        ' SQL Server's LOCK_TIMEOUT 0 gives up at once on a held lock, but PostgreSQL's
        ' lock_timeout = 0 turns the limit off. Math.Max therefore makes 0 wait without limit,
        ' just as -1 does. Positive values carry over as milliseconds in both.
        Return "SET lock_timeout = " & Math.Max(w_Ms, 0).ToString()
    End Function

    ' CONVERT(VARCHAR, x, 121) → 'yyyy-mm-dd hh:mi:ss.mmm'
    Private Function RewriteConvert121(ByVal PI_Sql As String) As String
        Dim w_Sql As String = PI_Sql
        Dim w_From As Integer = 0
        Do
            Dim w_Mask As String = MaskText(w_Sql)
            Dim w_M As Match = Regex.Match(w_Mask.Substring(w_From), "\bCONVERT\s*\(\s*N?VARCHAR\s*(\(\s*\d+\s*\))?\s*,", C_OPT)
            If Not w_M.Success Then Return w_Sql
            Dim w_Start As Integer = w_From + w_M.Index
            Dim w_ArgStart As Integer = w_Start + w_M.Length
            ' 式の終わりの ',' と CONVERT を閉じる ')'
            Dim w_Comma As Integer = -1, w_Close As Integer = -1, w_Depth As Integer = 0
            For i As Integer = w_ArgStart To w_Mask.Length - 1
                Dim c As Char = w_Mask(i)
                If c = "("c Then
                    w_Depth += 1
                ElseIf c = ")"c Then
                    If w_Depth = 0 Then w_Close = i : Exit For
                    w_Depth -= 1
                ElseIf c = ","c AndAlso w_Depth = 0 AndAlso w_Comma < 0 Then
                    w_Comma = i
                End If
            Next
            w_From = w_ArgStart
            If w_Comma < 0 OrElse w_Close < 0 Then Continue Do
            If w_Sql.Substring(w_Comma + 1, w_Close - w_Comma - 1).Trim() <> "121" Then Continue Do
            Dim w_Expr As String = w_Sql.Substring(w_ArgStart, w_Comma - w_ArgStart)
            ' The optional VARCHAR(n) length is matched but dropped. SQL Server cuts the style 121
            ' text to n characters, so VARCHAR(10) gives only the date. This to_char always
            ' returns the full date and time with milliseconds.
            Dim w_New As String = "to_char((" & w_Expr & "), 'YYYY-MM-DD HH24:MI:SS.MS')"
            w_Sql = w_Sql.Substring(0, w_Start) & w_New & w_Sql.Substring(w_Close + 1)
            w_From = w_Start + w_New.Length
        Loop
    End Function

    ' SELECT [DISTINCT] TOP n … → SELECT [DISTINCT] … LIMIT n（その問い合わせの終わりに付ける）
    Private Function RewriteTop(ByVal PI_Sql As String) As String
        Dim w_Sql As String = PI_Sql
        Do
            Dim w_Mask As String = MaskText(w_Sql)
            Dim w_M As Match = Regex.Match(w_Mask, "\bSELECT\s+(DISTINCT\s+)?(TOP\s*(\(\s*(\d+)\s*\)|(\d+))\s+)", C_OPT)
            If Not w_M.Success Then Return w_Sql
            Dim w_N As String = If(w_M.Groups(4).Success, w_M.Groups(4).Value, w_M.Groups(5).Value)
            Dim w_Top As Group = w_M.Groups(2)
            w_Sql = w_Sql.Remove(w_Top.Index, w_Top.Length)
            Dim w_End As Integer = QueryEnd(MaskText(w_Sql), w_Top.Index)
            w_Sql = w_Sql.Insert(w_End, vbLf & "LIMIT " & w_N & vbLf)
        Loop
    End Function

    ' 表名 WITH (UPDLOCK) → その問い合わせの終わりに FOR UPDATE
    Private Function RewriteUpdLock(ByVal PI_Sql As String) As String
        Dim w_Sql As String = PI_Sql
        Do
            Dim w_Mask As String = MaskText(w_Sql)
            Dim w_M As Match = Regex.Match(w_Mask, "\s+WITH\s*\(\s*UPDLOCK\s*\)", C_OPT)
            If Not w_M.Success Then Return w_Sql
            w_Sql = w_Sql.Remove(w_M.Index, w_M.Length).Insert(w_M.Index, " ")
            Dim w_End As Integer = QueryEnd(MaskText(w_Sql), w_M.Index)
            ' In SQL Server a WITH (UPDLOCK) hint locks rows only of the table it follows. FOR
            ' UPDATE without OF locks rows of every table in the query, so a query with joins
            ' locks more rows here than in SQL Server.
            w_Sql = w_Sql.Insert(w_End, vbLf & "FOR UPDATE" & vbLf)
        Loop
    End Function

    ' UPDATE T SET … FROM T AS A [JOIN …] [WHERE …]、または UPDATE A SET … FROM T AS A …：
    ' SQL Server では更新先が FROM の T（別名 A）と同じ行を指す。PostgreSQL では更新先を A と名付け、
    ' FROM 側の T を行の ctid で結びつける（結合条件の A.列 は FROM 側の写しを見る）。
    Private Function RewriteUpdateFrom(ByVal PI_Sql As String) As String
        Dim w_Mask As String = MaskText(PI_Sql)
        Dim w_Head As Match = Regex.Match(w_Mask, "^\s*UPDATE\s+([A-Za-z_]\w*)\s+SET\b", C_OPT)
        If Not w_Head.Success Then Return PI_Sql
        Dim w_D As Integer() = Depths(w_Mask)
        Dim w_From As Match = FindTopLevel(w_Mask, w_D, "\bFROM\b", w_Head.Index + w_Head.Length)
        If w_From Is Nothing Then Return PI_Sql
        Dim w_Where As Match = FindTopLevel(w_Mask, w_D, "\bWHERE\b", w_From.Index + w_From.Length)
        Dim w_FromEnd As Integer = If(w_Where Is Nothing, PI_Sql.Length, w_Where.Index)

        ' FROM の最初の表とその別名
        Dim w_BodyStart As Integer = w_From.Index + w_From.Length
        Dim w_First As Match = Regex.Match(w_Mask.Substring(w_BodyStart, w_FromEnd - w_BodyStart),
                                           "^\s*([A-Za-z_]\w*)(?:\s+(?:AS\s+)?(?!(?:INNER|LEFT|RIGHT|FULL|CROSS|JOIN|ON|WHERE|OUTER)\b)([A-Za-z_]\w*))?", C_OPT)
        If Not w_First.Success Then Return PI_Sql
        Dim w_Target As String = w_Head.Groups(1).Value
        Dim w_Table As String = w_First.Groups(1).Value
        Dim w_Alias As String = If(w_First.Groups(2).Success, w_First.Groups(2).Value, w_Table)
        If Not (String.Equals(w_Target, w_Table, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(w_Target, w_Alias, StringComparison.OrdinalIgnoreCase)) Then Return PI_Sql

        ' 残りの FROM（結合）の中の A.列（同じ深さのもの）を FROM 側の写し standin_f.列 に
        Dim w_RestStart As Integer = w_BodyStart + w_First.Length
        Dim w_Rest As New StringBuilder
        Dim w_Cols As New List(Of String)
        Dim w_Pos As Integer = w_RestStart
        For Each w_Ref As Match In Regex.Matches(w_Mask.Substring(w_RestStart, w_FromEnd - w_RestStart),
                                                 "\b" & Regex.Escape(w_Alias) & "\s*\.\s*([A-Za-z_]\w*)", C_OPT)
            Dim w_At As Integer = w_RestStart + w_Ref.Index
            If w_D(w_At) <> w_D(w_From.Index) Then Continue For
            Dim w_Col As String = w_Ref.Groups(1).Value
            If Not w_Cols.Exists(Function(x) String.Equals(x, w_Col, StringComparison.OrdinalIgnoreCase)) Then w_Cols.Add(w_Col)
            w_Rest.Append(PI_Sql, w_Pos, w_At - w_Pos).Append("standin_f.").Append(w_Col)
            w_Pos = w_At + w_Ref.Length
        Next
        w_Rest.Append(PI_Sql, w_Pos, w_FromEnd - w_Pos)

        ' SET の左辺の修飾（A.列 =）を外す
        Dim w_SetStart As Integer = w_Head.Index + w_Head.Length
        Dim w_Sets As New StringBuilder
        Dim w_Piece As Integer = w_SetStart
        For i As Integer = w_SetStart To w_From.Index
            If i = w_From.Index OrElse (w_Mask(i) = ","c AndAlso w_D(i) = w_D(w_From.Index)) Then
                Dim w_One As String = PI_Sql.Substring(w_Piece, i - w_Piece)
                w_Sets.Append(Regex.Replace(w_One, "^(\s*)[A-Za-z_]\w*\s*\.\s*(?=[A-Za-z_]\w*\s*=)", "$1"))
                If i < w_From.Index Then w_Sets.Append(","c)
                w_Piece = i + 1
            End If
        Next

        Dim w_Sb As New StringBuilder
        w_Sb.Append("UPDATE ").Append(w_Table).Append(" AS ").Append(w_Alias).Append(" SET").Append(w_Sets.ToString()).Append(vbLf)
        w_Sb.Append("FROM (SELECT ctid AS standin_rid")
        For Each w_Col As String In w_Cols
            w_Sb.Append(", ").Append(w_Col)
        Next
        w_Sb.Append(" FROM ").Append(w_Table).Append(") AS standin_f").Append(w_Rest.ToString()).Append(vbLf)
        w_Sb.Append("WHERE ").Append(w_Alias).Append(".ctid = standin_f.standin_rid")
        If w_Where IsNot Nothing Then
            w_Sb.Append(" AND (").Append(PI_Sql.Substring(w_Where.Index + w_Where.Length)).Append(vbLf).Append(")")
        End If
        Return w_Sb.ToString()
    End Function

    ' 括弧の外（深さ 0）で最初に現れる語
    Private Function FindTopLevel(ByVal PI_Mask As String, ByVal PI_D As Integer(), ByVal PI_Pattern As String, ByVal PI_From As Integer) As Match
        For Each w_M As Match In Regex.Matches(PI_Mask.Substring(PI_From), PI_Pattern, C_OPT)
            If PI_D(PI_From + w_M.Index) = 0 Then Return New Regex(PI_Pattern, C_OPT).Match(PI_Mask, PI_From + w_M.Index)
        Next
        Return Nothing
    End Function

End Module
