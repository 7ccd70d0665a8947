' SpdComm — FarPoint Spread（グリッド）の共通処理。修飾なしでも呼ばれるので Module。
' 名前付きスタイルは FpSpread.NamedStyles に登録し、セルの StyleName で使う。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports FarPoint.Win.Spread

Public Module SpdComm

    '******************************************************************
    '機能：アクティブセルの枠（フォーカス表示）を業務共通の色・太さにする
    '******************************************************************
    Public Sub SetFocusIndicator(ByVal PI_Spd As FpSpread)
        PI_Spd.FocusIndicatorColor = Color.FromArgb(0, 0, 192)
        PI_Spd.FocusIndicatorWidth = 2
    End Sub

    '******************************************************************
    '機能：キー操作の対応を業務共通にする
    '      Enter = 次の行、Shift+Enter = 前の行、Tab = 次のコントロール、Shift+Tab = 前のコントロール
    '******************************************************************
    Public Sub ChangeInputmap(ByVal PI_Spd As FpSpread)
        ' Put replaces whatever action each key had in this map, so Tab and Shift+Tab leave the
        ' grid instead of moving between cells.
        With PI_Spd.InputMap
            .Put(Keys.Enter, SpreadActions.MoveToNextRow)
            .Put(Keys.Shift Or Keys.Enter, SpreadActions.MoveToPreviousRow)
            .Put(Keys.Tab, SpreadActions.MoveToNextControl)
            .Put(Keys.Shift Or Keys.Tab, SpreadActions.MoveToPreviousControl)
        End With
    End Sub

    '******************************************************************
    '機能：文字列セルの名前付きスタイルを登録する（同じ名前は置き換え）
    '引数：PI_MaxLength = 最大文字数、PI_Locked = ロック（Protect のシートで編集不可）、PI_HAlign / PI_VAlign = 配置、
    '      PI_Format = 書式（文字列セルには書式がないので "" で呼ぶ。"" 以外は誤りとして返す）
    '戻値：0=正常, -255=異常（PO_ErrMsg にメッセージ）
    '******************************************************************
    Public Function AddNamedStyle_Text(ByVal PI_Spd As FpSpread, ByVal PI_StyleName As String, ByRef PO_ErrMsg As String, ByVal PI_MaxLength As Integer,
                                       ByVal PI_Locked As Boolean, ByVal PI_HAlign As CellHorizontalAlignment, ByVal PI_VAlign As CellVerticalAlignment,
                                       ByVal PI_Format As String) As Integer
        Dim W_Style As StyleInfo
        Dim W_Type As FarPoint.Win.Spread.CellType.TextCellType

        Try
            PO_ErrMsg = ""
            ' Nothing counts as "", so only a non-empty format is rejected; the style name in the
            ' message shows which call was wrong.
            If If(PI_Format, "") <> "" Then
                PO_ErrMsg = "文字列セルには書式を指定できません。(" & PI_StyleName & ")"
                Return -255
            End If
            ' The style is built completely before NamedStyles.Add, so an error before that point
            ' leaves the grid's styles unchanged.
            W_Type = New FarPoint.Win.Spread.CellType.TextCellType()
            W_Type.MaxLength = PI_MaxLength
            W_Style = New StyleInfo(PI_StyleName)
            W_Style.CellType = W_Type
            W_Style.Locked = PI_Locked
            W_Style.HorizontalAlignment = PI_HAlign
            W_Style.VerticalAlignment = PI_VAlign
            PI_Spd.NamedStyles.Add(W_Style)
            Return 0
        Catch ex As Exception
            ' Frame 0 of a trace taken here is this method, so the message ends with the module's
            ' type name and AddNamedStyle_Text, not the frame where ex was thrown.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name
            Return -255
        End Try
    End Function

    '******************************************************************
    '機能：通貨（数値）セルの名前付きスタイルを登録する（同じ名前は置き換え）
    '引数：PI_DecimalPlaces = 小数桁、PI_MinValue / PI_MaxValue = 範囲、PI_Locked = ロック、
    '      PI_ShowSeparator = 3 桁区切り (",")、PI_HideSymbol = 通貨記号を出さない、PI_UseRange = 範囲を使う（False は制限なし）、
    '      PI_HAlign / PI_VAlign = 配置、PI_LeadingZero = 1 未満の小数の先頭の 0
    '戻値：0=正常, -255=異常（PO_ErrMsg にメッセージ）
    '******************************************************************
    Public Function AddNamedStyle_Currency(ByVal PI_Spd As FpSpread, ByVal PI_StyleName As String, ByVal PI_DecimalPlaces As Integer,
                                           ByVal PI_MinValue As Decimal, ByVal PI_MaxValue As Decimal, ByVal PI_Locked As Boolean, ByRef PO_ErrMsg As String,
                                           ByVal PI_ShowSeparator As Boolean, ByVal PI_HideSymbol As Boolean, ByVal PI_UseRange As Boolean,
                                           ByVal PI_HAlign As CellHorizontalAlignment, ByVal PI_VAlign As CellVerticalAlignment,
                                           ByVal PI_LeadingZero As FarPoint.Win.Spread.CellType.LeadingZero) As Integer
        Dim W_Style As StyleInfo
        Dim W_Type As FarPoint.Win.Spread.CellType.CurrencyCellType

        Try
            PO_ErrMsg = ""
            ' Checked only when the range is used; equal limits pass, so Min 0 and Max 0 allows
            ' only 0, while Min 10 and Max 5 returns -255.
            If PI_UseRange AndAlso PI_MinValue > PI_MaxValue Then
                PO_ErrMsg = "最小値が最大値より大きくなっています。(" & PI_StyleName & ")"
                Return -255
            End If
            W_Type = New FarPoint.Win.Spread.CellType.CurrencyCellType()
            W_Type.DecimalPlaces = PI_DecimalPlaces
            ' Without PI_UseRange, the cell type keeps its own default limits and the given values
            ' are ignored.
            If PI_UseRange Then
                W_Type.MinimumValue = PI_MinValue
                W_Type.MaximumValue = PI_MaxValue
            End If
            ' The separator is fixed to "," whatever the culture; with ShowSeparator and 0
            ' decimals, 1234567 is shown as 1,234,567.
            W_Type.Separator = ","
            W_Type.ShowSeparator = PI_ShowSeparator
            ' PI_HideSymbol is inverted here: True hides the currency symbol.
            W_Type.ShowCurrencySymbol = Not PI_HideSymbol
            W_Type.LeadingZero = PI_LeadingZero
            W_Style = New StyleInfo(PI_StyleName)
            W_Style.CellType = W_Type
            W_Style.Locked = PI_Locked
            W_Style.HorizontalAlignment = PI_HAlign
            W_Style.VerticalAlignment = PI_VAlign
            PI_Spd.NamedStyles.Add(W_Style)
            Return 0
        Catch ex As Exception
            ' Builds the same location message as AddNamedStyle_Text, here naming
            ' AddNamedStyle_Currency.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name
            Return -255
        End Try
    End Function

End Module
