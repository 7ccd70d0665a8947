' CtlDef — 画面コントロールの共通定義と共通処理。
' SetShortcuts は修飾なしで呼ばれるので Module。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shared helpers for the screen controls: two fixed colours, focus highlighting, a dropdown-open
''' test, and Enter / Shift+Enter navigation wired through a GcShortcut.
''' </summary>
Public Module CtlDef

    ''' <summary>入力できない表示欄の背景色（InputMan の DisabledBackColor と同じ色）</summary>
    Public ReadOnly lockedBackColor As Color = Color.FromArgb(219, 255, 150)

    ''' <summary>フォーカスのある入力コントロールの背景色（Ctl_Color* / Ctl_Gc*）</summary>
    Public ReadOnly focusBackColor As Color = Color.FromArgb(255, 255, 192)

    '******************************************************************
    '機能：フォーカスのある間、コントロールの背景を focusBackColor にする（離れると元の色に戻す）。
    '      Ctl_Color* / Ctl_Gc* がコンストラクタで呼ぶ。
    '******************************************************************
    Public Sub SetFocusBackColor(ByVal PI_Ctl As Control)
        ' The colour read here is only a fallback for a Leave that arrives before any Enter; each
        ' Enter overwrites it.
        Dim W_Back As Color = PI_Ctl.BackColor
        AddHandler PI_Ctl.Enter, Sub(sender As Object, e As EventArgs)
                                     ' The colour is recorded again on every Enter. A colour set
                                     ' while the control was unfocused, such as lockedBackColor,
                                     ' is therefore the one Leave puts back, not the colour seen
                                     ' at construction.
                                     W_Back = PI_Ctl.BackColor
                                     PI_Ctl.BackColor = focusBackColor
                                 End Sub
        ' Both lambdas share the one captured W_Back variable, so Leave restores whatever the most
        ' recent Enter recorded.
        AddHandler PI_Ctl.Leave, Sub(sender As Object, e As EventArgs) PI_Ctl.BackColor = W_Back
    End Sub

    '******************************************************************
    '機能：コントロールのドロップダウン（コンボの一覧など）が開いているか。
    '      開いている間、フォームはファンクションキーを処理しない。
    '******************************************************************
    Public Function GetCustomControlIsDroppedDown(ByVal PI_Ctl As Control) As Boolean
        ' The loop walks down through ContainerControl.ActiveControl, so a form or user control
        ' reports the state of its innermost focused control. Ordinary panels are not
        ' ContainerControl and stop the descent.
        Dim W_Ctl As Control = PI_Ctl
        '入れ子のコンテナは中のアクティブなコントロールをみる
        Do While TypeOf W_Ctl Is ContainerControl AndAlso DirectCast(W_Ctl, ContainerControl).ActiveControl IsNot Nothing
            W_Ctl = DirectCast(W_Ctl, ContainerControl).ActiveControl
        Loop
        ' Only GcComboBox and the standard ComboBox are recognised; any other control, or a combo
        ' whose list is closed, gives False.
        If TypeOf W_Ctl Is GrapeCity.Win.Editors.GcComboBox Then
            Return DirectCast(W_Ctl, GrapeCity.Win.Editors.GcComboBox).DroppedDown
        End If
        If TypeOf W_Ctl Is ComboBox Then
            Return DirectCast(W_Ctl, ComboBox).DroppedDown
        End If
        Return False
    End Function

    '******************************************************************
    '機能：フォームの標準のショートカットキーを PI_Shortcut に割り当てる。
    '      入力コントロールで Enter = 次のコントロールへ、Shift+Enter = 前のコントロールへ
    '      （一覧を開いているコンボでは Enter で一覧を閉じる）。
    '      PI_Target がコントロールならその中だけ、Nothing ならフォーム全体。PI_Wrap = 最後の次は最初へ戻る。
    '      グリッド (FpSpread)・ボタン・複数行の入力欄の Enter はそのコントロールに任せる。
    '******************************************************************
    Public Sub SetShortcuts(ByVal PI_Frm As Form, ByVal PI_Shortcut As GrapeCity.Win.Editors.GcShortcut, ByVal PI_Target As Object, ByVal PI_Wrap As Boolean)
        ' A PI_Target that is not a Control, including Nothing, falls back to the whole form.
        Dim W_Root As Control = If(TryCast(PI_Target, Control), PI_Frm)
        Call SetEnterMove(PI_Frm, PI_Shortcut, W_Root, PI_Wrap)
    End Sub

    ' PI_Parent の中の入力コントロールに Enter / Shift+Enter を割り当てる（入れ子もたどる）
    Private Sub SetEnterMove(ByVal PI_Frm As Form, ByVal PI_Shortcut As GrapeCity.Win.Editors.GcShortcut, ByVal PI_Parent As Control, ByVal PI_Wrap As Boolean)
        ' A control that takes Enter navigation gets its shortcuts and its children are not
        ' visited. An FpSpread is skipped with its whole subtree, so the grid keeps its own Enter
        ' handling. Every other control, such as a panel, group box or button, is searched for
        ' nested inputs but gets no shortcut itself.
        For Each W_Ctl As Control In PI_Parent.Controls
            If IsEnterMoveControl(W_Ctl) Then
                ' Each pair of lambdas below captures this local, so each refers to its own
                ' control.
                Dim W_This As Control = W_Ctl
                PI_Shortcut.SetShortcut(W_This, Keys.Enter, Sub() MoveFocus(PI_Frm, W_This, True, PI_Wrap))
                ' Shift+Enter goes through the same MoveFocus with PI_Forward = False.
                PI_Shortcut.SetShortcut(W_This, Keys.Shift Or Keys.Enter, Sub() MoveFocus(PI_Frm, W_This, False, PI_Wrap))
            ElseIf Not TypeOf W_Ctl Is FarPoint.Win.Spread.FpSpread Then
                Call SetEnterMove(PI_Frm, PI_Shortcut, W_Ctl, PI_Wrap)
            End If
        Next
    End Sub

    ' フォーカスを次（前）のコントロールへ移す。一覧を開いているコンボは一覧を閉じるだけ
    Private Sub MoveFocus(ByVal PI_Frm As Form, ByVal PI_Ctl As Control, ByVal PI_Forward As Boolean, ByVal PI_Wrap As Boolean)
        ' An open list is closed instead of moving focus, so on a dropped-down combo the first
        ' Enter closes the list and a second Enter moves on.
        If TypeOf PI_Ctl Is GrapeCity.Win.Editors.GcComboBox AndAlso DirectCast(PI_Ctl, GrapeCity.Win.Editors.GcComboBox).DroppedDown Then
            DirectCast(PI_Ctl, GrapeCity.Win.Editors.GcComboBox).DroppedDown = False
            Exit Sub
        End If
        If TypeOf PI_Ctl Is ComboBox AndAlso DirectCast(PI_Ctl, ComboBox).DroppedDown Then
            DirectCast(PI_Ctl, ComboBox).DroppedDown = False
            Exit Sub
        End If
        ' tabStopOnly and nested are both True, so only tab stops are visited, including those
        ' inside child containers. With PI_Wrap False, Enter on the last control leaves focus
        ' where it is.
        PI_Frm.SelectNextControl(PI_Ctl, PI_Forward, True, True, PI_Wrap)
    End Sub

    ' Enter で次へ移る入力コントロールか（入力欄・コンボ・チェック・ラジオ。複数行の入力欄は除く）
    Private Function IsEnterMoveControl(ByVal PI_Ctl As Control) As Boolean
        ' TextBoxBase covers TextBox, MaskedTextBox and RichTextBox; multiline ones keep Enter for
        ' new lines.
        If TypeOf PI_Ctl Is TextBoxBase Then Return Not DirectCast(PI_Ctl, TextBoxBase).Multiline
        Return TypeOf PI_Ctl Is ComboBox OrElse TypeOf PI_Ctl Is CheckBox OrElse TypeOf PI_Ctl Is RadioButton
    End Function

End Module
