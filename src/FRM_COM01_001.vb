' FRM_COM01_001 — 入力・印刷画面の共通基本フォーム。
' 上：タイトルパネル pnlTitle（画面タイトル lblFrmTitle とタイトルメニュー titleMenu）
' 中：メインパネル pnl1（派生フォームが自分のコントロールを載せる）
' 下：フッターパネル pnlFoot（ファンクションボタン btnF1～btnF12）
' F1～F12 キーとボタンのクリックは、そのボタンが使用可のときだけ SubF1Syori～SubF12Syori を呼ぶ。
' キーは KeyPreview により派生フォームの KeyDown ハンドラが先に受け取り、e.Handled = True にしたキーは処理しない。
' F12 の既定の処理はフォームを閉じる。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Wires the twelve footer buttons and the unmodified F1 to F12 keys into one dispatch path. A key
''' is taken in ProcessCmdKey, turned into a synthetic KeyDown so derived handlers see it first, and
''' then mapped to a button index. A click reaches the same index through the button's Tag.
''' FncBtnSyori runs the matching overridable SubFnSyori only if that button is enabled. The m_btnF
''' array, slots 1 to 12, is the shared state used by dispatch, painting, layout and SyoriBtnChg.
''' </summary>
Public Class FRM_COM01_001
    Inherits System.Windows.Forms.Form

    ''' <summary>ファンクションボタンの番号（値 = ファンクションキーの番号）</summary>
    Public Enum SyoriBtnIdxCom
        F1 = 1
        F2 = 2
        F3 = 3
        F4 = 4
        F5 = 5
        F6 = 6
        F7 = 7
        F8 = 8
        F9 = 9
        F10 = 10
        F11 = 11
        F12 = 12
    End Enum

    ''' <summary>ファンクションボタンの状態（SyoriBtnChg）</summary>
    Public Enum SyoriBtnState
        CanUse = 0      '使用可
        OutOfUse = 1    '使用不可
    End Enum

    Private Const C_TITLE_HEIGHT As Integer = 34    'タイトルパネルの高さ
    Private Const C_FOOT_HEIGHT As Integer = 42     'フッターパネルの高さ
    Private Const C_BTN_MARGIN As Integer = 3       'ボタン間の余白
    Private Const C_BTN_GROUP_GAP As Integer = 8    '4 個ごとの区切りの余白

    Friend WithEvents pnlTitle As Panel
    Friend WithEvents pnlFoot As Panel
    Friend WithEvents pnl1 As Panel
    Friend WithEvents lblFrmTitle As Label
    Friend WithEvents titleMenu As MenuStrip
    Friend WithEvents btnF1 As Button
    Friend WithEvents btnF2 As Button
    Friend WithEvents btnF3 As Button
    Friend WithEvents btnF4 As Button
    Friend WithEvents btnF5 As Button
    Friend WithEvents btnF6 As Button
    Friend WithEvents btnF7 As Button
    Friend WithEvents btnF8 As Button
    Friend WithEvents btnF9 As Button
    Friend WithEvents btnF10 As Button
    Friend WithEvents btnF11 As Button
    Friend WithEvents btnF12 As Button

    '添字 1～12 = btnF1～btnF12
    Private m_btnF(12) As Button
    'ボタンに小さく表示するキー名のフォント
    Private m_fntKey As Font

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.pnlTitle = New Panel()
        Me.lblFrmTitle = New Label()
        Me.titleMenu = New MenuStrip()
        Me.pnl1 = New Panel()
        Me.pnlFoot = New Panel()
        Me.btnF1 = New Button()
        Me.btnF2 = New Button()
        Me.btnF3 = New Button()
        Me.btnF4 = New Button()
        Me.btnF5 = New Button()
        Me.btnF6 = New Button()
        Me.btnF7 = New Button()
        Me.btnF8 = New Button()
        Me.btnF9 = New Button()
        Me.btnF10 = New Button()
        Me.btnF11 = New Button()
        Me.btnF12 = New Button()
        Me.pnlTitle.SuspendLayout()
        Me.pnlFoot.SuspendLayout()
        Me.SuspendLayout()

        m_fntKey = New Font(Control.DefaultFont.FontFamily, 7.0!)

        'タイトルパネル
        Me.pnlTitle.Name = "pnlTitle"
        Me.pnlTitle.Dock = DockStyle.Top
        Me.pnlTitle.Height = C_TITLE_HEIGHT
        Me.pnlTitle.BackColor = Color.FromArgb(153, 221, 187)
        Me.lblFrmTitle.Name = "lblFrmTitle"
        Me.lblFrmTitle.Dock = DockStyle.Fill
        Me.lblFrmTitle.TextAlign = ContentAlignment.MiddleLeft
        Me.lblFrmTitle.Font = New Font(Control.DefaultFont.FontFamily, 14.0!, FontStyle.Bold)
        Me.lblFrmTitle.Padding = New Padding(8, 0, 0, 0)
        Me.titleMenu.Name = "titleMenu"
        Me.titleMenu.Dock = DockStyle.Right
        Me.titleMenu.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.titleMenu.GripStyle = ToolStripGripStyle.Hidden
        Me.titleMenu.BackColor = Me.pnlTitle.BackColor
        Me.titleMenu.Visible = False
        Me.pnlTitle.Controls.Add(Me.lblFrmTitle)
        Me.pnlTitle.Controls.Add(Me.titleMenu)

        'メインパネル
        Me.pnl1.Name = "pnl1"
        Me.pnl1.Dock = DockStyle.Fill

        'フッターパネルとファンクションボタン
        Me.pnlFoot.Name = "pnlFoot"
        Me.pnlFoot.Dock = DockStyle.Bottom
        Me.pnlFoot.Height = C_FOOT_HEIGHT
        m_btnF = New Button() {Nothing, btnF1, btnF2, btnF3, btnF4, btnF5, btnF6, btnF7, btnF8, btnF9, btnF10, btnF11, btnF12}
        For i As Integer = 1 To 12
            With m_btnF(i)
                .Name = "btnF" & i
                .Tag = i
                .Text = ""
                .TabStop = False
                .TextAlign = ContentAlignment.BottomCenter
                AddHandler .Click, AddressOf btnF_Click
                AddHandler .Paint, AddressOf btnF_Paint
            End With
            Me.pnlFoot.Controls.Add(m_btnF(i))
        Next
        '使う画面のない F1～F4 は使用不可で始める
        For i As Integer = 1 To 4
            m_btnF(i).Enabled = False
        Next
        Me.btnF12.Text = "終了"

        'フォーム（ドッキングは Controls の後ろから順に決まる：タイトル→フッター→メイン）
        Me.Controls.Add(Me.pnl1)
        Me.Controls.Add(Me.pnlFoot)
        Me.Controls.Add(Me.pnlTitle)
        Me.KeyPreview = True
        Me.ClientSize = New Size(792, 566)
        Me.Name = "FRM_COM01_001"
        Me.pnlTitle.ResumeLayout(False)
        Me.pnlFoot.ResumeLayout(False)
        Me.ResumeLayout(False)
        Call LayoutFncBtn()
    End Sub

    '******************************************************************
    '機能：ファンクションボタンの使用可否を切り替える
    '******************************************************************
    Protected Sub SyoriBtnChg(ByVal PI_Idx As SyoriBtnIdxCom, ByVal PI_State As SyoriBtnState)
        ' Enabled is the only switch: FncBtnSyori skips disabled buttons, and btnF_Paint draws
        ' their key label in a lighter brush.
        m_btnF(CInt(PI_Idx)).Enabled = (PI_State = SyoriBtnState.CanUse)
    End Sub

    '******************************************************************
    '機能：ファンクションキー F1～F12（修飾キーなし）を処理する。
    '      派生フォームの KeyDown ハンドラを先に呼び、そこで処理済み (e.Handled) でなければ
    '      対応するボタンの処理を行う。キーはここで消費するので二重には届かない（F10 のメニュー起動もしない）。
    '******************************************************************
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Dim W_Idx As Integer = FncKeyIdx(keyData)
        ' Other keys, or any key while a custom control's drop-down is open, go to normal
        ' processing, so the open list still gets F-keys.
        If W_Idx = 0 OrElse CtlDef.GetCustomControlIsDroppedDown(Me.ActiveControl) Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        ' Returning True marks the key as used, so the focused control never also receives it as a
        ' KeyDown.
        Me.OnKeyDown(New KeyEventArgs(keyData))
        Return True
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim W_Idx As Integer

        MyBase.OnKeyDown(e)     '派生フォームの KeyDown ハンドラ
        If e.Handled Then Exit Sub
        W_Idx = FncKeyIdx(e.KeyData)
        If W_Idx = 0 Then Exit Sub
        e.Handled = True
        ' On a disabled form the key is still marked handled but does nothing.
        If Not Me.Enabled Then Exit Sub
        Call FncBtnSyori(W_Idx)
    End Sub

    ' F1～F12（修飾キーなし）ならその番号、それ以外は 0
    Private Shared Function FncKeyIdx(ByVal PI_KeyData As Keys) As Integer
        ' keyData carries modifier bits, so Shift+F5 or Ctrl+F5 falls outside this range and gives
        ' 0.
        If PI_KeyData >= Keys.F1 AndAlso PI_KeyData <= Keys.F12 Then
            Return CInt(PI_KeyData) - CInt(Keys.F1) + 1
        End If
        Return 0
    End Function

    Private Sub btnF_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag holds the boxed index 1 to 12 set in InitializeComponent, so clicks share the key
        ' path's checks.
        Call FncBtnSyori(CInt(DirectCast(sender, Button).Tag))
    End Sub

    ' ボタンが使用可のときだけ処理を呼ぶ
    Private Sub FncBtnSyori(ByVal PI_Idx As Integer)
        ' PI_Idx must be 1 to 12; slot 0 of m_btnF is Nothing.
        If Not m_btnF(PI_Idx).Enabled Then Exit Sub
        Select Case PI_Idx
            Case 1 : SubF1Syori()
            Case 2 : SubF2Syori()
            Case 3 : SubF3Syori()
            Case 4 : SubF4Syori()
            Case 5 : SubF5Syori()
            Case 6 : SubF6Syori()
            Case 7 : SubF7Syori()
            Case 8 : SubF8Syori()
            Case 9 : SubF9Syori()
            Case 10 : SubF10Syori()
            Case 11 : SubF11Syori()
            Case 12 : SubF12Syori()
        End Select
    End Sub

    ' ボタンの左上にキー名（F1 など）を描く
    Private Sub btnF_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim W_Btn As Button = DirectCast(sender, Button)
        e.Graphics.DrawString("F" & CStr(W_Btn.Tag), m_fntKey, If(W_Btn.Enabled, Brushes.DimGray, Brushes.Silver), 2, 1)
    End Sub

    Private Sub pnlFoot_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles pnlFoot.Resize
        Call LayoutFncBtn()
    End Sub

    ' ボタンをフッターの幅に 4 個ずつ 3 組で並べる
    Private Sub LayoutFncBtn()
        Dim W_Width As Integer
        Dim W_X As Integer = C_BTN_MARGIN
        ' Setting pnlFoot.Height in InitializeComponent raises Resize before the array is filled,
        ' and until then every slot is Nothing.
        If m_btnF(1) Is Nothing Then Exit Sub
        ' Width shares what is left after 13 margins and 2 group gaps. With the default 792-pixel
        ' width: (792 − 39 − 16) \ 12 = 61. Narrow footers are clamped to 20 pixels.
        W_Width = Math.Max(20, (pnlFoot.ClientSize.Width - C_BTN_MARGIN * 13 - C_BTN_GROUP_GAP * 2) \ 12)
        For i As Integer = 1 To 12
            m_btnF(i).SetBounds(W_X, C_BTN_MARGIN, W_Width, pnlFoot.ClientSize.Height - C_BTN_MARGIN * 2)
            W_X += W_Width + C_BTN_MARGIN
            ' A gap follows buttons 4 and 8. The gap after 12 only moves the unused end position.
            If i Mod 4 = 0 Then W_X += C_BTN_GROUP_GAP
        Next
    End Sub

    ''' <summary>F1 の処理（派生フォームでオーバーライド）</summary>
    Protected Overridable Sub SubF1Syori()
    End Sub
    ''' <summary>F2 の処理</summary>
    Protected Overridable Sub SubF2Syori()
    End Sub
    ''' <summary>F3 の処理</summary>
    Protected Overridable Sub SubF3Syori()
    End Sub
    ''' <summary>F4 の処理</summary>
    Protected Overridable Sub SubF4Syori()
    End Sub
    ''' <summary>F5 の処理</summary>
    Protected Overridable Sub SubF5Syori()
    End Sub
    ''' <summary>F6 の処理</summary>
    Protected Overridable Sub SubF6Syori()
    End Sub
    ''' <summary>F7 の処理</summary>
    Protected Overridable Sub SubF7Syori()
    End Sub
    ''' <summary>F8 の処理</summary>
    Protected Overridable Sub SubF8Syori()
    End Sub
    ''' <summary>F9 の処理</summary>
    Protected Overridable Sub SubF9Syori()
    End Sub
    ''' <summary>F10 の処理</summary>
    Protected Overridable Sub SubF10Syori()
    End Sub
    ''' <summary>F11 の処理</summary>
    Protected Overridable Sub SubF11Syori()
    End Sub
    ''' <summary>F12 の処理：既定は画面を閉じる（FormClosing で派生フォームが INI に保存する）</summary>
    Protected Overridable Sub SubF12Syori()
        ' Close raises FormClosing, so a derived form can still cancel or save there.
        Me.Close()
    End Sub

End Class
