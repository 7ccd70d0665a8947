' CtlDef — 画面コントロールの共通定義と共通処理。FRM_DL18_001.2.vb:5 が Imports し、FRM_FK26_SEIQ.vb は修飾して使う。
' SetShortcuts は修飾なしで呼ばれるので Module。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms

Public Module CtlDef

    ''' <summary>入力できない表示欄の背景色（InputMan の DisabledBackColor と同じ色）</summary>
    Public ReadOnly lockedBackColor As Color = Color.FromArgb(219, 255, 150)

    ''' <summary>フォーカスのある入力コントロールの背景色（Ctl_Color* / Ctl_Gc*）</summary>
    Public ReadOnly focusBackColor As Color = Color.FromArgb(255, 255, 192)

    '******************************************************************
    '機能：コントロールのドロップダウン（コンボの一覧など）が開いているか。
    '      開いている間、フォームはファンクションキー・Enter を処理しない。
    '******************************************************************
    Public Function GetCustomControlIsDroppedDown(ByVal PI_Ctl As Control) As Boolean
        Dim W_Ctl As Control = PI_Ctl
        '入れ子のコンテナは中のアクティブなコントロールをみる
        Do While TypeOf W_Ctl Is ContainerControl AndAlso DirectCast(W_Ctl, ContainerControl).ActiveControl IsNot Nothing
            W_Ctl = DirectCast(W_Ctl, ContainerControl).ActiveControl
        Loop
        If TypeOf W_Ctl Is ComboBox Then
            Return DirectCast(W_Ctl, ComboBox).DroppedDown
        End If
        Return False
    End Function

    '******************************************************************
    '機能：フォームの標準のショートカットキーを設定する。
    '      入力コントロールで Enter = 次のコントロールへ、Shift+Enter = 前のコントロールへ。
    '      PI_Target がコントロールならその中だけ、Nothing ならフォーム全体。PI_Wrap = 最後の次は最初へ戻る。
    '      グリッド (FpSpread)・ボタン・複数行の入力欄の Enter はそのコントロールに任せる。
    '      キーはフォームで受ける（KeyPreview）ので、PI_Shortcut 自身には割り当てない。
    '******************************************************************
    Public Sub SetShortcuts(ByVal PI_Frm As Form, ByVal PI_Shortcut As GrapeCity.Win.Editors.GcShortcut, ByVal PI_Target As Object, ByVal PI_Wrap As Boolean)
        Dim W_Target As Control = TryCast(PI_Target, Control)
        PI_Frm.KeyPreview = True
        AddHandler PI_Frm.KeyDown,
            Sub(sender As Object, e As KeyEventArgs)
                Dim W_Active As Control = PI_Frm.ActiveControl
                If e.Handled OrElse e.KeyCode <> Keys.Enter OrElse (e.Modifiers And Not Keys.Shift) <> Keys.None Then Exit Sub
                If W_Active Is Nothing OrElse Not IsEnterMoveControl(W_Active) Then Exit Sub
                If W_Target IsNot Nothing AndAlso Not (W_Target Is W_Active OrElse W_Target.Contains(W_Active)) Then Exit Sub
                If GetCustomControlIsDroppedDown(W_Active) Then Exit Sub
                e.Handled = True
                e.SuppressKeyPress = True
                PI_Frm.SelectNextControl(W_Active, Not e.Shift, True, True, PI_Wrap)
            End Sub
    End Sub

    ' Enter で次へ移る入力コントロールか
    Private Function IsEnterMoveControl(ByVal PI_Ctl As Control) As Boolean
        If TypeOf PI_Ctl Is FarPoint.Win.Spread.FpSpread OrElse TypeOf PI_Ctl Is ButtonBase AndAlso Not TypeOf PI_Ctl Is CheckBox AndAlso Not TypeOf PI_Ctl Is RadioButton Then
            Return False
        End If
        If TypeOf PI_Ctl Is TextBoxBase AndAlso DirectCast(PI_Ctl, TextBoxBase).Multiline Then Return False
        Return True
    End Function

End Module
