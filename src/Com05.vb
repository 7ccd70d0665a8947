' Com05 — INI ファイルとファイル・パスの共通関数。修飾なしで呼ばれるので Module。
' INI の形式は Windows のプライベートプロファイルと同じ（[セクション] と キー=値、名前の大文字小文字は区別しない）。
' 文字コードは UTF-8（BOM があればそれに従う）。
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Reads and writes key=value entries in INI-style text files and offers two small file helpers.
''' Com05_IniGet and Com05_IniSet both load the whole file as a list of lines, find the section with
''' FindSection and the key with FindKey, and Com05_IniSet then writes the full list back. Section
''' and key names match without regard to case. Lines starting with ';' are never taken as keys.
''' Results use 0 for success, 15 for not found and -255 for an exception.
''' </summary>
Public Module Com05

    '******************************************************************
    '機能：INI ファイルの [PI_Section] の PI_Key の値を PO_Value に返す
    '戻値：0=取得, 15=ファイル・セクション・キーなし（PO_Value=""）, -255=異常
    '******************************************************************
    Public Function Com05_IniGet(ByVal PI_IniPath As String, ByVal PI_Section As String, ByVal PI_Key As String, ByRef PO_Value As String) As Integer
        Dim W_Lines As List(Of String)
        Dim W_Start As Integer
        Dim W_End As Integer
        Dim W_Idx As Integer

        PO_Value = ""
        Try
            If Not File.Exists(PI_IniPath) Then Return 15
            W_Lines = New List(Of String)(File.ReadAllLines(PI_IniPath, Encoding.UTF8))

            'セクションの範囲を探す
            If Not FindSection(W_Lines, PI_Section, W_Start, W_End) Then Return 15
            W_Idx = FindKey(W_Lines, W_Start, W_End, PI_Key)
            If W_Idx < 0 Then Return 15

            ' Everything after the first '=' is the value, so 'Path=a=b' yields 'a=b', with
            ' surrounding spaces trimmed.
            PO_Value = W_Lines(W_Idx).Substring(W_Lines(W_Idx).IndexOf("="c) + 1).Trim()
            Return 0
        Catch ex As Exception
            PO_Value = ""
            Return -255
        End Try
    End Function

    '******************************************************************
    '機能：INI ファイルの [PI_Section] に PI_Key=PI_Value を書き込む（ファイル・セクション・キーがなければ追加）
    '戻値：0=正常, -255=異常
    '******************************************************************
    Public Function Com05_IniSet(ByVal PI_IniPath As String, ByVal PI_Section As String, ByVal PI_Key As String, ByVal PI_Value As String) As Integer
        Dim W_Lines As List(Of String)
        Dim W_Start As Integer
        Dim W_End As Integer
        Dim W_Idx As Integer
        Dim W_Line As String

        Try
            If File.Exists(PI_IniPath) Then
                W_Lines = New List(Of String)(File.ReadAllLines(PI_IniPath, Encoding.UTF8))
            Else
                W_Lines = New List(Of String)()
            End If
            ' A Nothing value writes an empty entry such as 'Key='.
            W_Line = PI_Key & "=" & If(PI_Value, "")

            If FindSection(W_Lines, PI_Section, W_Start, W_End) Then
                W_Idx = FindKey(W_Lines, W_Start, W_End, PI_Key)
                ' FindKey returns the first match, so only that line is replaced and any later
                ' duplicate of the key is left as it was.
                If W_Idx >= 0 Then
                    W_Lines(W_Idx) = W_Line
                Else
                    '末尾の空行の前に追加
                    W_Idx = W_End
                    ' Steps back over trailing blank lines so the new key joins the section body.
                    ' With lines [A], x=1, '', [B], W_End is 3, W_Idx drops to 2, and the key goes
                    ' in before the blank line.
                    Do While W_Idx > W_Start AndAlso W_Lines(W_Idx - 1).Trim() = ""
                        W_Idx -= 1
                    Loop
                    W_Lines.Insert(W_Idx, W_Line)
                End If
            Else
                ' A missing section is appended at the end of the file, with the key as its only
                ' line and no blank line before it.
                W_Lines.Add("[" & PI_Section & "]")
                W_Lines.Add(W_Line)
            End If

            ' The whole file is rewritten as UTF-8 without a BOM, whatever encoding it was read
            ' with; a missing file is created.
            File.WriteAllLines(PI_IniPath, W_Lines.ToArray(), New UTF8Encoding(False))
            Return 0
        Catch ex As Exception
            Return -255
        End Try
    End Function

    '******************************************************************
    '機能：ファイルの存在チェック。PI_MsgFl=True のときはないことをメッセージで知らせる
    '戻値：0=あり, 15=なし, -255=異常
    '******************************************************************
    Public Function Com05_CheckFileExist(ByVal PI_Path As String, ByVal PI_MsgFl As Boolean) As Integer
        Try
            ' File.Exists returns False rather than throwing for an empty or invalid path, so such
            ' input yields 15.
            If File.Exists(PI_Path) Then Return 0
            If PI_MsgFl Then
                MessageBox.Show("ファイルがありません" & vbCrLf & "(" & PI_Path & ")", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return 15
        Catch ex As Exception
            Return -255
        End Try
    End Function

    '******************************************************************
    '機能：フォルダ名とファイル名をつないだパスを PO_Path に返す（フォルダ末尾の区切り文字は重ねない）
    '戻値：0=正常, -255=異常
    '******************************************************************
    Public Function Com05_PathBuild(ByVal PI_Dir As String, ByVal PI_FileName As String, ByRef PO_Path As String) As Integer
        Try
            ' Separators on both sides of the join are trimmed so exactly one remains: 'C:\work\'
            ' and '\a.txt' give 'C:\work\a.txt' on Windows.
            PO_Path = If(PI_Dir, "").TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar & If(PI_FileName, "").TrimStart("\"c, "/"c)
            Return 0
        Catch ex As Exception
            PO_Path = ""
            Return -255
        End Try
    End Function

    ' セクション見出しの行 (W_Start) と次のセクションの行 (W_End、なければ行数) を返す
    Private Function FindSection(ByVal PI_Lines As List(Of String), ByVal PI_Section As String, ByRef PO_Start As Integer, ByRef PO_End As Integer) As Boolean
        Dim W_Line As String
        PO_Start = -1
        PO_End = PI_Lines.Count
        For i As Integer = 0 To PI_Lines.Count - 1
            W_Line = PI_Lines(i).Trim()
            ' A heading is any trimmed line in brackets. Once the wanted section is found, the
            ' next heading ends it, so a later section with the same name is never reached.
            If W_Line.StartsWith("[") AndAlso W_Line.EndsWith("]") Then
                If PO_Start >= 0 Then
                    PO_End = i
                    Exit For
                End If
                If String.Equals(W_Line.Substring(1, W_Line.Length - 2).Trim(), PI_Section, StringComparison.OrdinalIgnoreCase) Then
                    PO_Start = i
                End If
            End If
        Next
        Return PO_Start >= 0
    End Function

    ' セクション内でキーの行番号を返す（なければ -1、コメント行 ; は読み飛ばす）
    Private Function FindKey(ByVal PI_Lines As List(Of String), ByVal PI_Start As Integer, ByVal PI_End As Integer, ByVal PI_Key As String) As Integer
        Dim W_Line As String
        Dim W_Pos As Integer
        ' Only the lines strictly between the heading and the next heading (or the end of the
        ' file) are searched.
        For i As Integer = PI_Start + 1 To PI_End - 1
            W_Line = PI_Lines(i)
            If W_Line.TrimStart().StartsWith(";") Then Continue For
            W_Pos = W_Line.IndexOf("="c)
            ' W_Pos > 0 skips lines with no '=' or that begin with '='. The name is trimmed before
            ' comparing, so ' Key = v' matches 'key'.
            If W_Pos > 0 AndAlso String.Equals(W_Line.Substring(0, W_Pos).Trim(), PI_Key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

End Module
