' 代替（stand-in）：FarPoint Spread for Windows Forms（名前空間 FarPoint.Win, FarPoint.Win.Spread, .Model, .CellType）。
' 配布されていない部品の代わりに、src/ の呼び出し側（Designer を含む）が使うメンバーだけを持つ、動く WinForms グリッド。
' 呼び出し側から書いたもので、本物の実装・値とは関係がない（列挙値は仮の値）。
' ・FpSpread（Control）はシート（SheetView）を描き（ヘッダー、セル、書式付きの文字、選択色、罫線、アクティブセル枠）、
'   マウス（クリック、Shift/Ctrl+クリック、ドラッグ、列幅の変更、ホイール）とキー（InputMap：矢印、Shift+矢印、PageUp/Down）で
'   選択し、CellClick / CellDoubleClick（Cancel 付き）を起こす。Cancel されず編集できるセル（Protect でないかロックなし）は
'   ダブルクリックでその場編集（TextBox）になる。
' ・選択：OperationMode が RowMode なら 1 行、ExtendedSelect なら複数の行範囲。マウス・キーで作る範囲は行全体で
'   Column = -1, ColumnCount = -1。AddSelection は渡された範囲をそのまま加える。
' ・書式：CurrencyCellType（DecimalPlaces, Separator, ShowSeparator, ShowCurrencySymbol, LeadingZero）と TextCellType。
'   セルの型・配置・ロックは「セルの StyleName の名前付きスタイル（FpSpread.NamedStyles）→ 列 → シートの DefaultStyle」の順に決まる。
' ・独自に足した公開メンバー（スタイル・キー操作の共通処理 SpdComm が使う）：FpSpread.NamedStyles（NamedStyleCollection）、
'   StyleInfo.Name / CellType / HorizontalAlignment、TextCellType.MaxLength、CurrencyCellType.LeadingZero、
'   FpSpread.InputMap（キー → SpreadActions）、FpSpread.FocusIndicatorColor / FocusIndicatorWidth（アクティブセル枠）。
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

