' 代替（stand-in）：GrapeCity InputMan for Windows Forms（名前空間 GrapeCity.Win.Editors）。
' 配布されていない部品の代わりに、src/ の呼び出し側（Designer、Ctl_GcCdBox / Ctl_GcColorDate / Ctl_GcColorCombo、
' CtlDef.SetShortcuts、FK04 の事業所コンボ）が使うメンバーだけを持つ、動く WinForms の入力部品。呼び出し側から書いたもので、
' 本物の実装・値とは関係がない（列挙値は仮の値）。
' ・EditBase は System.Windows.Forms.TextBox を土台にする（Form.ActiveControl がこの部品そのものになる）。
' ・GcTextBox：Format の文字種（A = 英大文字, a = 英小文字, 9 = 数字, # = 数字と + - . , ／それ以外の文字はその文字）、
'   AllowSpace.Disable で空白を受け付けない、MaxLength は MaxLengthUnit.Byte なら Shift-JIS のバイト数（半角 1・全角 2）、
'   HighlightText で入ったとき全選択。
' ・GcDate：Value（Date?）と Text。Text に "yyyyMMdd" / "yyyy/MM/dd" / "yyyy/M/d" を入れると日付になり、表示（Text）は
'   "yyyy/MM/dd"。空にすると Value = Nothing。入力中の半端な文字は、離れるとき直前の日付に戻す。
' ・GcComboBox：Items（ListItem：Text と Tag）、SelectedIndex / SelectedItem / SelectedIndexChanged、Text、DropDownStyle、
'   DroppedDown（一覧の表示状態。▼ボタン・Alt+↓・クリックで開き、上下キーで選ぶ）。
' ・GcShortcut：SetShortcut(コントロール, キー, 処理) でキーに処理を割り当てる（そのコントロールの KeyDown で実行）。
' 見た目だけの設定（AcceptsCrLf, DisabledBackColor, Ellipsis, PromptChar, DropDown.AllowResize など）は保持するだけ。
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

