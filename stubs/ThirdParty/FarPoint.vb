' Stand-in (代替) for FarPoint Spread for Windows Forms (FarPoint.Win, FarPoint.Win.Spread and sub-namespaces).
' Only the types and members that the code in src/ uses are declared; bodies are empty. Names and base classes
' follow the vendor's published API reference (FpSpread : Control, SheetView : Component). Enum members: only
' those the files use; numeric values are placeholders (not the vendor values).
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing

Namespace Global.FarPoint.Win

    ''' <summary>Visual-style switch used by Spread styles/headers (Designer).</summary>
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

    Public Enum OperationMode
        RowMode = 0
        ExtendedSelect = 1
    End Enum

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

    ''' <summary>Grid line settings: New GridLine(GridLineType, Color) (Designer).</summary>
    Public Class GridLine
        Public Sub New(ByVal type As GridLineType, ByVal color As Color)
        End Sub
    End Class

    ''' <summary>Sheet skin; the Designer uses the 27-argument constructor.</summary>
    Public Class SheetSkin
        Public Sub New(ByVal name As String, ByVal backColor As Color, ByVal cellBackColor As Color, ByVal cellForeColor As Color,
                       ByVal gridLineColor As Color, ByVal gridLines As GridLines, ByVal headerBackColor As Color,
                       ByVal footerBackColor As Color, ByVal headerForeColor As Color, ByVal footerForeColor As Color,
                       ByVal selectionBackColor As Color, ByVal selectionForeColor As Color, ByVal evenRowBackColor As Color,
                       ByVal oddRowBackColor As Color, ByVal flag1 As Boolean, ByVal flag2 As Boolean,
                       ByVal flag3 As Boolean, ByVal flag4 As Boolean, ByVal flag5 As Boolean,
                       ByVal flag6 As Boolean, ByVal flag7 As Boolean, ByVal flag8 As Boolean,
                       ByVal styleName1 As String, ByVal styleName2 As String, ByVal styleName3 As String,
                       ByVal styleName4 As String, ByVal styleName5 As String)
        End Sub
    End Class

    ''' <summary>Style of a cell/header area (DefaultStyle, SheetCornerStyle, FilterBarHeaderStyle ...).</summary>
    Public Class StyleInfo
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        Public Property Locked As Boolean
        Public Property Parent As String
        Public Property VisualStyles As FarPoint.Win.VisualStyles
        Public Property VerticalAlignment As CellVerticalAlignment
    End Class

    ''' <summary>One cell or a cell range (Cells(r,c) / Cells(r1,c1,r2,c2) / Cells.Get(r,c)).</summary>
    Public Class Cell
        Public Property Value As Object
        Public Property Text As String
        Public Property Font As Font
        Public Property BackColor As Color
        Public Property StyleName As String
        Public Property ParseFormatString As String
    End Class

    Public Class Cells
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer) As Cell
            Get
                Return Nothing
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer, ByVal row2 As Integer, ByVal column2 As Integer) As Cell
            Get
                Return Nothing
            End Get
        End Property
        Public Function [Get](ByVal row As Integer, ByVal column As Integer) As Cell
            Return Nothing
        End Function
    End Class

    Public Class Column
        Public Property CellType As FarPoint.Win.Spread.CellType.ICellType
        Public Property HorizontalAlignment As CellHorizontalAlignment
        Public Property VerticalAlignment As CellVerticalAlignment
        Public Property Label As String
        Public Property Locked As Boolean
        Public Property Width As Single
        Public Property Visible As Boolean
        Public Property Resizable As Boolean
        Public Property VisualStyles As FarPoint.Win.VisualStyles
    End Class

    Public Class Columns
        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return Nothing
            End Get
        End Property
        Public Function [Get](ByVal index As Integer) As Column
            Return Nothing
        End Function
        Public ReadOnly Property [Default] As Column
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class Row
        Public Property Height As Single
        Public Property ForeColor As Color
        Public Property BackColor As Color
        Public Property Resizable As Boolean
        Public Property VisualStyles As FarPoint.Win.VisualStyles
    End Class

    Public Class Rows
        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return Nothing
            End Get
        End Property
        Public Function [Get](ByVal index As Integer) As Row
            Return Nothing
        End Function
        Public ReadOnly Property [Default] As Row
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>Column header / row header / column footer / filter bar areas share this shape here.</summary>
    Public Class ColumnHeader
        Public ReadOnly Property Cells As Cells
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Columns As Columns
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return Nothing
            End Get
        End Property
        Public Property DefaultStyle As StyleInfo
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
    End Class

    Public Class RowHeader
        Public ReadOnly Property Columns As Columns
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return Nothing
            End Get
        End Property
        Public Property DefaultStyle As StyleInfo
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
        Public Property Visible As Boolean
    End Class

    Public Class ColumnFooter
        Public ReadOnly Property Columns As Columns
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return Nothing
            End Get
        End Property
        Public Property DefaultStyle As StyleInfo
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
    End Class

    Public Class FilterBar
        Public Property DefaultStyle As StyleInfo
        Public Property HorizontalGridLine As GridLine
        Public Property VerticalGridLine As GridLine
    End Class

    Public Class SheetCorner
        Public Property DefaultStyle As StyleInfo
    End Class

    ''' <summary>One sheet of an FpSpread (Designer + code). Vendor: Inherits Component.</summary>
    Public Class SheetView
        Inherits Component
        Implements ISupportInitialize

        ''' <summary>Holder of the sheet models (.Models.Selection.ClearSelection()).</summary>
        Public Class DocumentModels
            Public ReadOnly Property Selection As FarPoint.Win.Spread.Model.ISheetSelectionModel
                Get
                    Return Nothing
                End Get
            End Property
        End Class

        Public Sub New()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Sub Reset()
        End Sub

        Public Property SheetName As String
        Public Property ReferenceStyle As FarPoint.Win.Spread.Model.ReferenceStyle
        Public Property ColumnCount As Integer
        Public Property RowCount As Integer
        Public Property ActiveSkin As SheetSkin
        Public Property OperationMode As OperationMode
        Public Property Protect As Boolean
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
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Columns As Columns
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Rows As Rows
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ColumnHeader As ColumnHeader
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property RowHeader As RowHeader
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ColumnFooter As ColumnFooter
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property FilterBar As FilterBar
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property SheetCorner As SheetCorner
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Models As DocumentModels
            Get
                Return Nothing
            End Get
        End Property

        Public Function GetSelections() As FarPoint.Win.Spread.Model.CellRange()
            Return Nothing
        End Function
        Public Sub AddSelection(ByVal row As Integer, ByVal column As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer)
        End Sub
        Public Sub SetActiveCell(ByVal row As Integer, ByVal column As Integer)
        End Sub
        Public Sub AddRows(ByVal row As Integer, ByVal count As Integer)
        End Sub
    End Class

    Public Class SheetViewCollection
        Public Sub AddRange(ByVal sheets As SheetView())
        End Sub
    End Class

    ''' <summary>Arguments of FpSpread.CellDoubleClick.</summary>
    Public Class CellClickEventArgs
        Inherits EventArgs
        Public Property Cancel As Boolean
        Public ReadOnly Property Row As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Delegate Sub CellClickEventHandler(ByVal sender As Object, ByVal e As CellClickEventArgs)

    ''' <summary>The Spread control. Vendor: Inherits System.Windows.Forms.Control.</summary>
    Public Class FpSpread
        Inherits System.Windows.Forms.Control
        Implements ISupportInitialize

        Public Sub New()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property Sheets As SheetViewCollection
            Get
                Return Nothing
            End Get
        End Property
        Public Property ActiveSheet As SheetView
        Public Property TabStripPlacement As TabStripPlacement

        Public Sub SetViewportLeftColumn(ByVal sheetIndex As Integer, ByVal columnViewportIndex As Integer, ByVal value As Integer)
        End Sub
        Public Sub ShowActiveCell(ByVal verticalPosition As VerticalPosition, ByVal horizontalPosition As HorizontalPosition)
        End Sub

        Public Event CellDoubleClick As CellClickEventHandler
    End Class

End Namespace

Namespace Global.FarPoint.Win.Spread.Model

    Public Enum ReferenceStyle
        A1 = 0
        R1C1 = 1
    End Enum

    ''' <summary>A selected range (GetSelections). Vendor: public read-only fields.</summary>
    Public Class CellRange
        Public ReadOnly Row As Integer
        Public ReadOnly RowCount As Integer
    End Class

    Public Interface ISheetSelectionModel
        Sub ClearSelection()
    End Interface

End Namespace

Namespace Global.FarPoint.Win.Spread.CellType

    Public Interface ICellType
    End Interface

    Public Enum LeadingZero
        Yes = 0
    End Enum

    Public Class TextCellType
        Implements ICellType
        Public Sub New()
        End Sub
    End Class

    Public Class CurrencyCellType
        Implements ICellType
        Public Sub New()
        End Sub
        Public Property DecimalPlaces As Integer
        Public Property MaximumValue As Decimal
        Public Property MinimumValue As Decimal
        Public Property Separator As String
        Public Property ShowCurrencySymbol As Boolean
        Public Property ShowSeparator As Boolean
    End Class

End Namespace