Namespace Global.FarPoint.Win

    ''' <summary>表示スタイルの切り替え（見た目のみ。保持するだけ）。</summary>
    Public Enum VisualStyles
        Auto = 0
        [On] = 1
        Off = 2
    End Enum

End Namespace

Namespace Global.FarPoint.Win.Spread

    Public Enum TabStripPlacement
        Top = 0
    End Enum

    ''' <summary>選択の仕方：RowMode = 1 行だけ、ExtendedSelect = 複数の行範囲（Shift/Ctrl/ドラッグ）。</summary>
    Public Enum OperationMode
        RowMode = 0
        ExtendedSelect = 1
    End Enum

    ''' <summary>横位置。General = 数値は右寄せ、それ以外は左寄せ。</summary>
    Public Enum CellHorizontalAlignment
        General = 0
        Left = 1
        Center = 2
        Right = 3
    End Enum

    Public Enum CellVerticalAlignment
        Center = 0
    End Enum

    Public Enum GridLines
        Both = 0
    End Enum

    Public Enum GridLineType
        Flat = 0
        Lowered = 1
    End Enum

    Public Enum VerticalPosition
        Top = 0
        Nearest = 1
    End Enum

    Public Enum HorizontalPosition
        Left = 0
        Nearest = 1
    End Enum

    ''' <summary>キー操作（FpSpread.InputMap の値）。</summary>
    Public Enum SpreadActions
        None = 0
        MoveToPreviousRow
        MoveToNextRow
        MoveToPreviousColumn
        MoveToNextColumn
        ExtendToPreviousRow
        ExtendToNextRow
        MoveToPreviousPage
        MoveToNextPage
        MoveToPreviousControl
        MoveToNextControl
    End Enum

    ''' <summary>罫線（種類と色）。色は描画に使う。</summary>
    Public Class GridLine
        ''' <summary>
        ''' The line type is stored but never read. OnPaint draws every grid line as a plain
        ''' one-pixel line in m_color, so Lowered looks exactly like Flat here, whereas Spread draws
        ''' a lowered line for it.
        ''' </summary>
        Friend ReadOnly m_type As GridLineType
        Friend ReadOnly m_color As Color
        Public Sub New(ByVal type As GridLineType, ByVal color As Color)
            m_type = type
            m_color = color
        End Sub
    End Class

    ''' <summary>シートの配色一式。SheetView.ActiveSkin に入れるとシートの色に写す。</summary>
    Public Class SheetSkin
        Friend ReadOnly m_backColor, m_cellBackColor, m_cellForeColor, m_gridLineColor As Color
        Friend ReadOnly m_headerBackColor, m_headerForeColor, m_selectionBackColor, m_selectionForeColor As Color

        ''' <summary>
        ''' Only eight of the colors are kept. The skin name, grid-line setting, footer colors, even
        ''' and odd row colors, the eight flags and the five style names are dropped, and nothing
        ''' reads them back. Applying the skin therefore never gives alternating row colors, whereas
        ''' Spread's SheetSkin keeps such settings, including even and odd row colors.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal backColor As Color, ByVal cellBackColor As Color, ByVal cellForeColor As Color,
                       ByVal gridLineColor As Color, ByVal gridLines As GridLines, ByVal headerBackColor As Color,
                       ByVal footerBackColor As Color, ByVal headerForeColor As Color, ByVal footerForeColor As Color,
                       ByVal selectionBackColor As Color, ByVal selectionForeColor As Color, ByVal evenRowBackColor As Color,
                       ByVal oddRowBackColor As Color, ByVal flag1 As Boolean, ByVal flag2 As Boolean,
                       ByVal flag3 As Boolean, ByVal flag4 As Boolean, ByVal flag5 As Boolean,
                       ByVal flag6 As Boolean, ByVal flag7 As Boolean, ByVal flag8 As Boolean,
                       ByVal styleName1 As String, ByVal styleName2 As String, ByVal styleName3 As String,
                       ByVal styleName4 As String, ByVal styleName5 As String)
            m_backColor = backColor
            m_cellBackColor = cellBackColor
            m_cellForeColor = cellForeColor
            m_gridLineColor = gridLineColor
            m_headerBackColor = headerBackColor
            m_headerForeColor = headerForeColor
            m_selectionBackColor = selectionBackColor
            m_selectionForeColor = selectionForeColor
        End Sub
    End Class

    ''' <summary>スタイル（既定スタイル・ヘッダー・名前付きスタイル）。Color.Empty / Nothing / General は「指定なし」。</summary>
    Public Class StyleInfo
        Private m_locked As Boolean
        Friend m_lockedSet As Boolean

        Public Sub New()
        End Sub

        ''' <summary>名前付きスタイルとして作る（FpSpread.NamedStyles.Add で登録）。</summary>
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>名前付きスタイルの名前（Cell.StyleName で参照する）。</summary>
        Public Property Name As String
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        ''' <summary>
        ''' Parent is stored but never consulted. NamedStyleOf, CellBackColor, CellFont, IsLocked
        ''' and the other resolvers look only at the style named by the cell, whereas Spread lets a
        ''' style inherit its unset settings from the named parent style.
        ''' </summary>
        Public Property Parent As String
        Public Property VisualStyles As FarPoint.Win.VisualStyles
        Public Property VerticalAlignment As CellVerticalAlignment
        ''' <summary>このスタイルのセルの横位置（General = 指定なし）。</summary>
        Public Property HorizontalAlignment As CellHorizontalAlignment
        ''' <summary>このスタイルのセルの型（書式）。Nothing = 列の型のまま。</summary>
        Public Property CellType As FarPoint.Win.Spread.CellType.ICellType

        ''' <summary>ロック（Protect のシートで編集不可）。一度設定すると列・既定より優先。</summary>
        Public Property Locked As Boolean
            Get
                Return m_locked
            End Get
            Set(ByVal value As Boolean)
                m_locked = value
                m_lockedSet = True
            End Set
        End Property
    End Class

    ''' <summary>FpSpread の名前付きスタイル（名前 → StyleInfo）。</summary>
    Public Class NamedStyleCollection
        Private ReadOnly m_owner As FpSpread
        Private ReadOnly m_items As New Dictionary(Of String, StyleInfo)(StringComparer.Ordinal)

        Friend Sub New(ByVal owner As FpSpread)
            m_owner = owner
        End Sub

        ''' <summary>style.Name の名前で登録する（同じ名前は置き換え）。</summary>
        Public Sub Add(ByVal style As StyleInfo)
            If style Is Nothing OrElse String.IsNullOrEmpty(style.Name) Then
                Throw New ArgumentException("名前付きスタイルには名前が必要です。", NameOf(style))
            End If
            m_items(style.Name) = style
            m_owner.Invalidate()
        End Sub

        ''' <summary>名前のスタイル。無ければ Nothing。</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As StyleInfo
            Get
                Dim st As StyleInfo = Nothing
                If name IsNot Nothing AndAlso m_items.TryGetValue(name, st) Then Return st
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property
    End Class

    ''' <summary>キー → 操作の対応表（FpSpread.InputMap）。</summary>
    Public Class InputMap
        Private ReadOnly m_map As New Dictionary(Of Keys, SpreadActions)

        ''' <summary>
        ''' The default map binds only these eight keys. Spread's default input map also covers keys
        ''' such as Tab, Home, End and F2. Other keys reach the grid here only if a caller binds
        ''' them with Put.
        ''' </summary>
        Friend Sub New()
            Put(Keys.Up, SpreadActions.MoveToPreviousRow)
            Put(Keys.Down, SpreadActions.MoveToNextRow)
            Put(Keys.Left, SpreadActions.MoveToPreviousColumn)
            Put(Keys.Right, SpreadActions.MoveToNextColumn)
            Put(Keys.Shift Or Keys.Up, SpreadActions.ExtendToPreviousRow)
            Put(Keys.Shift Or Keys.Down, SpreadActions.ExtendToNextRow)
            Put(Keys.PageUp, SpreadActions.MoveToPreviousPage)
            Put(Keys.PageDown, SpreadActions.MoveToNextPage)
        End Sub

        ''' <summary>キー（修飾キー込み）に操作を割り当てる。None で割り当てを消す。</summary>
        Public Sub Put(ByVal keyData As Keys, ByVal action As SpreadActions)
            If action = SpreadActions.None Then
                m_map.Remove(keyData)
            Else
                m_map(keyData) = action
            End If
        End Sub

        ''' <summary>キーの操作（無ければ None）。</summary>
        Public Function [Get](ByVal keyData As Keys) As SpreadActions
            Dim a As SpreadActions = SpreadActions.None
            m_map.TryGetValue(keyData, a)
            Return a
        End Function
    End Class

    ''' <summary>1 セル分の中身。</summary>
    Friend Class CellData
        Friend Value As Object
        Friend Font As Font
        Friend BackColor As Color = Color.Empty
        Friend StyleName As String
        Friend ParseFormatString As String
        Friend Locked As Nullable(Of Boolean)
    End Class

    ''' <summary>セル 1 つ、または範囲（Cells(r,c) / Cells(r1,c1,r2,c2)）。範囲への設定は範囲の全セルへ、読み取りは左上のセルから。</summary>
    Public Class Cell
        Private ReadOnly m_sheet As SheetView
        Private ReadOnly m_rows As Rows
        Private ReadOnly m_r1, m_c1, m_r2, m_c2 As Integer

        Friend Sub New(ByVal sheet As SheetView, ByVal rows As Rows, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            If r1 < 0 OrElse r2 < r1 OrElse r2 >= rows.Count OrElse c1 < 0 OrElse c2 < c1 OrElse c2 >= sheet.ColumnCount Then
                Throw New ArgumentOutOfRangeException("row/column", "セルの位置が範囲外です。(" & r1 & "," & c1 & ")-(" & r2 & "," & c2 & ")")
            End If
            m_sheet = sheet
            m_rows = rows
            m_r1 = r1 : m_c1 = c1 : m_r2 = r2 : m_c2 = c2
        End Sub

        Private Function First() As CellData
            Return m_rows.PeekCell(m_r1, m_c1)
        End Function

        Private Sub SetAll(ByVal action As Action(Of Integer, Integer, CellData))
            For r As Integer = m_r1 To m_r2
                For c As Integer = m_c1 To m_c2
                    action(r, c, m_rows.GetCell(r, c))
                Next
            Next
            m_sheet.Changed(False)
        End Sub

        Public Property Value As Object
            Get
                Dim cd As CellData = First()
                Return If(cd Is Nothing, Nothing, cd.Value)
            End Get
            Set(ByVal v As Object)
                SetAll(Sub(r, c, cd) cd.Value = v)
            End Set
        End Property

        ''' <summary>表示文字列（セルの型で書式化）。設定するとセルの型で値に直す（通貨型は数値、空文字は値なし）。</summary>
        Public Property Text As String
            Get
                Return m_sheet.CellText(m_rows, m_r1, m_c1)
            End Get
            Set(ByVal v As String)
                SetAll(Sub(r, c, cd) cd.Value = m_sheet.ParseText(m_rows, r, c, v))
            End Set
        End Property

        Public Property Font As Font
            Get
                Dim cd As CellData = First()
                Return If(cd Is Nothing, Nothing, cd.Font)
            End Get
            Set(ByVal v As Font)
                SetAll(Sub(r, c, cd) cd.Font = v)
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Dim cd As CellData = First()
                Return If(cd Is Nothing, Color.Empty, cd.BackColor)
            End Get
            Set(ByVal v As Color)
                SetAll(Sub(r, c, cd) cd.BackColor = v)
            End Set
        End Property

        ''' <summary>名前付きスタイル（FpSpread.NamedStyles）の名前。</summary>
        Public Property StyleName As String
            Get
                Dim cd As CellData = First()
                Return If(cd Is Nothing, Nothing, cd.StyleName)
            End Get
            Set(ByVal v As String)
                SetAll(Sub(r, c, cd) cd.StyleName = v)
            End Set
        End Property

        ''' <summary>入力の解釈書式（保持するだけ）。</summary>
        Public Property ParseFormatString As String
            Get
                Dim cd As CellData = First()
                Return If(cd Is Nothing, Nothing, cd.ParseFormatString)
            End Get
            Set(ByVal v As String)
                SetAll(Sub(r, c, cd) cd.ParseFormatString = v)
            End Set
        End Property

        ''' <summary>ロック（左上のセルの実際のロック状態を返す）。</summary>
        Public Property Locked As Boolean
            Get
                Return m_sheet.IsLocked(m_rows, m_r1, m_c1)
            End Get
            Set(ByVal v As Boolean)
                SetAll(Sub(r, c, cd) cd.Locked = v)
            End Set
        End Property
    End Class

    ''' <summary>セルの集まり（シート本体または列ヘッダー）。</summary>
    Public Class Cells
        Private ReadOnly m_sheet As SheetView
        Private ReadOnly m_rows As Rows

        Friend Sub New(ByVal sheet As SheetView, ByVal rows As Rows)
            m_sheet = sheet
            m_rows = rows
        End Sub

        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer) As Cell
            Get
                Return New Cell(m_sheet, m_rows, row, column, row, column)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer, ByVal row2 As Integer, ByVal column2 As Integer) As Cell
            Get
                Return New Cell(m_sheet, m_rows, row, column, row2, column2)
            End Get
        End Property
        Public Function [Get](ByVal row As Integer, ByVal column As Integer) As Cell
            Return New Cell(m_sheet, m_rows, row, column, row, column)
        End Function
    End Class

    ''' <summary>列 1 本。Label は列ヘッダーのセル（最後のヘッダー行）に入る。</summary>
    Public Class Column
        Private ReadOnly m_owner As Columns
        Private ReadOnly m_index As Integer
        Private m_width As Single = -1
        Private m_visible As Boolean = True
        Private m_resizable As Nullable(Of Boolean)
        Private m_locked As Nullable(Of Boolean)
        Private m_label As String
        Private m_cellType As FarPoint.Win.Spread.CellType.ICellType
        Private m_hAlign As CellHorizontalAlignment

        Friend Sub New(ByVal owner As Columns, ByVal index As Integer)
            m_owner = owner
            m_index = index
        End Sub

        Friend ReadOnly Property LockedValue As Nullable(Of Boolean)
            Get
                Return m_locked
            End Get
        End Property

        Public Property CellType As FarPoint.Win.Spread.CellType.ICellType
            Get
                Return m_cellType
            End Get
            Set(ByVal value As FarPoint.Win.Spread.CellType.ICellType)
                m_cellType = value
                m_owner.Changed()
            End Set
        End Property
        Public Property HorizontalAlignment As CellHorizontalAlignment
            Get
                Return m_hAlign
            End Get
            Set(ByVal value As CellHorizontalAlignment)
                m_hAlign = value
                m_owner.Changed()
            End Set
        End Property
        Public Property VerticalAlignment As CellVerticalAlignment
        Public Property VisualStyles As FarPoint.Win.VisualStyles

        Public Property Label As String
            Get
                Dim hdr As Rows = m_owner.m_labelRows
                If hdr Is Nothing OrElse hdr.Count = 0 OrElse m_index < 0 Then Return m_label
                Return hdr.m_sheet.CellText(hdr, hdr.Count - 1, m_index)
            End Get
            Set(ByVal value As String)
                Dim hdr As Rows = m_owner.m_labelRows
                If hdr Is Nothing OrElse hdr.Count = 0 OrElse m_index < 0 Then
                    m_label = value
                Else
                    hdr.GetCell(hdr.Count - 1, m_index).Value = value
                End If
                m_owner.Changed()
            End Set
        End Property

        Public Property Locked As Boolean
            Get
                If m_locked.HasValue Then Return m_locked.Value
                Return m_owner.m_sheet.DefaultStyle.Locked
            End Get
            Set(ByVal value As Boolean)
                m_locked = value
            End Set
        End Property

        ''' <summary>幅（ピクセル）。未設定なら Columns.Default の幅。</summary>
        Public Property Width As Single
            Get
                If m_width < 0 Then
                    If m_owner.Default Is Me Then Return 60
                    Return m_owner.Default.Width
                End If
                Return m_width
            End Get
            Set(ByVal value As Single)
                m_width = Math.Max(0, value)
                m_owner.Changed()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
                m_owner.Changed()
            End Set
        End Property

        ''' <summary>ヘッダーの境目をドラッグして幅を変えられるか。未設定なら Columns.Default の値。</summary>
        Public Property Resizable As Boolean
            Get
                If m_resizable.HasValue Then Return m_resizable.Value
                If m_owner.Default Is Me Then Return True
                Return m_owner.Default.Resizable
            End Get
            Set(ByVal value As Boolean)
                m_resizable = value
            End Set
        End Property
    End Class

    ''' <summary>列の集まり。</summary>
    Public Class Columns
        Friend ReadOnly m_sheet As SheetView
        Friend ReadOnly m_labelRows As Rows
        Private ReadOnly m_list As New List(Of Column)
        Private ReadOnly m_default As Column

        Friend Sub New(ByVal sheet As SheetView, ByVal labelRows As Rows, ByVal count As Integer, ByVal defaultWidth As Single)
            m_sheet = sheet
            m_labelRows = labelRows
            m_default = New Column(Me, -1)
            m_default.Width = defaultWidth
            SetCount(count)
        End Sub

        Friend Sub Changed()
            m_sheet.Changed(True)
        End Sub

        Friend ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Friend Sub SetCount(ByVal n As Integer)
            If n < m_list.Count Then
                m_list.RemoveRange(n, m_list.Count - n)
            End If
            While m_list.Count < n
                m_list.Add(New Column(Me, m_list.Count))
            End While
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return [Get](index)
            End Get
        End Property
        Public Function [Get](ByVal index As Integer) As Column
            If index < 0 OrElse index >= m_list.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), "列の位置が範囲外です。(" & index & ")")
            End If
            Return m_list(index)
        End Function
        Public ReadOnly Property [Default] As Column
            Get
                Return m_default
            End Get
        End Property
    End Class

    ''' <summary>行 1 本（その行のセルも持つ）。</summary>
    Public Class Row
        Private ReadOnly m_owner As Rows
        Private m_height As Single = -1
        Private m_foreColor As Color = Color.Empty
        Private m_backColor As Color = Color.Empty
        Friend ReadOnly m_cells As New Dictionary(Of Integer, CellData)

        Friend Sub New(ByVal owner As Rows)
            m_owner = owner
        End Sub

        ''' <summary>高さ（ピクセル）。未設定なら Rows.Default の高さ。</summary>
        Public Property Height As Single
            Get
                If m_height < 0 Then
                    If m_owner.Default Is Me Then Return 20
                    Return m_owner.Default.Height
                End If
                Return m_height
            End Get
            Set(ByVal value As Single)
                m_height = Math.Max(1, value)
                m_owner.m_sheet.Changed(True)
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return m_foreColor
            End Get
            Set(ByVal value As Color)
                m_foreColor = value
                m_owner.m_sheet.Changed(False)
            End Set
        End Property
        Public Property BackColor As Color
            Get
                Return m_backColor
            End Get
            Set(ByVal value As Color)
                m_backColor = value
                m_owner.m_sheet.Changed(False)
            End Set
        End Property
        ''' <summary>行の高さを変えられるか（この代替では行の高さはマウスで変えないので保持するだけ）。</summary>
        Public Property Resizable As Boolean
        Public Property VisualStyles As FarPoint.Win.VisualStyles
    End Class

    ''' <summary>行の集まり（行はセルを持つ）。</summary>
    Public Class Rows
        Friend ReadOnly m_sheet As SheetView
        Private ReadOnly m_list As New List(Of Row)
        Private ReadOnly m_default As Row

        Friend Sub New(ByVal sheet As SheetView, ByVal count As Integer, ByVal defaultHeight As Single)
            m_sheet = sheet
            m_default = New Row(Me)
            m_default.Height = defaultHeight
            SetCount(count)
        End Sub

        Friend Sub SetCount(ByVal n As Integer)
            If n < m_list.Count Then
                m_list.RemoveRange(n, m_list.Count - n)
            End If
            While m_list.Count < n
                m_list.Add(Nothing)
            End While
        End Sub

        Friend Sub Insert(ByVal index As Integer, ByVal count As Integer)
            For i As Integer = 1 To count
                m_list.Insert(index, Nothing)
            Next
        End Sub

        ''' <summary>列数が減ったとき、はみ出たセルを捨てる。</summary>
        Friend Sub DropColumnsFrom(ByVal column As Integer)
            For Each rw As Row In m_list
                If rw Is Nothing Then Continue For
                Dim gone As New List(Of Integer)
                For Each k As Integer In rw.m_cells.Keys
                    If k >= column Then gone.Add(k)
                Next
                For Each k As Integer In gone
                    rw.m_cells.Remove(k)
                Next
            Next
        End Sub

        ''' <summary>行（作らずに見る。無ければ Nothing）。</summary>
        Friend Function Peek(ByVal index As Integer) As Row
            If index < 0 OrElse index >= m_list.Count Then Return Nothing
            Return m_list(index)
        End Function

        ''' <summary>行の高さ（行を作らずに）。</summary>
        Friend Function HeightOf(ByVal index As Integer) As Integer
            Dim rw As Row = Peek(index)
            Return CInt(If(rw Is Nothing, m_default.Height, rw.Height))
        End Function

        Friend Function PeekCell(ByVal row As Integer, ByVal column As Integer) As CellData
            Dim rw As Row = Peek(row)
            If rw Is Nothing Then Return Nothing
            Dim cd As CellData = Nothing
            rw.m_cells.TryGetValue(column, cd)
            Return cd
        End Function

        Friend Function GetCell(ByVal row As Integer, ByVal column As Integer) As CellData
            Dim rw As Row = [Get](row)
            Dim cd As CellData = Nothing
            If Not rw.m_cells.TryGetValue(column, cd) Then
                cd = New CellData()
                rw.m_cells(column) = cd
            End If
            Return cd
        End Function

        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return [Get](index)
            End Get
        End Property
        Public Function [Get](ByVal index As Integer) As Row
            If index < 0 OrElse index >= m_list.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), "行の位置が範囲外です。(" & index & ")")
            End If
            If m_list(index) Is Nothing Then m_list(index) = New Row(Me)
            Return m_list(index)
        End Function
        Public ReadOnly Property [Default] As Row
            Get
                Return m_default
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property
    End Class

    ''' <summary>列ヘッダー（1 行。列はシートの列）。</summary>
    Public Class ColumnHeader
        Private ReadOnly m_sheet As SheetView
        Friend ReadOnly m_rows As Rows
        Private ReadOnly m_cells As Cells

        Friend Sub New(ByVal sheet As SheetView)
            m_sheet = sheet
            m_rows = New Rows(sheet, 1, 20)
            m_cells = New Cells(sheet, m_rows)
        End Sub

        Public ReadOnly Property Cells As Cells
            Get
                Return m_cells
            End Get
        End Property
        Public ReadOnly Property Columns As Columns
            Get
                Return m_sheet.Columns
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return m_rows
            End Get
        End Property
        Public Property DefaultStyle As New StyleInfo()
        ''' <summary>
        ''' These header grid lines are held only. DrawHeaderCell always outlines header cells in
        ''' Color.Gray, whereas Spread draws header grid lines from these settings.
        ''' </summary>
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
    End Class

    ''' <summary>行ヘッダー（1 列、行番号を出す。行はシートの行）。</summary>
    Public Class RowHeader
        Private ReadOnly m_sheet As SheetView
        Private ReadOnly m_columns As Columns
        Private m_visible As Boolean = True

        Friend Sub New(ByVal sheet As SheetView)
            m_sheet = sheet
            m_columns = New Columns(sheet, Nothing, 1, 40)
        End Sub

        Public ReadOnly Property Columns As Columns
            Get
                Return m_columns
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return m_sheet.Rows
            End Get
        End Property
        Public Property DefaultStyle As New StyleInfo()
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
        Public Property Visible As Boolean
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
                m_sheet.Changed(True)
            End Set
        End Property
    End Class

    ''' <summary>列フッター（行 0 本。描かない。設定を保持するだけ）。</summary>
    Public Class ColumnFooter
        Private ReadOnly m_sheet As SheetView
        Private ReadOnly m_rows As Rows

        Friend Sub New(ByVal sheet As SheetView)
            m_sheet = sheet
            m_rows = New Rows(sheet, 0, 20)
        End Sub

        Public ReadOnly Property Columns As Columns
            Get
                Return m_sheet.Columns
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return m_rows
            End Get
        End Property
        Public Property DefaultStyle As New StyleInfo()
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
    End Class

    ''' <summary>フィルターバー（描かない。設定を保持するだけ）。</summary>
    Public Class FilterBar
        Public Property DefaultStyle As New StyleInfo()
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
    End Class

    ''' <summary>左上の角。</summary>
    Public Class SheetCorner
        Public Property DefaultStyle As New StyleInfo()
    End Class

    ''' <summary>シート 1 枚：セル・行・列・ヘッダー・選択・アクティブセルを持つ。</summary>
    Public Class SheetView
        Inherits Component
        Implements ISupportInitialize

        ''' <summary>シートのモデル（.Models.Selection.ClearSelection()）。</summary>
        Public Class DocumentModels
            Private ReadOnly m_selection As FarPoint.Win.Spread.Model.ISheetSelectionModel
            Friend Sub New(ByVal sheet As SheetView)
                m_selection = New SelectionModel(sheet)
            End Sub
            Public ReadOnly Property Selection As FarPoint.Win.Spread.Model.ISheetSelectionModel
                Get
                    Return m_selection
                End Get
            End Property
        End Class

        Private Class SelectionModel
            Implements FarPoint.Win.Spread.Model.ISheetSelectionModel
            Private ReadOnly m_sheet As SheetView
            Friend Sub New(ByVal sheet As SheetView)
                m_sheet = sheet
            End Sub
            Public Sub ClearSelection() Implements FarPoint.Win.Spread.Model.ISheetSelectionModel.ClearSelection
                m_sheet.m_selections.Clear()
                m_sheet.Changed(False)
            End Sub
        End Class

        Friend Owner As FpSpread
        Friend ReadOnly m_selections As New List(Of FarPoint.Win.Spread.Model.CellRange)
        Friend m_activeRow As Integer
        Friend m_activeColumn As Integer
        Friend m_anchorRow As Integer
        ' 表示位置（Reset では変えない）
        Friend m_topRow As Integer
        Friend m_leftColumn As Integer

        Private m_rows As Rows
        Private m_columns As Columns
        Private m_cells As Cells
        Private m_columnHeader As ColumnHeader
        Private m_rowHeader As RowHeader
        Private m_columnFooter As ColumnFooter
        Private m_filterBar As FilterBar
        Private m_sheetCorner As SheetCorner
        Private m_models As DocumentModels
        Private m_init As Integer
        Private m_operationMode As OperationMode
        Private m_protect As Boolean
        Private m_skin As SheetSkin

        Public Sub New()
            Reset()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            m_init += 1
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If m_init > 0 Then m_init -= 1
            Changed(True)
        End Sub

        ''' <summary>シートを初期状態（3 行 3 列、空、既定のスタイル）に戻す。</summary>
        Public Sub Reset()
            m_init += 1
            m_rows = New Rows(Me, 3, 20)
            m_columnHeader = New ColumnHeader(Me)
            m_columns = New Columns(Me, m_columnHeader.m_rows, 3, 60)
            m_cells = New Cells(Me, m_rows)
            m_rowHeader = New RowHeader(Me)
            m_columnFooter = New ColumnFooter(Me)
            m_filterBar = New FilterBar()
            m_sheetCorner = New SheetCorner()
            m_models = New DocumentModels(Me)
            m_selections.Clear()
            m_activeRow = 0
            m_activeColumn = 0
            m_anchorRow = 0
            ' Selection mode starts at ExtendedSelect here, whereas Spread's own default is
            ' OperationMode.Normal, a member this enum does not have.
            m_operationMode = OperationMode.ExtendedSelect
            m_protect = True
            DefaultStyle = New StyleInfo() With {.BackColor = Color.White, .ForeColor = Color.Black}
            SheetCornerStyle = New StyleInfo()
            ColumnFooterSheetCornerStyle = New StyleInfo()
            FilterBarHeaderStyle = New StyleInfo()
            GrayAreaBackColor = SystemColors.AppWorkspace
            SelectionBackColor = SystemColors.Highlight
            SelectionForeColor = SystemColors.HighlightText
            HorizontalGridLine = New GridLine(GridLineType.Flat, Color.Silver)
            VerticalGridLine = New GridLine(GridLineType.Flat, Color.Silver)
            m_columnHeader.DefaultStyle.BackColor = SystemColors.Control
            m_columnHeader.DefaultStyle.ForeColor = SystemColors.ControlText
            m_rowHeader.DefaultStyle.BackColor = SystemColors.Control
            m_rowHeader.DefaultStyle.ForeColor = SystemColors.ControlText
            m_init -= 1
            Changed(True)
        End Sub

        ''' <summary>変更を表示に伝える（structural = 行数・列数・大きさが変わった）。</summary>
        Friend Sub Changed(ByVal structural As Boolean)
            If m_init = 0 AndAlso Owner IsNot Nothing Then Owner.SheetChanged(Me, structural)
        End Sub

        Public Property SheetName As String
        Public Property ReferenceStyle As FarPoint.Win.Spread.Model.ReferenceStyle

        Public Property ColumnCount As Integer
            Get
                Return m_columns.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                m_columns.SetCount(value)
                m_rows.DropColumnsFrom(value)
                m_columnHeader.m_rows.DropColumnsFrom(value)
                m_activeColumn = Math.Max(0, Math.Min(m_activeColumn, value - 1))
                Changed(True)
            End Set
        End Property

        ''' <summary>行数。減らすとはみ出た行（セル・色）と、その行にかかる選択を捨てる。</summary>
        Public Property RowCount As Integer
            Get
                Return m_rows.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                m_rows.SetCount(value)
                m_selections.RemoveAll(Function(x) x.Row + Math.Max(1, x.RowCount) > value)
                m_activeRow = Math.Max(0, Math.Min(m_activeRow, value - 1))
                m_anchorRow = Math.Max(0, Math.Min(m_anchorRow, value - 1))
                m_topRow = Math.Max(0, Math.Min(m_topRow, value - 1))
                Changed(True)
            End Set
        End Property

        ''' <summary>配色一式。入れるとシートの色（灰色域・セル・罫線・ヘッダー・選択）に写す。</summary>
        Public Property ActiveSkin As SheetSkin
            Get
                Return m_skin
            End Get
            Set(ByVal value As SheetSkin)
                m_skin = value
                If value Is Nothing Then Return
                GrayAreaBackColor = value.m_backColor
                DefaultStyle.BackColor = value.m_cellBackColor
                DefaultStyle.ForeColor = value.m_cellForeColor
                HorizontalGridLine = New GridLine(GridLineType.Flat, value.m_gridLineColor)
                VerticalGridLine = New GridLine(GridLineType.Flat, value.m_gridLineColor)
                m_columnHeader.DefaultStyle.BackColor = value.m_headerBackColor
                m_columnHeader.DefaultStyle.ForeColor = value.m_headerForeColor
                m_rowHeader.DefaultStyle.BackColor = value.m_headerBackColor
                m_rowHeader.DefaultStyle.ForeColor = value.m_headerForeColor
                SelectionBackColor = value.m_selectionBackColor
                SelectionForeColor = value.m_selectionForeColor
                Changed(False)
            End Set
        End Property

        Public Property OperationMode As OperationMode
            Get
                Return m_operationMode
            End Get
            Set(ByVal value As OperationMode)
                m_operationMode = value
                ' 1 行選択に変えたら最後の範囲の先頭行だけ残す
                If value = OperationMode.RowMode AndAlso m_selections.Count > 0 Then
                    Dim last As FarPoint.Win.Spread.Model.CellRange = m_selections(m_selections.Count - 1)
                    m_selections.Clear()
                    m_selections.Add(New FarPoint.Win.Spread.Model.CellRange(last.Row, -1, 1, -1))
                End If
                Changed(False)
            End Set
        End Property

        ''' <summary>保護：True のときロックされたセルは編集できない。</summary>
        Public Property Protect As Boolean
            Get
                Return m_protect
            End Get
            Set(ByVal value As Boolean)
                m_protect = value
            End Set
        End Property

        Public Property GrayAreaBackColor As Color
        Public Property SelectionBackColor As Color
        Public Property SelectionForeColor As Color
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
        Public Property VisualStyles As FarPoint.Win.VisualStyles
        Public Property DefaultStyle As StyleInfo
        Public Property SheetCornerStyle As StyleInfo
        Public Property SheetCornerHorizontalGridLine As GridLine
        Public Property SheetCornerVerticalGridLine As GridLine
        Public Property ColumnFooterSheetCornerStyle As StyleInfo
        Public Property ColumnFooterSheetCornerHorizontalGridLine As GridLine
        Public Property ColumnFooterSheetCornerVerticalGridLine As GridLine
        Public Property FilterBarHeaderStyle As StyleInfo
        Public Property FilterBarHeaderHorizontalGridLine As GridLine
        Public Property FilterBarHeaderVerticalGridLine As GridLine

        Public ReadOnly Property Cells As Cells
            Get
                Return m_cells
            End Get
        End Property
        Public ReadOnly Property Columns As Columns
            Get
                Return m_columns
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return m_rows
            End Get
        End Property
        Public ReadOnly Property ColumnHeader As ColumnHeader
            Get
                Return m_columnHeader
            End Get
        End Property
        Public ReadOnly Property RowHeader As RowHeader
            Get
                Return m_rowHeader
            End Get
        End Property
        Public ReadOnly Property ColumnFooter As ColumnFooter
            Get
                Return m_columnFooter
            End Get
        End Property
        Public ReadOnly Property FilterBar As FilterBar
            Get
                Return m_filterBar
            End Get
        End Property
        Public ReadOnly Property SheetCorner As SheetCorner
            Get
                Return m_sheetCorner
            End Get
        End Property
        Public ReadOnly Property Models As DocumentModels
            Get
                Return m_models
            End Get
        End Property

        ''' <summary>選択範囲の一覧（写し）。何も選択されていなければ長さ 0。</summary>
        Public Function GetSelections() As FarPoint.Win.Spread.Model.CellRange()
            Return m_selections.ToArray()
        End Function

        ''' <summary>選択範囲を加える。</summary>
        Public Sub AddSelection(ByVal row As Integer, ByVal column As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer)
            If row < 0 OrElse rowCount < 1 OrElse row + rowCount > Me.RowCount Then
                Throw New ArgumentOutOfRangeException(NameOf(row), "選択する行が範囲外です。(" & row & "," & rowCount & ")")
            End If
            m_selections.Add(New FarPoint.Win.Spread.Model.CellRange(row, column, rowCount, columnCount))
            Changed(False)
        End Sub

        Public Sub SetActiveCell(ByVal row As Integer, ByVal column As Integer)
            If row < 0 OrElse row >= RowCount OrElse column < 0 OrElse column >= ColumnCount Then
                Throw New ArgumentOutOfRangeException(NameOf(row), "アクティブセルが範囲外です。(" & row & "," & column & ")")
            End If
            m_activeRow = row
            m_activeColumn = column
            m_anchorRow = row
            Changed(False)
        End Sub

        ''' <summary>row の位置に空の行を count 行差し込む（下の行はずれる）。</summary>
        Public Sub AddRows(ByVal row As Integer, ByVal count As Integer)
            If row < 0 OrElse row > RowCount OrElse count < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(row), "行を追加する位置が範囲外です。(" & row & ")")
            End If
            m_rows.Insert(row, count)
            For i As Integer = 0 To m_selections.Count - 1
                Dim s As FarPoint.Win.Spread.Model.CellRange = m_selections(i)
                If s.Row >= row Then m_selections(i) = New FarPoint.Win.Spread.Model.CellRange(s.Row + count, s.Column, s.RowCount, s.ColumnCount)
            Next
            If m_activeRow >= row AndAlso RowCount > count Then m_activeRow += count
            Changed(True)
        End Sub

        ' ---- 内部：書式・スタイル解決 ----

        Private Function NamedStyleOf(ByVal cd As CellData) As StyleInfo
            If cd Is Nothing OrElse String.IsNullOrEmpty(cd.StyleName) OrElse Owner Is Nothing Then Return Nothing
            Return Owner.NamedStyles(cd.StyleName)
        End Function

        Friend Function CellTypeOf(ByVal rows As Rows, ByVal row As Integer, ByVal column As Integer) As FarPoint.Win.Spread.CellType.ICellType
            If rows IsNot m_rows Then Return Nothing
            Dim st As StyleInfo = NamedStyleOf(rows.PeekCell(row, column))
            If st IsNot Nothing AndAlso st.CellType IsNot Nothing Then Return st.CellType
            If column < m_columns.Count Then Return m_columns(column).CellType
            Return Nothing
        End Function

        Friend Function CellText(ByVal rows As Rows, ByVal row As Integer, ByVal column As Integer) As String
            Dim cd As CellData = rows.PeekCell(row, column)
            If cd Is Nothing OrElse cd.Value Is Nothing Then Return ""
            Dim ct As FarPoint.Win.Spread.CellType.ICellType = CellTypeOf(rows, row, column)
            If TypeOf ct Is FarPoint.Win.Spread.CellType.CurrencyCellType Then
                Return DirectCast(ct, FarPoint.Win.Spread.CellType.CurrencyCellType).FormatValue(cd.Value)
            End If
            Return Convert.ToString(cd.Value, CultureInfo.CurrentCulture)
        End Function

        Friend Function ParseText(ByVal rows As Rows, ByVal row As Integer, ByVal column As Integer, ByVal text As String) As Object
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim ct As FarPoint.Win.Spread.CellType.ICellType = CellTypeOf(rows, row, column)
            If TypeOf ct Is FarPoint.Win.Spread.CellType.CurrencyCellType Then
                Return DirectCast(ct, FarPoint.Win.Spread.CellType.CurrencyCellType).ParseText(text)
            End If
            Return text
        End Function

        Friend Function IsLocked(ByVal rows As Rows, ByVal row As Integer, ByVal column As Integer) As Boolean
            Dim cd As CellData = rows.PeekCell(row, column)
            If cd IsNot Nothing AndAlso cd.Locked.HasValue Then Return cd.Locked.Value
            Dim st As StyleInfo = NamedStyleOf(cd)
            If st IsNot Nothing AndAlso st.m_lockedSet Then Return st.Locked
            If rows Is m_rows AndAlso column < m_columns.Count AndAlso m_columns(column).LockedValue.HasValue Then
                Return m_columns(column).LockedValue.Value
            End If
            Return DefaultStyle.Locked
        End Function

        Friend Function IsEditable(ByVal row As Integer, ByVal column As Integer) As Boolean
            Return Not (m_protect AndAlso IsLocked(m_rows, row, column))
        End Function

        Friend Function HorizontalAlignmentOf(ByVal row As Integer, ByVal column As Integer) As CellHorizontalAlignment
            Dim cd As CellData = m_rows.PeekCell(row, column)
            Dim st As StyleInfo = NamedStyleOf(cd)
            If st IsNot Nothing AndAlso st.HorizontalAlignment <> CellHorizontalAlignment.General Then Return st.HorizontalAlignment
            Dim h As CellHorizontalAlignment = m_columns(column).HorizontalAlignment
            If h <> CellHorizontalAlignment.General Then Return h
            If cd IsNot Nothing AndAlso cd.Value IsNot Nothing AndAlso IsNumber(cd.Value) Then Return CellHorizontalAlignment.Right
            If TypeOf CellTypeOf(m_rows, row, column) Is FarPoint.Win.Spread.CellType.CurrencyCellType Then Return CellHorizontalAlignment.Right
            Return CellHorizontalAlignment.Left
        End Function

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Return TypeOf v Is Decimal OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Double OrElse
                   TypeOf v Is Single OrElse TypeOf v Is Short OrElse TypeOf v Is Byte
        End Function

        Friend Function CellBackColor(ByVal row As Integer, ByVal column As Integer) As Color
            Dim cd As CellData = m_rows.PeekCell(row, column)
            If cd IsNot Nothing AndAlso Not cd.BackColor.IsEmpty Then Return cd.BackColor
            Dim st As StyleInfo = NamedStyleOf(cd)
            If st IsNot Nothing AndAlso Not st.BackColor.IsEmpty Then Return st.BackColor
            Dim rw As Row = m_rows.Peek(row)
            If rw IsNot Nothing AndAlso Not rw.BackColor.IsEmpty Then Return rw.BackColor
            If Not DefaultStyle.BackColor.IsEmpty Then Return DefaultStyle.BackColor
            Return Color.White
        End Function

        Friend Function CellForeColor(ByVal row As Integer, ByVal column As Integer) As Color
            Dim rw As Row = m_rows.Peek(row)
            If rw IsNot Nothing AndAlso Not rw.ForeColor.IsEmpty Then Return rw.ForeColor
            Dim st As StyleInfo = NamedStyleOf(m_rows.PeekCell(row, column))
            If st IsNot Nothing AndAlso Not st.ForeColor.IsEmpty Then Return st.ForeColor
            If Not DefaultStyle.ForeColor.IsEmpty Then Return DefaultStyle.ForeColor
            Return Color.Black
        End Function

        Friend Function CellFont(ByVal rows As Rows, ByVal row As Integer, ByVal column As Integer, ByVal areaStyle As StyleInfo) As Font
            Dim cd As CellData = rows.PeekCell(row, column)
            If cd IsNot Nothing AndAlso cd.Font IsNot Nothing Then Return cd.Font
            Dim st As StyleInfo = NamedStyleOf(cd)
            If st IsNot Nothing AndAlso st.Font IsNot Nothing Then Return st.Font
            If areaStyle IsNot Nothing AndAlso areaStyle.Font IsNot Nothing Then Return areaStyle.Font
            Return Nothing
        End Function

        Friend Function IsSelected(ByVal row As Integer, ByVal column As Integer) As Boolean
            For Each s As FarPoint.Win.Spread.Model.CellRange In m_selections
                If row >= s.Row AndAlso row < s.Row + s.RowCount AndAlso
                   (s.Column < 0 OrElse (column >= s.Column AndAlso column < s.Column + s.ColumnCount)) Then Return True
            Next
            Return False
        End Function

        Friend Function IsRowSelected(ByVal row As Integer) As Boolean
            For Each s As FarPoint.Win.Spread.Model.CellRange In m_selections
                If row >= s.Row AndAlso row < s.Row + s.RowCount Then Return True
            Next
            Return False
        End Function

        ''' <summary>マウス・キーでの行選択。extend = 基点行からの範囲に広げる、add = 新しい範囲として加える。</summary>
        Friend Sub SelectRows(ByVal row As Integer, ByVal extend As Boolean, ByVal add As Boolean)
            If m_operationMode = OperationMode.RowMode Then
                extend = False
                add = False
            End If
            If extend AndAlso m_selections.Count > 0 Then
                Dim r1 As Integer = Math.Min(m_anchorRow, row)
                Dim r2 As Integer = Math.Max(m_anchorRow, row)
                m_selections(m_selections.Count - 1) = New FarPoint.Win.Spread.Model.CellRange(r1, -1, r2 - r1 + 1, -1)
            Else
                If Not add Then m_selections.Clear()
                m_selections.Add(New FarPoint.Win.Spread.Model.CellRange(row, -1, 1, -1))
                m_anchorRow = row
            End If
            m_activeRow = row
            Changed(False)
        End Sub
    End Class

    ''' <summary>FpSpread のシート一覧。</summary>
    Public Class SheetViewCollection
        Private ReadOnly m_owner As FpSpread
        Friend ReadOnly m_list As New List(Of SheetView)

        Friend Sub New(ByVal owner As FpSpread)
            m_owner = owner
        End Sub

        Public Sub AddRange(ByVal sheets As SheetView())
            For Each s As SheetView In sheets
                s.Owner = m_owner
                m_list.Add(s)
            Next
            If m_owner.ActiveSheet Is Nothing AndAlso m_list.Count > 0 Then m_owner.ActiveSheet = m_list(0)
            m_owner.SheetChanged(m_owner.ActiveSheet, True)
        End Sub
    End Class

    ''' <summary>CellClick / CellDoubleClick の引数。Cancel = True で既定の動作（選択・編集）をしない。</summary>
    Public Class CellClickEventArgs
        Inherits EventArgs
        Private ReadOnly m_row, m_column As Integer

        Public Sub New(ByVal row As Integer, ByVal column As Integer)
            m_row = row
            m_column = column
        End Sub

        Public Property Cancel As Boolean
        Public ReadOnly Property Row As Integer
            Get
                Return m_row
            End Get
        End Property
        Public ReadOnly Property Column As Integer
            Get
                Return m_column
            End Get
        End Property
    End Class

    Public Delegate Sub CellClickEventHandler(ByVal sender As Object, ByVal e As CellClickEventArgs)

    ''' <summary>グリッドのコントロール。アクティブなシートを描き、マウスとキーで選択する。</summary>
    Public Class FpSpread
        Inherits Control
        Implements ISupportInitialize

        Private Enum HitArea
            None
            Corner
            ColumnHeader
            RowHeader
            Cell
        End Enum

        Private ReadOnly m_sheets As SheetViewCollection
        Private ReadOnly m_namedStyles As NamedStyleCollection
        Private ReadOnly m_inputMap As New InputMap()
        Private ReadOnly m_vScroll As New VScrollBar()
        Private ReadOnly m_hScroll As New HScrollBar()
        Private m_activeSheet As SheetView
        Private m_init As Integer
        Private m_scrolling As Boolean
        Private m_vVisible, m_hVisible As Boolean
        Private m_dragSelect As Boolean
        Private m_resizeColumn As Integer = -1
        Private m_resizeStartX As Integer
        Private m_resizeStartWidth As Single
        Private m_editor As TextBox
        Private m_editRow, m_editColumn As Integer

        Public Sub New()
            m_sheets = New SheetViewCollection(Me)
            m_namedStyles = New NamedStyleCollection(Me)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            TabStop = True
            FocusIndicatorColor = Color.Black
            FocusIndicatorWidth = 1
            m_vScroll.Visible = False
            m_hScroll.Visible = False
            Controls.Add(m_vScroll)
            Controls.Add(m_hScroll)
            AddHandler m_vScroll.ValueChanged, AddressOf OnScrollChanged
            AddHandler m_hScroll.ValueChanged, AddressOf OnScrollChanged
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            m_init += 1
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If m_init > 0 Then m_init -= 1
            SheetChanged(ActiveSheet, True)
        End Sub

        Public ReadOnly Property Sheets As SheetViewCollection
            Get
                Return m_sheets
            End Get
        End Property

        Public Property ActiveSheet As SheetView
            Get
                Return m_activeSheet
            End Get
            Set(ByVal value As SheetView)
                m_activeSheet = value
                SheetChanged(value, True)
            End Set
        End Property

        ''' <summary>シート見出しの位置（シートは 1 枚だけ描くので保持するだけ）。</summary>
        Public Property TabStripPlacement As TabStripPlacement

        ''' <summary>名前付きスタイル（Cell.StyleName で参照される）。</summary>
        Public ReadOnly Property NamedStyles As NamedStyleCollection
            Get
                Return m_namedStyles
            End Get
        End Property

        ''' <summary>キー操作の割り当て（既定：矢印、Shift+上下、PageUp/Down）。</summary>
        Public ReadOnly Property InputMap As InputMap
            Get
                Return m_inputMap
            End Get
        End Property

        ''' <summary>フォーカスがあるときのアクティブセル枠の色（Color.Empty = 枠を描かない）と太さ。</summary>
        Public Property FocusIndicatorColor As Color
        Public Property FocusIndicatorWidth As Integer

        ''' <summary>
        ''' This fires only when a data cell is hit. Row-header clicks select rows without raising
        ''' it, and column-header or corner clicks do nothing. Spread raises CellClick for header
        ''' clicks too and reports them through ColumnHeader and RowHeader on its event args.
        ''' </summary>
        Public Event CellClick As CellClickEventHandler
        Public Event CellDoubleClick As CellClickEventHandler

        ''' <summary>sheetIndex のシートの表示の左端の列を value にする。</summary>
        Public Sub SetViewportLeftColumn(ByVal sheetIndex As Integer, ByVal columnViewportIndex As Integer, ByVal value As Integer)
            ' columnViewportIndex is ignored because a sheet here has a single viewport. In Spread
            ' it picks one of the column viewports of a split sheet.
            Dim s As SheetView = m_sheets.m_list(sheetIndex)
            s.m_leftColumn = Math.Max(0, value)
            SheetChanged(s, True)
        End Sub

        ''' <summary>アクティブセルが見えるように表示位置を動かす（Top/Left = その行・列を先頭に、Nearest = 最小の移動）。</summary>
        Public Sub ShowActiveCell(ByVal verticalPosition As VerticalPosition, ByVal horizontalPosition As HorizontalPosition)
            Dim s As SheetView = ActiveSheet
            If s Is Nothing Then Return
            If verticalPosition = VerticalPosition.Top Then
                s.m_topRow = s.m_activeRow
            Else
                EnsureRowVisible(s.m_activeRow)
            End If
            If horizontalPosition = HorizontalPosition.Left Then
                s.m_leftColumn = s.m_activeColumn
            Else
                EnsureColumnVisible(s.m_activeColumn)
            End If
            SheetChanged(s, True)
        End Sub

        ' ---- 表示の更新 ----

        Friend Sub SheetChanged(ByVal sheet As SheetView, ByVal structural As Boolean)
            If sheet Is Nothing OrElse sheet IsNot m_activeSheet OrElse m_init > 0 Then Return
            If structural Then UpdateScrollBars()
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            UpdateScrollBars()
        End Sub

        Private Function HeaderHeight() As Integer
            Dim s As SheetView = ActiveSheet
            Dim h As Integer = 0
            For i As Integer = 0 To s.ColumnHeader.Rows.Count - 1
                h += CInt(s.ColumnHeader.Rows(i).Height)
            Next
            Return h
        End Function

        Private Function RowHeaderWidth() As Integer
            Dim s As SheetView = ActiveSheet
            If Not s.RowHeader.Visible Then Return 0
            Return CInt(s.RowHeader.Columns(0).Width)
        End Function

        Private Function DataRight() As Integer
            Return ClientSize.Width - If(m_vVisible, m_vScroll.Width, 0)
        End Function

        Private Function DataBottom() As Integer
            Return ClientSize.Height - If(m_hVisible, m_hScroll.Height, 0)
        End Function

        ''' <summary>top 行から下に、高さ height に収まる行数（少なくとも 1）。</summary>
        Private Function RowsFitting(ByVal top As Integer, ByVal height As Integer) As Integer
            Dim s As SheetView = ActiveSheet
            Dim n As Integer = 0
            Dim y As Integer = 0
            For r As Integer = top To s.RowCount - 1
                y += s.Rows.HeightOf(r)
                If y > height Then Exit For
                n += 1
            Next
            Return Math.Max(1, n)
        End Function

        Private Function ColumnsFitting(ByVal left As Integer, ByVal width As Integer) As Integer
            Dim s As SheetView = ActiveSheet
            Dim n As Integer = 0
            Dim x As Integer = 0
            For c As Integer = left To s.ColumnCount - 1
                If Not s.Columns(c).Visible Then
                    n += 1
                    Continue For
                End If
                x += CInt(s.Columns(c).Width)
                If x > width Then Exit For
                n += 1
            Next
            Return Math.Max(1, n)
        End Function

        Private Sub UpdateScrollBars()
            Dim s As SheetView = ActiveSheet
            If s Is Nothing OrElse m_scrolling Then Return
            m_scrolling = True
            Try
                Dim totalW As Integer = 0
                For c As Integer = 0 To s.ColumnCount - 1
                    If s.Columns(c).Visible Then totalW += CInt(s.Columns(c).Width)
                Next
                Dim totalH As Integer = 0
                For r As Integer = 0 To s.RowCount - 1
                    totalH += s.Rows.HeightOf(r)
                    If totalH > ClientSize.Height Then Exit For
                Next
                Dim availW As Integer = ClientSize.Width - RowHeaderWidth()
                Dim availH As Integer = ClientSize.Height - HeaderHeight()
                Dim needH As Boolean = totalW > availW
                Dim needV As Boolean = totalH > availH - If(needH, m_hScroll.Height, 0)
                If needV AndAlso Not needH Then needH = totalW > availW - m_vScroll.Width
                m_vVisible = needV
                m_hVisible = needH
                m_vScroll.Visible = needV
                m_hScroll.Visible = needH
                m_vScroll.SetBounds(ClientSize.Width - m_vScroll.Width, 0, m_vScroll.Width, Math.Max(0, ClientSize.Height - If(needH, m_hScroll.Height, 0)))
                m_hScroll.SetBounds(0, ClientSize.Height - m_hScroll.Height, Math.Max(0, ClientSize.Width - If(needV, m_vScroll.Width, 0)), m_hScroll.Height)

                If needV Then
                    ' 最後の行までちょうど見える位置が上端の最大
                    Dim fit As Integer = RowsFittingBackward(s.RowCount - 1, DataBottom() - HeaderHeight())
                    m_vScroll.Minimum = 0
                    m_vScroll.Maximum = Math.Max(0, s.RowCount - 1)
                    m_vScroll.LargeChange = fit
                    m_vScroll.SmallChange = 1
                    s.m_topRow = Math.Max(0, Math.Min(s.m_topRow, s.RowCount - fit))
                    m_vScroll.Value = s.m_topRow
                Else
                    s.m_topRow = 0
                End If
                If needH Then
                    Dim fit As Integer = ColumnsFittingBackward(s.ColumnCount - 1, DataRight() - RowHeaderWidth())
                    m_hScroll.Minimum = 0
                    m_hScroll.Maximum = Math.Max(0, s.ColumnCount - 1)
                    m_hScroll.LargeChange = fit
                    m_hScroll.SmallChange = 1
                    s.m_leftColumn = Math.Max(0, Math.Min(s.m_leftColumn, s.ColumnCount - fit))
                    m_hScroll.Value = s.m_leftColumn
                Else
                    s.m_leftColumn = 0
                End If
            Finally
                m_scrolling = False
            End Try
        End Sub

        ''' <summary>last 行から上に、高さ height に収まる行数（少なくとも 1）。</summary>
        Private Function RowsFittingBackward(ByVal last As Integer, ByVal height As Integer) As Integer
            Dim s As SheetView = ActiveSheet
            Dim n As Integer = 0
            Dim y As Integer = 0
            For r As Integer = last To 0 Step -1
                y += s.Rows.HeightOf(r)
                If y > height Then Exit For
                n += 1
            Next
            Return Math.Max(1, n)
        End Function

        ''' <summary>last 列から左に、幅 width に収まる列数（隠れた列も数える。少なくとも 1）。</summary>
        Private Function ColumnsFittingBackward(ByVal last As Integer, ByVal width As Integer) As Integer
            Dim s As SheetView = ActiveSheet
            Dim n As Integer = 0
            Dim x As Integer = 0
            For c As Integer = last To 0 Step -1
                If s.Columns(c).Visible Then
                    x += CInt(s.Columns(c).Width)
                    If x > width Then Exit For
                End If
                n += 1
            Next
            Return Math.Max(1, n)
        End Function

        Private Sub OnScrollChanged(ByVal sender As Object, ByVal e As EventArgs)
            If m_scrolling OrElse ActiveSheet Is Nothing Then Return
            EndEdit(True)
            If sender Is m_vScroll Then
                ActiveSheet.m_topRow = m_vScroll.Value
            Else
                ActiveSheet.m_leftColumn = m_hScroll.Value
            End If
            Invalidate()
        End Sub

        Private Sub EnsureRowVisible(ByVal row As Integer)
            Dim s As SheetView = ActiveSheet
            If row < s.m_topRow Then
                s.m_topRow = row
            Else
                Dim fit As Integer = RowsFitting(s.m_topRow, DataBottom() - HeaderHeight())
                If row >= s.m_topRow + fit Then
                    s.m_topRow = Math.Max(0, row - RowsFittingBackward(row, DataBottom() - HeaderHeight()) + 1)
                End If
            End If
        End Sub

        Private Sub EnsureColumnVisible(ByVal column As Integer)
            Dim s As SheetView = ActiveSheet
            If column < s.m_leftColumn Then
                s.m_leftColumn = column
            Else
                While s.m_leftColumn < column AndAlso column >= s.m_leftColumn + ColumnsFitting(s.m_leftColumn, DataRight() - RowHeaderWidth())
                    s.m_leftColumn += 1
                End While
            End If
        End Sub

        ' ---- 位置の計算 ----

        ''' <summary>列 column の左端 x（表示されていなければ -1）。</summary>
        Private Function ColumnLeft(ByVal column As Integer) As Integer
            Dim s As SheetView = ActiveSheet
            If column < s.m_leftColumn OrElse Not s.Columns(column).Visible Then Return -1
            Dim x As Integer = RowHeaderWidth()
            For c As Integer = s.m_leftColumn To column - 1
                If s.Columns(c).Visible Then x += CInt(s.Columns(c).Width)
            Next
            Return x
        End Function

        Private Function RowTop(ByVal row As Integer) As Integer
            Dim s As SheetView = ActiveSheet
            If row < s.m_topRow Then Return -1
            Dim y As Integer = HeaderHeight()
            For r As Integer = s.m_topRow To row - 1
                y += s.Rows.HeightOf(r)
            Next
            Return y
        End Function

        Private Function CellRect(ByVal row As Integer, ByVal column As Integer) As Rectangle
            Dim x As Integer = ColumnLeft(column)
            Dim y As Integer = RowTop(row)
            If x < 0 OrElse y < 0 Then Return Rectangle.Empty
            Dim s As SheetView = ActiveSheet
            Return New Rectangle(x, y, CInt(s.Columns(column).Width), s.Rows.HeightOf(row))
        End Function

        Private Function HitTest(ByVal pt As Point, ByRef row As Integer, ByRef column As Integer) As HitArea
            Dim s As SheetView = ActiveSheet
            row = -1
            column = -1
            If s Is Nothing OrElse pt.X >= DataRight() OrElse pt.Y >= DataBottom() Then Return HitArea.None
            Dim hdrH As Integer = HeaderHeight()
            Dim rhW As Integer = RowHeaderWidth()
            If pt.X >= rhW Then
                Dim x As Integer = rhW
                For c As Integer = s.m_leftColumn To s.ColumnCount - 1
                    If Not s.Columns(c).Visible Then Continue For
                    Dim w As Integer = CInt(s.Columns(c).Width)
                    If pt.X < x + w Then
                        column = c
                        Exit For
                    End If
                    x += w
                Next
            End If
            If pt.Y >= hdrH Then
                Dim y As Integer = hdrH
                For r As Integer = s.m_topRow To s.RowCount - 1
                    Dim h As Integer = s.Rows.HeightOf(r)
                    If pt.Y < y + h Then
                        row = r
                        Exit For
                    End If
                    y += h
                    If y > DataBottom() Then Exit For
                Next
            End If
            If pt.Y < hdrH Then Return If(pt.X < rhW, HitArea.Corner, HitArea.ColumnHeader)
            If pt.X < rhW Then Return HitArea.RowHeader
            Return HitArea.Cell
        End Function

        ''' <summary>列ヘッダーの右の境目（±3 ピクセル）にある、幅を変えられる列。無ければ -1。</summary>
        Private Function ResizeColumnAt(ByVal pt As Point) As Integer
            Dim s As SheetView = ActiveSheet
            If s Is Nothing OrElse pt.Y >= HeaderHeight() Then Return -1
            Dim x As Integer = RowHeaderWidth()
            For c As Integer = s.m_leftColumn To s.ColumnCount - 1
                If Not s.Columns(c).Visible Then Continue For
                x += CInt(s.Columns(c).Width)
                If Math.Abs(pt.X - x) <= 3 Then Return If(s.Columns(c).Resizable, c, -1)
                If x > pt.X + 3 Then Exit For
            Next
            Return -1
        End Function

        ' ---- 描画 ----

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim s As SheetView = ActiveSheet
            If s Is Nothing Then
                g.Clear(SystemColors.AppWorkspace)
                Return
            End If
            g.Clear(If(s.GrayAreaBackColor.IsEmpty, SystemColors.AppWorkspace, s.GrayAreaBackColor))
            Dim right As Integer = DataRight()
            Dim bottom As Integer = DataBottom()
            Dim hdrH As Integer = HeaderHeight()
            Dim rhW As Integer = RowHeaderWidth()
            Dim hLine As Color = If(s.HorizontalGridLine Is Nothing, Color.Silver, s.HorizontalGridLine.m_color)
            Dim vLine As Color = If(s.VerticalGridLine Is Nothing, Color.Silver, s.VerticalGridLine.m_color)
            Dim baseFont As Font = If(s.DefaultStyle.Font, Me.Font)

            ' セル
            Dim y As Integer = hdrH
            For r As Integer = s.m_topRow To s.RowCount - 1
                If y >= bottom Then Exit For
                Dim h As Integer = s.Rows.HeightOf(r)
                Dim x As Integer = rhW
                For c As Integer = s.m_leftColumn To s.ColumnCount - 1
                    If x >= right Then Exit For
                    If Not s.Columns(c).Visible Then Continue For
                    Dim w As Integer = CInt(s.Columns(c).Width)
                    Dim rc As New Rectangle(x, y, w, h)
                    Dim selected As Boolean = s.IsSelected(r, c)
                    Dim back As Color = If(selected, s.SelectionBackColor, s.CellBackColor(r, c))
                    Dim fore As Color = If(selected, s.SelectionForeColor, s.CellForeColor(r, c))
                    Using b As New SolidBrush(back)
                        g.FillRectangle(b, rc)
                    End Using
                    DrawText(g, s.CellText(s.Rows, r, c), If(s.CellFont(s.Rows, r, c, Nothing), baseFont), fore, rc, s.HorizontalAlignmentOf(r, c))
                    Using p As New Pen(vLine)
                        g.DrawLine(p, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                    End Using
                    Using p As New Pen(hLine)
                        g.DrawLine(p, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
                    End Using
                    x += w
                Next
                ' 行ヘッダー（行番号）
                If rhW > 0 Then
                    DrawHeaderCell(g, New Rectangle(0, y, rhW, h), CStr(r + 1), s.RowHeader.DefaultStyle, Nothing, s.IsRowSelected(r))
                End If
                y += h
            Next

            ' 列ヘッダー
            If hdrH > 0 Then
                Dim x As Integer = rhW
                For c As Integer = s.m_leftColumn To s.ColumnCount - 1
                    If x >= right Then Exit For
                    If Not s.Columns(c).Visible Then Continue For
                    Dim w As Integer = CInt(s.Columns(c).Width)
                    Dim hy As Integer = 0
                    For hr As Integer = 0 To s.ColumnHeader.Rows.Count - 1
                        Dim hh As Integer = CInt(s.ColumnHeader.Rows(hr).Height)
                        Dim txt As String = s.CellText(s.ColumnHeader.Rows, hr, c)
                        If txt = "" AndAlso hr = s.ColumnHeader.Rows.Count - 1 Then txt = DefaultColumnLabel(s, c)
                        DrawHeaderCell(g, New Rectangle(x, hy, w, hh), txt, s.ColumnHeader.DefaultStyle,
                                       s.CellFont(s.ColumnHeader.Rows, hr, c, s.ColumnHeader.DefaultStyle), False)
                        hy += hh
                    Next
                    x += w
                Next
                If rhW > 0 Then
                    DrawHeaderCell(g, New Rectangle(0, 0, rhW, hdrH), "", s.SheetCornerStyle, Nothing, False)
                End If
            End If

            ' アクティブセル枠
            If Focused AndAlso Not FocusIndicatorColor.IsEmpty AndAlso s.RowCount > 0 AndAlso s.ColumnCount > 0 Then
                Dim rc As Rectangle = CellRect(s.m_activeRow, s.m_activeColumn)
                If Not rc.IsEmpty Then
                    Using p As New Pen(FocusIndicatorColor, Math.Max(1, FocusIndicatorWidth))
                        p.Alignment = Drawing2D.PenAlignment.Inset
                        g.DrawRectangle(p, rc.X, rc.Y, rc.Width - 1, rc.Height - 1)
                    End Using
                End If
            End If
            MyBase.OnPaint(e)
        End Sub

        Private Shared Function DefaultColumnLabel(ByVal s As SheetView, ByVal column As Integer) As String
            If s.ReferenceStyle = FarPoint.Win.Spread.Model.ReferenceStyle.R1C1 Then Return CStr(column + 1)
            Dim txt As String = ""
            Dim n As Integer = column + 1
            While n > 0
                Dim m As Integer = (n - 1) Mod 26
                txt = Convert.ToChar(65 + m).ToString() & txt
                n = (n - 1) \ 26
            End While
            Return txt
        End Function

        Private Sub DrawHeaderCell(ByVal g As Graphics, ByVal rc As Rectangle, ByVal text As String, ByVal style As StyleInfo, ByVal font As Font, ByVal highlighted As Boolean)
            Dim back As Color = If(style Is Nothing OrElse style.BackColor.IsEmpty, SystemColors.Control, style.BackColor)
            If highlighted Then back = ControlPaint.Dark(back, 0.05F)
            Dim fore As Color = If(style Is Nothing OrElse style.ForeColor.IsEmpty, SystemColors.ControlText, style.ForeColor)
            Using b As New SolidBrush(back)
                g.FillRectangle(b, rc)
            End Using
            Using p As New Pen(Color.Gray)
                g.DrawLine(p, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                g.DrawLine(p, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
            End Using
            Dim f As Font = If(font, If(style IsNot Nothing AndAlso style.Font IsNot Nothing, style.Font, Me.Font))
            DrawText(g, text, f, fore, rc, CellHorizontalAlignment.Center)
        End Sub

        Private Shared Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal color As Color, ByVal rc As Rectangle, ByVal align As CellHorizontalAlignment)
            If String.IsNullOrEmpty(text) Then Return
            Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis
            Select Case align
                Case CellHorizontalAlignment.Right
                    flags = flags Or TextFormatFlags.Right
                Case CellHorizontalAlignment.Center
                    flags = flags Or TextFormatFlags.HorizontalCenter
                Case Else
                    flags = flags Or TextFormatFlags.Left
            End Select
            Dim inner As New Rectangle(rc.X + 2, rc.Y, Math.Max(0, rc.Width - 5), rc.Height)
            TextRenderer.DrawText(g, text, font, inner, color, flags)
        End Sub

        ' ---- マウス ----

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            EndEdit(True)
            If Not Focused Then Focus()
            Dim s As SheetView = ActiveSheet
            If s Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
            Dim rc As Integer = ResizeColumnAt(e.Location)
            If rc >= 0 Then
                m_resizeColumn = rc
                m_resizeStartX = e.X
                m_resizeStartWidth = s.Columns(rc).Width
                Return
            End If
            Dim row, column As Integer
            Dim area As HitArea = HitTest(e.Location, row, column)
            If row < 0 Then Return
            If area = HitArea.Cell AndAlso column >= 0 Then
                Dim args As New CellClickEventArgs(row, column)
                RaiseEvent CellClick(Me, args)
                If args.Cancel Then Return
                s.m_activeColumn = column
            ElseIf area <> HitArea.RowHeader Then
                Return
            End If
            Dim mods As Keys = Control.ModifierKeys
            s.SelectRows(row, (mods And Keys.Shift) = Keys.Shift, (mods And Keys.Control) = Keys.Control)
            m_dragSelect = True
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim s As SheetView = ActiveSheet
            If s Is Nothing Then Return
            If m_resizeColumn >= 0 Then
                s.Columns(m_resizeColumn).Width = Math.Max(4, m_resizeStartWidth + e.X - m_resizeStartX)
                Return
            End If
            If m_dragSelect AndAlso e.Button = MouseButtons.Left Then
                ' 下端・上端を越えたら 1 行ずつ送る
                If e.Y >= DataBottom() AndAlso s.m_topRow + RowsFitting(s.m_topRow, DataBottom() - HeaderHeight()) < s.RowCount Then
                    s.m_topRow += 1
                    UpdateScrollBars()
                ElseIf e.Y < HeaderHeight() AndAlso s.m_topRow > 0 Then
                    s.m_topRow -= 1
                    UpdateScrollBars()
                End If
                Dim row, column As Integer
                HitTest(New Point(Math.Max(RowHeaderWidth(), Math.Min(e.X, DataRight() - 1)),
                                  Math.Max(HeaderHeight(), Math.Min(e.Y, DataBottom() - 1))), row, column)
                If row >= 0 AndAlso row <> s.m_activeRow Then
                    s.SelectRows(row, s.OperationMode = OperationMode.ExtendedSelect, False)
                End If
                Return
            End If
            Cursor = If(ResizeColumnAt(e.Location) >= 0, Cursors.VSplit, Cursors.Default)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            m_dragSelect = False
            m_resizeColumn = -1
        End Sub

        ''' <summary>
        ''' Double-click is the only way into in-place editing in this stub. Typing a character or
        ''' pressing F2 on the active cell does not open the editor, whereas Spread starts editing
        ''' on typing.
        ''' </summary>
        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim s As SheetView = ActiveSheet
            If s Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
            Dim row, column As Integer
            If HitTest(e.Location, row, column) <> HitArea.Cell OrElse row < 0 OrElse column < 0 Then Return
            Dim args As New CellClickEventArgs(row, column)
            RaiseEvent CellDoubleClick(Me, args)
            If Not args.Cancel AndAlso Not IsDisposed AndAlso ActiveSheet Is s AndAlso row < s.RowCount AndAlso s.IsEditable(row, column) Then
                BeginEdit(row, column)
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            Dim s As SheetView = ActiveSheet
            If s Is Nothing OrElse Not m_vVisible Then Return
            Dim v As Integer = m_vScroll.Value - Math.Sign(e.Delta) * 3
            v = Math.Max(0, Math.Min(v, m_vScroll.Maximum - m_vScroll.LargeChange + 1))
            m_vScroll.Value = v
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            MyBase.OnLostFocus(e)
            Invalidate()
        End Sub

        ' ---- キー ----

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            If m_inputMap.Get(keyData) <> SpreadActions.None Then Return True
            Return MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Return
            Dim action As SpreadActions = m_inputMap.Get(e.KeyData)
            If action = SpreadActions.None Then Return
            e.Handled = True
            DoAction(action)
        End Sub

        Private Sub DoAction(ByVal action As SpreadActions)
            Dim s As SheetView = ActiveSheet
            If s Is Nothing Then Return
            Dim page As Integer = RowsFitting(s.m_topRow, DataBottom() - HeaderHeight())
            Select Case action
                Case SpreadActions.MoveToPreviousRow : MoveRow(-1, False)
                Case SpreadActions.MoveToNextRow : MoveRow(1, False)
                Case SpreadActions.ExtendToPreviousRow : MoveRow(-1, True)
                Case SpreadActions.ExtendToNextRow : MoveRow(1, True)
                Case SpreadActions.MoveToPreviousPage : MoveRow(-page, False)
                Case SpreadActions.MoveToNextPage : MoveRow(page, False)
                Case SpreadActions.MoveToPreviousColumn : MoveColumn(-1)
                Case SpreadActions.MoveToNextColumn : MoveColumn(1)
                Case SpreadActions.MoveToNextControl, SpreadActions.MoveToPreviousControl
                    Dim f As Control = FindForm()
                    If f IsNot Nothing Then f.SelectNextControl(Me, action = SpreadActions.MoveToNextControl, True, True, True)
            End Select
        End Sub

        Private Sub MoveRow(ByVal delta As Integer, ByVal extend As Boolean)
            Dim s As SheetView = ActiveSheet
            If s.RowCount = 0 OrElse s.ColumnCount = 0 Then Return
            Dim row As Integer = Math.Max(0, Math.Min(s.RowCount - 1, s.m_activeRow + delta))
            s.SelectRows(row, extend, False)
            EnsureRowVisible(row)
            SheetChanged(s, True)
        End Sub

        Private Sub MoveColumn(ByVal delta As Integer)
            Dim s As SheetView = ActiveSheet
            If s.RowCount = 0 OrElse s.ColumnCount = 0 Then Return
            Dim c As Integer = s.m_activeColumn + delta
            While c >= 0 AndAlso c < s.ColumnCount AndAlso Not s.Columns(c).Visible
                c += delta
            End While
            If c < 0 OrElse c >= s.ColumnCount Then Return
            s.m_activeColumn = c
            EnsureColumnVisible(c)
            SheetChanged(s, True)
        End Sub

        ' ---- その場編集 ----

        Private Sub BeginEdit(ByVal row As Integer, ByVal column As Integer)
            Dim s As SheetView = ActiveSheet
            Dim rc As Rectangle = CellRect(row, column)
            If rc.IsEmpty Then Return
            If m_editor Is Nothing Then
                m_editor = New TextBox() With {.BorderStyle = BorderStyle.None, .Visible = False}
                Controls.Add(m_editor)
                AddHandler m_editor.KeyDown, AddressOf OnEditorKeyDown
                AddHandler m_editor.LostFocus, Sub(sender, ev) EndEdit(True)
            End If
            m_editRow = row
            m_editColumn = column
            Dim ct As FarPoint.Win.Spread.CellType.ICellType = s.CellTypeOf(s.Rows, row, column)
            m_editor.MaxLength = If(TypeOf ct Is FarPoint.Win.Spread.CellType.TextCellType AndAlso DirectCast(ct, FarPoint.Win.Spread.CellType.TextCellType).MaxLength > 0,
                                    DirectCast(ct, FarPoint.Win.Spread.CellType.TextCellType).MaxLength, 32767)
            m_editor.Font = If(s.CellFont(s.Rows, row, column, Nothing), If(s.DefaultStyle.Font, Me.Font))
            m_editor.Bounds = New Rectangle(rc.X + 1, rc.Y + 1, Math.Max(1, rc.Width - 2), Math.Max(1, rc.Height - 2))
            m_editor.Text = s.CellText(s.Rows, row, column)
            m_editor.Visible = True
            m_editor.Focus()
            m_editor.SelectAll()
        End Sub

        Private Sub OnEditorKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                EndEdit(True)
                Focus()
            ElseIf e.KeyCode = Keys.Escape Then
                e.Handled = True
                EndEdit(False)
                Focus()
            End If
        End Sub

        ''' <summary>編集を終える（commit = 入力を書き込む。通貨型は最小値〜最大値の外なら書き込まない）。</summary>
        Private Sub EndEdit(ByVal commit As Boolean)
            If m_editor Is Nothing OrElse Not m_editor.Visible Then Return
            m_editor.Visible = False
            Dim s As SheetView = ActiveSheet
            If Not commit OrElse s Is Nothing OrElse m_editRow >= s.RowCount OrElse m_editColumn >= s.ColumnCount Then Return
            Dim v As Object = s.ParseText(s.Rows, m_editRow, m_editColumn, m_editor.Text)
            Dim ct As FarPoint.Win.Spread.CellType.ICellType = s.CellTypeOf(s.Rows, m_editRow, m_editColumn)
            If TypeOf ct Is FarPoint.Win.Spread.CellType.CurrencyCellType Then
                Dim cc As FarPoint.Win.Spread.CellType.CurrencyCellType = DirectCast(ct, FarPoint.Win.Spread.CellType.CurrencyCellType)
                If v IsNot Nothing AndAlso Not (TypeOf v Is Decimal) Then Return
                If TypeOf v Is Decimal AndAlso (CDec(v) < cc.MinimumValue OrElse CDec(v) > cc.MaximumValue) Then Return
            End If
            s.Cells(m_editRow, m_editColumn).Value = v
        End Sub
    End Class

End Namespace

Namespace Global.FarPoint.Win.Spread.Model

    Public Enum ReferenceStyle
        A1 = 0
        R1C1 = 1
    End Enum

    ''' <summary>選択範囲。Column = -1 / ColumnCount = -1 は行全体。</summary>
    Public Class CellRange
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer
        Public ReadOnly RowCount As Integer
        Public ReadOnly ColumnCount As Integer

        Public Sub New(ByVal row As Integer, ByVal column As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer)
            Me.Row = row
            Me.Column = column
            Me.RowCount = rowCount
            Me.ColumnCount = columnCount
        End Sub
    End Class

    Public Interface ISheetSelectionModel
        ''' <summary>選択をすべて外す。</summary>
        Sub ClearSelection()
    End Interface

End Namespace

Namespace Global.FarPoint.Win.Spread.CellType

    ''' <summary>セルの型（書式）。</summary>
    Public Interface ICellType
    End Interface

    ''' <summary>1 未満の数の先頭の 0：Yes = "0.5"、No = ".5"。</summary>
    Public Enum LeadingZero
        Yes = 0
        No = 1
    End Enum

    ''' <summary>文字列のセル。</summary>
    Public Class TextCellType
        Implements ICellType
        Public Sub New()
        End Sub
        ''' <summary>その場編集で入力できる最大文字数（0 = 制限なし）。</summary>
        Public Property MaxLength As Integer
    End Class

    ''' <summary>通貨（数値）のセル：小数桁・桁区切りで表示し、入力は数値に直す。</summary>
    Public Class CurrencyCellType
        Implements ICellType
        ''' <summary>
        ''' The symbol is fixed, and FormatValue and ParseText use the invariant culture with "." as
        ''' the decimal separator. Spread's CurrencyCellType takes its symbol and separators from
        ''' the current culture unless they are set.
        ''' </summary>
        Private Const C_SYMBOL As String = "¥"

        Public Sub New()
            MaximumValue = Decimal.MaxValue
            MinimumValue = Decimal.MinValue
            Separator = ","
            LeadingZero = LeadingZero.Yes
        End Sub
        Public Property DecimalPlaces As Integer
        Public Property MaximumValue As Decimal
        Public Property MinimumValue As Decimal
        Public Property Separator As String
        Public Property ShowCurrencySymbol As Boolean
        Public Property ShowSeparator As Boolean
        Public Property LeadingZero As LeadingZero

        ''' <summary>値を表示文字列にする。数値にならない値はそのまま文字列で返す。</summary>
        Friend Function FormatValue(ByVal v As Object) As String
            Dim d As Decimal
            If TypeOf v Is String Then
                If Not Decimal.TryParse(CStr(v), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return CStr(v)
            Else
                Try
                    d = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    Return Convert.ToString(v, CultureInfo.InvariantCulture)
                End Try
            End If
            Dim dp As Integer = Math.Max(0, Math.Min(28, DecimalPlaces))
            Dim nfi As NumberFormatInfo = CType(CultureInfo.InvariantCulture.NumberFormat.Clone(), NumberFormatInfo)
            nfi.NumberGroupSeparator = If(String.IsNullOrEmpty(Separator), ",", Separator)
            nfi.NumberDecimalSeparator = "."
            Dim s As String = d.ToString(If(ShowSeparator, "N", "F") & dp.ToString(CultureInfo.InvariantCulture), nfi)
            If LeadingZero = LeadingZero.No AndAlso dp > 0 Then
                If s.StartsWith("0.", StringComparison.Ordinal) Then
                    s = s.Substring(1)
                ElseIf s.StartsWith("-0.", StringComparison.Ordinal) Then
                    s = "-" & s.Substring(2)
                End If
            End If
            If ShowCurrencySymbol Then
                s = If(s.StartsWith("-", StringComparison.Ordinal), "-" & C_SYMBOL & s.Substring(1), C_SYMBOL & s)
            End If
            Return s
        End Function

        ''' <summary>入力文字列を値にする（記号・桁区切りを除いて Decimal。数値でなければ文字列のまま）。</summary>
        Friend Function ParseText(ByVal text As String) As Object
            Dim t As String = text.Replace(C_SYMBOL, "").Trim()
            If Not String.IsNullOrEmpty(Separator) Then t = t.Replace(Separator, "")
            Dim d As Decimal
            If Decimal.TryParse(t, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d
            Return text
        End Function
    End Class

End Namespace