Namespace Global.GrapeCity.Win.Editors

    Public Enum CrLfMode
        Disable = 0
    End Enum

    Public Enum TabCharMode
        Disable = 0
    End Enum

    Public Enum AllowSpace
        Disable = 0
    End Enum

    Public Enum EllipsisMode
        EllipsisEnd = 0
    End Enum

    Public Enum FlatStyleEx
        Flat = 0
    End Enum

    Public Enum LengthUnit
        [Byte] = 0
    End Enum

    ''' <summary>GcDate.HighlightText（All = 入ったとき全選択）。</summary>
    Public Enum HighlightText
        All = 0
    End Enum

    ''' <summary>不正な入力の扱い（Revert = 直前の値に戻す）。</summary>
    Public Enum ValueProcessOption
        Revert = 0
    End Enum

    ''' <summary>ショートカットキー：コントロールのキーに処理を割り当てる部品。</summary>
    Public Class GcShortcut
        Inherits Component

        Private ReadOnly m_map As New Dictionary(Of Control, Dictionary(Of Keys, Action))

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>target の keyData（修飾キー込み）に action を割り当てる（Nothing で外す）。フォームに割り当てるときは
        ''' KeyPreview = True にすると子コントロールのキーでも動く。</summary>
        Public Sub SetShortcut(ByVal target As Control, ByVal keyData As Keys, ByVal action As Action)
            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
            Dim keys As Dictionary(Of Keys, Action) = Nothing
            If Not m_map.TryGetValue(target, keys) Then
                keys = New Dictionary(Of Keys, Action)
                m_map(target) = keys
                AddHandler target.KeyDown, AddressOf OnTargetKeyDown
            End If
            If action Is Nothing Then
                keys.Remove(keyData)
            Else
                keys(keyData) = action
            End If
        End Sub

        Private Sub OnTargetKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            Dim keys As Dictionary(Of Keys, Action) = Nothing
            Dim action As Action = Nothing
            If e.Handled OrElse Not m_map.TryGetValue(DirectCast(sender, Control), keys) Then Return
            If Not keys.TryGetValue(e.KeyData, action) Then Return
            e.Handled = True
            e.SuppressKeyPress = True
            action()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                For Each c As Control In m_map.Keys
                    RemoveHandler c.KeyDown, AddressOf OnTargetKeyDown
                Next
                m_map.Clear()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>入力部品の土台（TextBox）。</summary>
    Public MustInherit Class EditBase
        Inherits TextBox
        Implements ISupportInitialize

        Private m_contentAlignment As ContentAlignment = ContentAlignment.MiddleLeft
        Private m_flatStyle As FlatStyleEx

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property AcceptsCrLf As CrLfMode

        ''' <summary>文字の位置（横位置だけを使う）。</summary>
        Public Property ContentAlignment As ContentAlignment
            Get
                Return m_contentAlignment
            End Get
            Set(ByVal value As ContentAlignment)
                m_contentAlignment = value
                Select Case value
                    Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                        TextAlign = HorizontalAlignment.Center
                    Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                        TextAlign = HorizontalAlignment.Right
                    Case Else
                        TextAlign = HorizontalAlignment.Left
                End Select
            End Set
        End Property

        Public Property DisabledBackColor As Color
        Public Property DisabledForeColor As Color

        ''' <summary>枠の形（Flat = 1 本線の枠）。</summary>
        Public Property FlatStyle As FlatStyleEx
            Get
                Return m_flatStyle
            End Get
            Set(ByVal value As FlatStyleEx)
                m_flatStyle = value
                BorderStyle = BorderStyle.FixedSingle
            End Set
        End Property
    End Class

    ''' <summary>フィールド型の入力部品の土台（GcDate）。</summary>
    Public MustInherit Class FieldsEditorControl
        Inherits EditBase
    End Class

    ''' <summary>文字入力（MiteRio.Ctl_GcCdBox の土台）。</summary>
    Public Class GcTextBox
        Inherits EditBase

        Private m_maxLength As Integer = 32767
        Private m_format As String = ""
        Private m_filtering As Boolean
        Private m_allowSpace As AllowSpace
        Private m_allowSpaceSet As Boolean

        Public Sub New()
        End Sub

        Public Property AcceptsTabChar As TabCharMode
        Public Property Ellipsis As EllipsisMode
        ''' <summary>入ったとき全選択する。</summary>
        Public Property HighlightText As Boolean
        Public Property MaxLengthUnit As LengthUnit
        ''' <summary>空白を受け付けるか（Disable を入れると半角・全角の空白を受け付けない）。</summary>
        Public Property AllowSpace As AllowSpace
            Get
                Return m_allowSpace
            End Get
            Set(ByVal value As AllowSpace)
                m_allowSpace = value
                m_allowSpaceSet = True
                ApplyFilter()
            End Set
        End Property

        ''' <summary>受け付ける文字種（先頭コメント参照。空 = 制限なし）。</summary>
        Public Property Format As String
            Get
                Return m_format
            End Get
            Set(ByVal value As String)
                m_format = If(value, "")
                ApplyFilter()
            End Set
        End Property

        ''' <summary>最大長（MaxLengthUnit.Byte なら半角 1・全角 2 のバイト数）。</summary>
        Public Overrides Property MaxLength As Integer
            Get
                Return m_maxLength
            End Get
            Set(ByVal value As Integer)
                m_maxLength = value
                MyBase.MaxLength = value
                ApplyFilter()
            End Set
        End Property

        ''' <summary>Shift-JIS でのバイト数（半角：ASCII と半角カナ = 1、それ以外 = 2）。</summary>
        Private Shared Function ByteCount(ByVal c As Char) As Integer
            Dim code As Integer = Convert.ToInt32(c)
            If code < &H80 OrElse (code >= &HFF61 AndAlso code <= &HFF9F) Then Return 1
            Return 2
        End Function

        Private Function Allowed(ByVal c As Char) As Boolean
            If m_allowSpaceSet AndAlso (c = " "c OrElse c = "　"c) Then Return False
            If m_format = "" Then Return True
            For Each f As Char In m_format
                Select Case f
                    Case "A"c
                        If c >= "A"c AndAlso c <= "Z"c Then Return True
                    Case "a"c
                        If c >= "a"c AndAlso c <= "z"c Then Return True
                    Case "9"c
                        If c >= "0"c AndAlso c <= "9"c Then Return True
                    Case "#"c
                        If (c >= "0"c AndAlso c <= "9"c) OrElse "+-.,".IndexOf(c) >= 0 Then Return True
                    Case Else
                        If c = f Then Return True
                End Select
            Next
            Return False
        End Function

        ''' <summary>受け付けない文字を除き、最大長で切る。</summary>
        Private Sub ApplyFilter()
            If m_filtering Then Return
            Dim src As String = MyBase.Text
            Dim sb As New System.Text.StringBuilder()
            Dim len As Integer = 0
            For Each c As Char In src
                If Not Allowed(c) Then Continue For
                Dim n As Integer = If(MaxLengthUnit = LengthUnit.Byte, ByteCount(c), 1)
                If m_maxLength > 0 AndAlso len + n > m_maxLength Then Exit For
                len += n
                sb.Append(c)
            Next
            If sb.ToString() = src Then Return
            m_filtering = True
            Try
                Dim pos As Integer = Math.Min(SelectionStart, sb.Length)
                MyBase.Text = sb.ToString()
                SelectionStart = pos
            Finally
                m_filtering = False
            End Try
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse Char.IsControl(e.KeyChar) Then Return
            If Not Allowed(e.KeyChar) Then e.Handled = True
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            ApplyFilter()
            If Not m_filtering Then MyBase.OnTextChanged(e)
        End Sub

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            MyBase.OnEnter(e)
            If HighlightText Then SelectAll()
        End Sub
    End Class

    ''' <summary>日付入力（MiteRio.Ctl_GcColorDate の土台）。表示は "yyyy/MM/dd"。</summary>
    Public Class GcDate
        Inherits FieldsEditorControl

        Private Const C_FORMAT As String = "yyyy/MM/dd"
        Private Shared ReadOnly s_formats As String() = {"yyyyMMdd", "yyyy/MM/dd", "yyyy/M/d", "yyyy-MM-dd", "yyyy-M-d"}
        Private m_value As Nullable(Of DateTime)
        Private m_setting As Boolean

        Public Sub New()
        End Sub

        Public Property HighlightText As HighlightText
        Public Property PromptChar As Char

        ''' <summary>日付（Nothing = 空）。入れると表示を "yyyy/MM/dd" にする。</summary>
        Public Property Value As Nullable(Of DateTime)
            Get
                Return m_value
            End Get
            Set(ByVal v As Nullable(Of DateTime))
                m_value = v
                ShowValue()
            End Set
        End Property

        ''' <summary>文字列を日付に直す（空 = Nothing、直せなければ False）。</summary>
        Private Shared Function TryParseDate(ByVal text As String, ByRef result As Nullable(Of DateTime)) As Boolean
            Dim t As String = If(text, "").Trim()
            If t = "" Then
                result = Nothing
                Return True
            End If
            Dim d As DateTime
            If DateTime.TryParseExact(t, s_formats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                result = d
                Return True
            End If
            Return False
        End Function

        Private Sub ShowValue()
            m_setting = True
            Try
                MyBase.Text = If(m_value.HasValue, m_value.Value.ToString(C_FORMAT, CultureInfo.InvariantCulture), "")
                SelectionStart = MyBase.Text.Length
            Finally
                m_setting = False
            End Try
        End Sub

        ''' <summary>文字が変わるたびに日付として読めれば Value にし、日が 2 桁になれば表示を "yyyy/MM/dd" にそろえる
        ''' （"2025/01/3" は 31 日の打ちかけなのでそのまま。離れるときはそろえる）。</summary>
        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            If Not m_setting Then
                Dim v As Nullable(Of DateTime) = Nothing
                Dim t As String = MyBase.Text.Trim()
                If TryParseDate(t, v) Then
                    m_value = v
                    If v.HasValue AndAlso t.Length - t.LastIndexOf("/"c) > 2 AndAlso t <> v.Value.ToString(C_FORMAT, CultureInfo.InvariantCulture) Then
                        ShowValue()
                    End If
                End If
            End If
            MyBase.OnTextChanged(e)
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse Char.IsControl(e.KeyChar) Then Return
            If Not (Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "/"c) Then e.Handled = True
        End Sub

        ''' <summary>離れるとき、表示を "yyyy/MM/dd" にそろえる（日付として読めない文字は直前の日付に戻す）。</summary>
        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            ShowValue()
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            MyBase.OnEnter(e)
            SelectAll()
        End Sub
    End Class

    ''' <summary>GcComboBox の一覧の 1 行（Text を表示し、Tag にコードなどを持つ）。</summary>
    Public Class ListItem
        Public Sub New()
        End Sub
        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub
        Public Property Text As String
        Public Property Tag As Object
        Public Overrides Function ToString() As String
            Return If(Text, "")
        End Function
    End Class

    ''' <summary>GcComboBox.Items（変わると表示を合わせる）。</summary>
    Public Class ListItemCollection
        Inherits Collection(Of ListItem)
        Private ReadOnly m_owner As GcComboBox

        Friend Sub New(ByVal owner As GcComboBox)
            m_owner = owner
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            m_owner.ItemsChanged()
        End Sub
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ListItem)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            MyBase.InsertItem(index, item)
            m_owner.ItemsChanged()
        End Sub
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            m_owner.ItemsChanged()
        End Sub
        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As ListItem)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            MyBase.SetItem(index, item)
            m_owner.ItemsChanged()
        End Sub
    End Class

    ''' <summary>GcComboBox.DropDown の設定（保持するだけ）。</summary>
    Public Class DropDownSettings
        Public Property AllowResize As Boolean
    End Class

    ''' <summary>GcComboBox.ListDisabledItemStyle（保持するだけ）。</summary>
    Public Class ItemStyle
        Public Property BackColor As Color
        Public Property ForeColor As Color
    End Class

    ''' <summary>GcComboBox.ListHeaderPane（見出しは描かないので保持するだけ）。</summary>
    Public Class ListHeaderPane
        Public Property Visible As Boolean
    End Class

    ''' <summary>コンボボックス（MiteRio.Ctl_GcColorCombo の土台）：文字欄＋▼ボタン＋一覧。</summary>
    Public Class GcComboBox
        Inherits EditBase

        Private ReadOnly m_items As ListItemCollection
        Private ReadOnly m_dropDown As New DropDownSettings()
        Private ReadOnly m_disabledStyle As New ItemStyle()
        Private ReadOnly m_headerPane As New ListHeaderPane()
        Private ReadOnly m_button As New Button()
        Private m_popup As ToolStripDropDown
        Private m_list As ListBox
        Private m_selectedIndex As Integer = -1
        Private m_style As ComboBoxStyle = ComboBoxStyle.DropDown

        Public Event SelectedIndexChanged As EventHandler

        Public Sub New()
            m_items = New ListItemCollection(Me)
            m_button.Text = "▼"
            m_button.Dock = DockStyle.Right
            m_button.Width = 17
            m_button.TabStop = False
            m_button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            m_button.FlatAppearance.BorderSize = 0
            m_button.Font = New Font(FontFamily.GenericSansSerif, 6.0F)
            m_button.Cursor = Cursors.Default
            Controls.Add(m_button)
            AddHandler m_button.Click, Sub(s, e)
                                           Focus()
                                           DroppedDown = Not DroppedDown
                                       End Sub
        End Sub

        Public ReadOnly Property Items As ListItemCollection
            Get
                Return m_items
            End Get
        End Property

        Public ReadOnly Property DropDown As DropDownSettings
            Get
                Return m_dropDown
            End Get
        End Property

        ''' <summary>DropDownList = 一覧から選ぶだけ（文字欄は読み取り専用）。</summary>
        Public Property DropDownStyle As ComboBoxStyle
            Get
                Return m_style
            End Get
            Set(ByVal value As ComboBoxStyle)
                m_style = value
                Me.ReadOnly = (value = ComboBoxStyle.DropDownList)
                If Me.ReadOnly Then BackColor = SystemColors.Window
            End Set
        End Property

        Public ReadOnly Property ListDisabledItemStyle As ItemStyle
            Get
                Return m_disabledStyle
            End Get
        End Property

        Public ReadOnly Property ListHeaderPane As ListHeaderPane
            Get
                Return m_headerPane
            End Get
        End Property

        ''' <summary>選ばれている行の位置（-1 = なし）。変えると Text をその行の文字にする。</summary>
        Public Property SelectedIndex As Integer
            Get
                Return m_selectedIndex
            End Get
            Set(ByVal value As Integer)
                If value < -1 OrElse value >= m_items.Count Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If value = m_selectedIndex Then Return
                m_selectedIndex = value
                MyBase.Text = If(value >= 0, m_items(value).ToString(), "")
                OnSelectedIndexChanged(EventArgs.Empty)
            End Set
        End Property

        ''' <summary>選ばれている行（Nothing = なし）。Items にない行を入れると選択なし。</summary>
        Public Property SelectedItem As ListItem
            Get
                Return If(m_selectedIndex >= 0, m_items(m_selectedIndex), Nothing)
            End Get
            Set(ByVal value As ListItem)
                SelectedIndex = If(value Is Nothing, -1, m_items.IndexOf(value))
            End Set
        End Property

        ''' <summary>一覧が開いているか。入れると開く・閉じる。</summary>
        Public Property DroppedDown As Boolean
            Get
                Return m_popup IsNot Nothing AndAlso m_popup.Visible
            End Get
            Set(ByVal value As Boolean)
                If value = DroppedDown Then Return
                If value Then OpenList() Else m_popup.Close()
            End Set
        End Property

        Protected Overridable Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            RaiseEvent SelectedIndexChanged(Me, e)
        End Sub

        Friend Sub ItemsChanged()
            If m_selectedIndex >= m_items.Count Then
                m_selectedIndex = -1
                MyBase.Text = ""
                OnSelectedIndexChanged(EventArgs.Empty)
            End If
            If DroppedDown Then m_popup.Close()
        End Sub

        Private Sub OpenList()
            If m_popup Is Nothing Then
                m_list = New ListBox() With {.BorderStyle = BorderStyle.None, .IntegralHeight = False}
                AddHandler m_list.MouseClick, Sub(s, e) PickFromList()
                AddHandler m_list.KeyDown, Sub(s, e)
                                               If e.KeyCode = Keys.Enter Then
                                                   e.Handled = True
                                                   PickFromList()
                                               ElseIf e.KeyCode = Keys.Escape Then
                                                   e.Handled = True
                                                   m_popup.Close()
                                               End If
                                           End Sub
                Dim host As New ToolStripControlHost(m_list) With {.Margin = Padding.Empty, .Padding = Padding.Empty, .AutoSize = False}
                m_popup = New ToolStripDropDown() With {.Padding = Padding.Empty, .AutoClose = True}
                m_popup.Items.Add(host)
            End If
            m_list.Font = Font
            m_list.Items.Clear()
            For Each it As ListItem In m_items
                m_list.Items.Add(it.ToString())
            Next
            If m_selectedIndex >= 0 Then m_list.SelectedIndex = m_selectedIndex
            Dim h As Integer = Math.Max(1, Math.Min(m_items.Count, 12)) * m_list.ItemHeight + 4
            m_list.Size = New Size(Width, h)
            m_popup.Items(0).Size = m_list.Size
            m_popup.Show(Me, New Point(0, Height))
            m_list.Focus()
        End Sub

        Private Sub PickFromList()
            If m_list.SelectedIndex >= 0 Then SelectedIndex = m_list.SelectedIndex
            m_popup.Close()
            Focus()
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Return
            If e.KeyData = (Keys.Alt Or Keys.Down) Then
                e.Handled = True
                DroppedDown = True
            ElseIf e.KeyData = Keys.Down AndAlso m_selectedIndex < m_items.Count - 1 Then
                e.Handled = True
                SelectedIndex = m_selectedIndex + 1
            ElseIf e.KeyData = Keys.Up AndAlso m_selectedIndex > 0 Then
                e.Handled = True
                SelectedIndex = m_selectedIndex - 1
            End If
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If m_style = ComboBoxStyle.DropDownList AndAlso e.Button = MouseButtons.Left Then DroppedDown = Not DroppedDown
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso m_popup IsNot Nothing Then m_popup.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
