' 代替（stand-in）：AdvanceSoftware VB-Report の CellReport（名前空間 AdvanceSoftware.VBReport）。Excel テンプレートから帳票を
' 作る部品の代わりに、src/ の呼び出し側（FRM_DL18_001 の印刷・PDF・アップロード、Com02、FRM_COM01_Preview）が使うメンバー
' だけを持つ素朴な帳票。呼び出し側から書いたもので、本物の実装とは関係がない。
' ・流れ：FileName（テンプレート。存在しなければ Error イベントを起こして例外）→ Report.Start(0, 文書名) → Report.File() →
'   Page.Start(シート名, ページ範囲 "1-1") → Cell(タグ, x, y).Value / .Attr.Format（ページごとに、渡されたとおり保持）→
'   Page.End() → Report.End() → Report.SavePdf(パス) または GetDocument(文書名)。
' ・SavePdf は各ページを読める PDF にする（1 ページ目の見出し「【シート名】範囲」と「タグ (x,y): 値」の行。文字は
'   埋め込みなしの CID フォント HeiseiKakuGo-W5 / UniJIS-UCS2-H、ToUnicode 付きなので pdftotext でも読める）。Excel の
'   レイアウトは再現しない。Pdf.EmbedFonts・OverFit・TemporaryPath は保持するだけ。
' ・GetDocument は System.Drawing.Printing.PrintDocument（Document）を返し、同じ行を印刷・プレビューに描く。
' ・エラー（Error イベントの ErrorCode）：1 = テンプレートがない、2 = 文書が開始されていない／テンプレート未読込、
'   3 = ページが開始されていない、4 = 文書が見つからない、5 = シート名が空。Error を起こしたあと例外を投げる。
' ・パスの "\" は Windows 以外では "/" として扱う。
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Global.AdvanceSoftware.VBReport

    ''' <summary>CellReport.Report：文書の開始・テンプレート読込・終了・PDF 保存。</summary>
    Public Class ReportObject
        Private ReadOnly m_owner As CellReport

        Friend Sub New(ByVal owner As CellReport)
            m_owner = owner
        End Sub

        ''' <summary>名前 name の文書を始める（開いている文書があれば先に終える）。mode は 0 だけ使われる。</summary>
        Public Sub Start(ByVal mode As Integer, ByVal name As String)
            m_owner.StartReport(name)
        End Sub

        ''' <summary>CellReport.FileName のテンプレートを読み込む（無ければエラー）。</summary>
        Public Sub File()
            ' Only checks that FileName names an existing file and marks the document as loaded.
            ' The workbook is never opened, so any existing file passes. VB-Report itself reads
            ' the Excel template at this step.
            m_owner.OpenTemplate()
        End Sub

        ''' <summary>文書を終える（開いているページも終える）。開いていなければ何もしない。</summary>
        Public Sub [End]()
            m_owner.EndReport()
        End Sub

        ''' <summary>最後に終えた文書（開いていればその文書）を PDF として fileName に書く。</summary>
        Public Sub SavePdf(ByVal fileName As String)
            m_owner.SavePdf(fileName)
        End Sub
    End Class

    ''' <summary>CellReport.Page：ページの開始・終了。</summary>
    Public Class PageObject
        Private ReadOnly m_owner As CellReport

        Friend Sub New(ByVal owner As CellReport)
            m_owner = owner
        End Sub

        ''' <summary>テンプレートのシート sheetName で新しいページを始める（pageRange はページ範囲の文字列 "1-1" など。
        ''' 開いているページがあれば先に終える）。</summary>
        Public Sub Start(ByVal sheetName As String, ByVal pageRange As String)
            ' The sheet name is only checked for being non-empty, and pageRange is kept as text
            ' for the page heading. Nothing checks that the sheet exists in the template, whereas
            ' VB-Report builds the page from that template sheet.
            m_owner.StartPage(sheetName, pageRange)
        End Sub

        ''' <summary>ページを終える。開いていなければ何もしない。</summary>
        Public Sub [End]()
            m_owner.EndPage()
        End Sub
    End Class

    ''' <summary>CellReport.Pdf：PDF の設定（埋め込みフォントは使わないので保持するだけ）。</summary>
    Public Class PdfSettings
        Public Property EmbedFonts As String()
    End Class

    ''' <summary>セルの属性（Format = 数値の表示書式 "#,##0" など）。</summary>
    Public Class CellAttr
        Public Property Format As String
    End Class

    ''' <summary>Cell(tag, x, y) の結果：そのページのそのセル。同じタグ・位置は同じセル。</summary>
    Public Class CellObject
        Private ReadOnly m_attr As New CellAttr()
        Friend ReadOnly Tag As String
        Friend ReadOnly X, Y As Integer

        Friend Sub New(ByVal tag As String, ByVal x As Integer, ByVal y As Integer)
            Me.Tag = tag
            Me.X = x
            Me.Y = y
        End Sub

        Public Property Value As Object

        Public ReadOnly Property Attr As CellAttr
            Get
                Return m_attr
            End Get
        End Property

        ''' <summary>出力する文字（数値は Attr.Format で書式化）。</summary>
        Friend Function DisplayText() As String
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return ""
            ' Format is applied as a .NET format string with the invariant culture, not as an
            ' Excel number format. A format such as "#,##0" reads the same in both. Others can
            ' differ: in "yyyy/mm/dd", .NET reads mm as minutes where Excel reads months.
            If Not String.IsNullOrEmpty(m_attr.Format) AndAlso TypeOf Value IsNot String AndAlso TypeOf Value Is IFormattable Then
                Return DirectCast(Value, IFormattable).ToString(m_attr.Format, CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>1 行の形：「タグ (x,y): 値」。</summary>
        Friend Function Line() As String
            Return Tag & " (" & X.ToString(CultureInfo.InvariantCulture) & "," & Y.ToString(CultureInfo.InvariantCulture) & "): " & DisplayText()
        End Function
    End Class

    ''' <summary>1 ページ（シート名・範囲・書かれたセル）。</summary>
    Friend Class ReportPage
        Friend ReadOnly SheetName As String
        Friend ReadOnly PageRange As String
        Friend ReadOnly Cells As New List(Of CellObject)
        Friend ReadOnly Index As New Dictionary(Of String, CellObject)(StringComparer.Ordinal)

        Friend Sub New(ByVal sheetName As String, ByVal pageRange As String)
            Me.SheetName = sheetName
            Me.PageRange = pageRange
        End Sub

        Friend Function Heading(ByVal pageNo As Integer) As String
            Return "【" & SheetName & "】 " & PageRange & "  (" & pageNo.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        ''' <summary>出力する行（見出し・セル）。</summary>
        Friend Function Lines(ByVal pageNo As Integer) As List(Of String)
            Dim l As New List(Of String) From {Heading(pageNo), ""}
            For Each c As CellObject In Cells
                l.Add(c.Line())
            Next
            Return l
        End Function
    End Class

    ''' <summary>1 文書（名前とページ）。</summary>
    Friend Class ReportData
        Friend ReadOnly Name As String
        Friend ReadOnly Pages As New List(Of ReportPage)
        Friend TemplateLoaded As Boolean

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>Error イベントの引数。</summary>
    Public Class ReportErrorEventArgs
        Inherits EventArgs
        Private ReadOnly m_code As Integer
        Private ReadOnly m_message As String

        Public Sub New(ByVal errorCode As Integer, ByVal message As String)
            m_code = errorCode
            m_message = message
        End Sub

        ''' <summary>エラーの番号（先頭コメント参照）。</summary>
        Public ReadOnly Property ErrorCode As Integer
            Get
                Return m_code
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return m_message
            End Get
        End Property
    End Class

    Public Delegate Sub ReportErrorEventHandler(ByVal sender As Object, ByVal e As ReportErrorEventArgs)

    ''' <summary>プレビュー・印刷に渡す文書（GetDocument の結果）。各ページの行を文字で描く。</summary>
    Public Class Document
        Inherits PrintDocument

        Private ReadOnly m_pages As List(Of ReportPage)
        Private m_page As Integer
        Private m_line As Integer
        Private m_font As Font

        Friend Sub New(ByVal data As ReportData)
            m_pages = New List(Of ReportPage)(data.Pages)
            DocumentName = data.Name
        End Sub

        Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
            MyBase.OnBeginPrint(e)
            m_page = 0
            m_line = 0
            If m_font Is Nothing Then m_font = New Font(CellReport.PrintFontFamily(), 9.0F)
        End Sub

        ''' <summary>帳票の 1 ページを用紙に描く（用紙に入らない行は次の用紙へ）。</summary>
        Protected Overrides Sub OnPrintPage(ByVal e As PrintPageEventArgs)
            MyBase.OnPrintPage(e)
            If m_page >= m_pages.Count Then
                e.HasMorePages = False
                Return
            End If
            Dim lines As List(Of String) = m_pages(m_page).Lines(m_page + 1)
            ' 位置は 1/100 インチで数える。印刷ではポイント（1/72 インチ）で描く：Mono の印刷は文字の位置をポイントで受け取る
            Dim k As Single = 1.0F
            If Not PrintController.IsPreview Then
                e.Graphics.PageUnit = GraphicsUnit.Point
                k = 0.72F
            End If
            Dim lh As Single = m_font.GetHeight(100.0F) + 2
            Dim y As Single = e.MarginBounds.Top
            While m_line < lines.Count AndAlso y + lh <= e.MarginBounds.Bottom
                e.Graphics.DrawString(lines(m_line), m_font, Brushes.Black, e.MarginBounds.Left * k, y * k)
                y += lh
                m_line += 1
            End While
            If m_line >= lines.Count Then
                m_page += 1
                m_line = 0
            End If
            e.HasMorePages = m_page < m_pages.Count
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso m_font IsNot Nothing Then m_font.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>帳票部品（Designer：New CellReport(components)）。</summary>
    Public Class CellReport
        Inherits Component

        Private ReadOnly m_report As ReportObject
        Private ReadOnly m_page As PageObject
        Private ReadOnly m_pdf As New PdfSettings()
        Private ReadOnly m_done As New Dictionary(Of String, ReportData)(StringComparer.Ordinal)
        Private m_current As ReportData
        Private m_last As ReportData
        Private m_openPage As ReportPage

        Public Event [Error] As ReportErrorEventHandler

        Public Sub New(ByVal container As IContainer)
            m_report = New ReportObject(Me)
            m_page = New PageObject(Me)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property TemporaryPath As String
        ''' <summary>テンプレート（Excel ファイル）のパス。Report.File() で存在を確かめる。</summary>
        Public Property FileName As String
        Public Property OverFit As Boolean

        Public ReadOnly Property Pdf As PdfSettings
            Get
                Return m_pdf
            End Get
        End Property
        Public ReadOnly Property Report As ReportObject
            Get
                Return m_report
            End Get
        End Property
        Public ReadOnly Property Page As PageObject
            Get
                Return m_page
            End Get
        End Property

        ''' <summary>開いているページの、タグ tag から (offsetX, offsetY) ずれたセル。</summary>
        Public Function Cell(ByVal tag As String, ByVal offsetX As Integer, ByVal offsetY As Integer) As CellObject
            If m_openPage Is Nothing Then Fail(3, "ページが開始されていません。(" & tag & ")", Nothing)
            Dim key As String = tag & ChrW0 & offsetX.ToString(CultureInfo.InvariantCulture) & "," & offsetY.ToString(CultureInfo.InvariantCulture)
            Dim c As CellObject = Nothing
            If Not m_openPage.Index.TryGetValue(key, c) Then
                c = New CellObject(tag, offsetX, offsetY)
                m_openPage.Index(key) = c
                m_openPage.Cells.Add(c)
            End If
            Return c
        End Function

        Private Shared ReadOnly ChrW0 As String = Convert.ToChar(0).ToString()

        ''' <summary>終えた文書 name を印刷・プレビュー用の文書にする。</summary>
        Public Function GetDocument(ByVal name As String) As Document
            Dim data As ReportData = Nothing
            If m_current IsNot Nothing AndAlso m_current.Name = name Then
                data = m_current
            ElseIf name Is Nothing OrElse Not m_done.TryGetValue(name, data) Then
                Fail(4, "文書がありません。(" & name & ")", Nothing)
            End If
            Return New Document(data)
        End Function

        ' ---- 内部 ----

        ''' <summary>Error イベントを起こしてから例外を投げる。</summary>
        Private Sub Fail(ByVal code As Integer, ByVal message As String, ByVal ex As Exception)
            RaiseEvent [Error](Me, New ReportErrorEventArgs(code, message))
            If ex IsNot Nothing Then Throw ex
            Throw New InvalidOperationException(message)
        End Sub

        ''' <summary>Windows 以外では "\" を "/" にする。</summary>
        Friend Shared Function LocalPath(ByVal path As String) As String
            If path Is Nothing OrElse System.IO.Path.DirectorySeparatorChar = "\"c Then Return path
            Return path.Replace("\"c, "/"c)
        End Function

        Friend Sub StartReport(ByVal name As String)
            If m_current IsNot Nothing Then EndReport()
            m_current = New ReportData(If(name, ""))
        End Sub

        Friend Sub OpenTemplate()
            If m_current Is Nothing Then Fail(2, "文書が開始されていません。", Nothing)
            Dim p As String = LocalPath(FileName)
            If String.IsNullOrEmpty(p) OrElse Not System.IO.File.Exists(p) Then
                Fail(1, "テンプレートがありません。(" & FileName & ")", New FileNotFoundException("テンプレートがありません。(" & FileName & ")", FileName))
            End If
            m_current.TemplateLoaded = True
        End Sub

        Friend Sub EndReport()
            m_openPage = Nothing
            If m_current Is Nothing Then Return
            m_done(m_current.Name) = m_current
            m_last = m_current
            m_current = Nothing
        End Sub

        Friend Sub StartPage(ByVal sheetName As String, ByVal pageRange As String)
            If m_current Is Nothing OrElse Not m_current.TemplateLoaded Then Fail(2, "文書が開始されていないか、テンプレートを読み込んでいません。", Nothing)
            If String.IsNullOrEmpty(sheetName) Then Fail(5, "シート名がありません。", Nothing)
            m_openPage = New ReportPage(sheetName, If(pageRange, ""))
            m_current.Pages.Add(m_openPage)
        End Sub

        Friend Sub EndPage()
            m_openPage = Nothing
        End Sub

        Friend Sub SavePdf(ByVal fileName As String)
            Dim data As ReportData = If(m_current, m_last)
            If data Is Nothing Then Fail(4, "保存する文書がありません。", Nothing)
            System.IO.File.WriteAllBytes(LocalPath(fileName), PdfWriter.Build(data))
        End Sub

        ''' <summary>印刷に使うフォント（日本語の出るものがあればそれ）。</summary>
        Friend Shared Function PrintFontFamily() As FontFamily
            Using fonts As New System.Drawing.Text.InstalledFontCollection()
                For Each want As String In {"Noto Sans CJK JP", "Noto Sans Mono CJK JP", "IPAGothic", "MS Gothic", "ＭＳ ゴシック"}
                    For Each f As FontFamily In fonts.Families
                        If String.Equals(f.Name, want, StringComparison.OrdinalIgnoreCase) Then Return New FontFamily(f.Name)
                    Next
                Next
            End Using
            Return FontFamily.GenericSansSerif
        End Function
    End Class

    ''' <summary>最小の PDF を書く（A4 縦、文字だけ）。</summary>
    Friend NotInheritable Class PdfWriter
        Private Const C_WIDTH As Integer = 595
        Private Const C_HEIGHT As Integer = 842
        Private Const C_MARGIN As Integer = 40
        Private Const C_SIZE As Integer = 10
        Private Const C_LEADING As Integer = 14

        Private Sub New()
        End Sub

        ''' <summary>文字列を UCS-2 ビッグエンディアンの 16 進にする（BMP 外の文字は "?"）。</summary>
        Private Shared Function Hex(ByVal s As String) As String
            Dim sb As New StringBuilder("<")
            For Each c As Char In s
                Dim code As Integer = Convert.ToInt32(c)
                If Char.IsSurrogate(c) Then code = &H3F
                sb.Append(code.ToString("X4", CultureInfo.InvariantCulture))
            Next
            Return sb.Append(">").ToString()
        End Function

        Private Shared Function ToUnicodeCMap() As String
            Dim ranges As New List(Of String)
            For hi As Integer = 0 To 255
                If hi >= &HD8 AndAlso hi <= &HDF Then Continue For
                Dim h As String = hi.ToString("X2", CultureInfo.InvariantCulture)
                ranges.Add("<" & h & "00> <" & h & "FF> <" & h & "00>")
            Next
            Dim sb As New StringBuilder()
            sb.Append("/CIDInit /ProcSet findresource begin" & vbLf & "12 dict begin" & vbLf & "begincmap" & vbLf)
            sb.Append("/CIDSystemInfo << /Registry (Adobe) /Ordering (UCS) /Supplement 0 >> def" & vbLf)
            sb.Append("/CMapName /Adobe-Identity-UCS def" & vbLf & "/CMapType 2 def" & vbLf)
            sb.Append("1 begincodespacerange" & vbLf & "<0000> <FFFF>" & vbLf & "endcodespacerange" & vbLf)
            For i As Integer = 0 To ranges.Count - 1 Step 100
                Dim n As Integer = Math.Min(100, ranges.Count - i)
                sb.Append(n.ToString(CultureInfo.InvariantCulture) & " beginbfrange" & vbLf)
                For j As Integer = i To i + n - 1
                    sb.Append(ranges(j) & vbLf)
                Next
                sb.Append("endbfrange" & vbLf)
            Next
            sb.Append("endcmap" & vbLf & "CMapName currentdict /CMap defineresource pop" & vbLf & "end" & vbLf & "end" & vbLf)
            Return sb.ToString()
        End Function

        Private Shared ReadOnly vbLf As String = Convert.ToChar(10).ToString()

        Friend Shared Function Build(ByVal data As ReportData) As Byte()
            ' 用紙ごとの行にする（帳票の 1 ページは新しい用紙から。入りきらない行は次の用紙へ）
            Dim sheets As New List(Of List(Of String))
            Dim perSheet As Integer = (C_HEIGHT - 2 * C_MARGIN) \ C_LEADING
            For p As Integer = 0 To data.Pages.Count - 1
                Dim lines As List(Of String) = data.Pages(p).Lines(p + 1)
                For i As Integer = 0 To lines.Count - 1 Step perSheet
                    sheets.Add(lines.GetRange(i, Math.Min(perSheet, lines.Count - i)))
                Next
            Next
            If sheets.Count = 0 Then sheets.Add(New List(Of String) From {"【" & data.Name & "】"})

            Dim objs As New List(Of String)   ' 1 から数えるオブジェクト
            objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objs.Add("")  ' 2: Pages（あとで）
            objs.Add("<< /Type /Font /Subtype /Type0 /BaseFont /HeiseiKakuGo-W5 /Encoding /UniJIS-UCS2-H /DescendantFonts [4 0 R] /ToUnicode 5 0 R >>")
            objs.Add("<< /Type /Font /Subtype /CIDFontType0 /BaseFont /HeiseiKakuGo-W5 /CIDSystemInfo << /Registry (Adobe) /Ordering (Japan1) /Supplement 2 >> /FontDescriptor 6 0 R /DW 1000 /W [1 95 500 231 632 500] >>")
            Dim cmap As String = ToUnicodeCMap()
            objs.Add("<< /Length " & cmap.Length.ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf & cmap & "endstream")
            objs.Add("<< /Type /FontDescriptor /FontName /HeiseiKakuGo-W5 /Flags 4 /FontBBox [-92 -250 1010 922] /ItalicAngle 0 /Ascent 880 /Descent -120 /CapHeight 737 /StemV 114 >>")
            Dim kids As New List(Of String)
            For Each lines As List(Of String) In sheets
                Dim content As New StringBuilder()
                content.Append("BT /F1 " & C_SIZE.ToString(CultureInfo.InvariantCulture) & " Tf " & C_LEADING.ToString(CultureInfo.InvariantCulture) & " TL ")
                content.Append(C_MARGIN.ToString(CultureInfo.InvariantCulture) & " " & (C_HEIGHT - C_MARGIN - C_SIZE).ToString(CultureInfo.InvariantCulture) & " Td" & vbLf)
                For Each l As String In lines
                    content.Append(Hex(l) & " Tj T*" & vbLf)
                Next
                content.Append("ET" & vbLf)
                Dim c As String = content.ToString()
                objs.Add("<< /Length " & c.Length.ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf & c & "endstream")
                Dim contentNo As Integer = objs.Count
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & C_WIDTH.ToString(CultureInfo.InvariantCulture) & " " & C_HEIGHT.ToString(CultureInfo.InvariantCulture) &
                         "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & contentNo.ToString(CultureInfo.InvariantCulture) & " 0 R >>")
                kids.Add(objs.Count.ToString(CultureInfo.InvariantCulture) & " 0 R")
            Next
            objs(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count.ToString(CultureInfo.InvariantCulture) & " >>"

            ' 本体はすべて ASCII
            Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objs.Count - 1
                offsets.Add(sb.Length + 0)
                sb.Append((i + 1).ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = sb.Length
            sb.Append("xref" & vbLf & "0 " & (objs.Count + 1).ToString(CultureInfo.InvariantCulture) & vbLf)
            sb.Append("0000000000 65535 f " & vbLf)
            For Each o As Integer In offsets
                sb.Append(o.ToString("D10", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1).ToString(CultureInfo.InvariantCulture) & " /Root 1 0 R >>" & vbLf)
            sb.Append("startxref" & vbLf & xref.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf)
            Return Encoding.ASCII.GetBytes(sb.ToString())
        End Function
    End Class

End Namespace
