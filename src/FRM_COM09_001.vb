' FRM_COM09_001 — 処理中の進捗フォーム（モードレス、中止ボタン付き）。MDL_DL18_Main.m_frmSyori の型、FK23Uri でも使う。
' 段階ごとに見出し（New の captions）を持ち、今の段階の見出し・件数（n / 全件）・プログレスバーを表示する。
' 呼び出し側は Application.DoEvents を回しながら CancelClicked を見て処理を中止する。
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Callers update it from their own loop through SetBarValue, ShowProgress or CountUp, and each
''' update repaints at once, so progress shows even while the UI thread is busy.
''' </summary>
Public Class FRM_COM09_001
    Inherits System.Windows.Forms.Form

    Private lblCaption As Label
    Private lblCount As Label
    Private pgbBar As ProgressBar
    Private WithEvents btnCancel As Button

    '段階ごとの見出し
    Private m_strCaptions() As String
    '今の段階・件数・全件数
    Private m_intStage As Integer
    Private m_intValue As Integer
    Private m_intMax As Integer
    '中止ボタンが押されたか
    Private m_blnCancel As Boolean

    '******************************************************************
    '機能：進捗フォームを PI_Owner の上に表示する
    '引数：PI_CanCancel = 中止ボタンを使えるようにする、PI_Captions = 段階ごとの見出し
    '******************************************************************
    Public Sub New(ByVal PI_Owner As Form, ByVal PI_CanCancel As Boolean, ByVal ParamArray PI_Captions() As String)
        InitializeComponent()
        ' A Nothing array becomes empty, so the caption bounds check in ShowNow never meets
        ' Nothing.
        m_strCaptions = If(PI_Captions, New String() {})
        btnCancel.Enabled = PI_CanCancel
        ' Shows the first caption and an empty count before the form appears.
        Call SetBarValue(0, 0, 0)

        If PI_Owner IsNot Nothing Then
            Me.StartPosition = FormStartPosition.Manual
            ' Centres the form over its owner. Math.Max keeps each offset at least 0, so a form
            ' wider than its owner lines up with the owner's left edge.
            Me.Location = New Point(PI_Owner.Left + Math.Max(0, (PI_Owner.Width - Me.Width) \ 2),
                                    PI_Owner.Top + Math.Max(0, (PI_Owner.Height - Me.Height) \ 2))
            ' The form is shown modeless and owned, so it stays above the owner while the caller
            ' keeps running.
            Me.Show(PI_Owner)
        Else
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.Show()
        End If
        Me.Refresh()
    End Sub

    Private Sub InitializeComponent()
        lblCaption = New Label()
        lblCount = New Label()
        pgbBar = New ProgressBar()
        btnCancel = New Button()
        Me.SuspendLayout()
        lblCaption.SetBounds(12, 12, 336, 20)
        lblCount.SetBounds(12, 34, 336, 18)
        lblCount.TextAlign = ContentAlignment.MiddleRight
        pgbBar.SetBounds(12, 56, 336, 20)
        btnCancel.SetBounds(136, 86, 88, 28)
        btnCancel.Text = "中止"
        Me.Controls.AddRange(New Control() {lblCaption, lblCount, pgbBar, btnCancel})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(360, 124)
        Me.Text = "処理中"
        Me.Name = "FRM_COM09_001"
        Me.ResumeLayout(False)
    End Sub

    '******************************************************************
    '機能：全件数 PI_Max と、表示する段階 PI_Stage・件数 PI_Value を設定する
    '******************************************************************
    Public Sub SetBarValue(ByVal PI_Max As Integer, ByVal PI_Stage As Integer, ByVal PI_Value As Integer)
        ' A negative total becomes 0, which hides the count and empties the bar.
        m_intMax = Math.Max(0, PI_Max)
        m_intStage = PI_Stage
        m_intValue = PI_Value
        Call ShowNow()
    End Sub

    '******************************************************************
    '機能：段階 PI_Stage の件数を 1 進める（段階が変わったときは件数 0 から数える）
    '******************************************************************
    Public Sub CountUp(ByVal PI_Stage As Integer)
        ' A new stage restarts the count: at stage 0 with value 5, CountUp(1) gives stage 1 with
        ' value 1, and the total is kept.
        If PI_Stage <> m_intStage Then
            m_intStage = PI_Stage
            m_intValue = 0
        End If
        m_intValue += 1
        Call ShowNow()
    End Sub

    '******************************************************************
    '機能：段階 PI_Stage の PI_Value / PI_Max を表示する
    '******************************************************************
    Public Sub ShowProgress(ByVal PI_Stage As Integer, ByVal PI_Value As Integer, ByVal PI_Max As Integer)
        Call SetBarValue(PI_Max, PI_Stage, PI_Value)
    End Sub

    ''' <summary>中止ボタンが押されたら True</summary>
    Public ReadOnly Property CancelClicked As Boolean
        Get
            Return m_blnCancel
        End Get
    End Property

    ' 今の段階の見出し・件数・バーを表示し直す
    Private Sub ShowNow()
        If m_intStage >= 0 AndAlso m_intStage < m_strCaptions.Length Then
            lblCaption.Text = m_strCaptions(m_intStage)
        Else
            lblCaption.Text = ""
        End If
        If m_intMax > 0 Then
            ' The text is clamped to the total, so a value of 12 out of 10 shows 10 / 10.
            lblCount.Text = CStr(Math.Min(m_intValue, m_intMax)) & " / " & CStr(m_intMax)
            ' Maximum is set before Value so that Value never falls outside the bar's range, which
            ' ProgressBar rejects with an exception.
            pgbBar.Maximum = m_intMax
            pgbBar.Value = Math.Max(0, Math.Min(m_intValue, m_intMax))
        Else
            lblCount.Text = ""
            pgbBar.Value = 0
        End If
        If Me.Visible Then Me.Update()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' This only raises the flag, which the caller polls through CancelClicked. Disabling the
        ' button makes it work once, and the next ShowNow call replaces this caption.
        m_blnCancel = True
        btnCancel.Enabled = False
        lblCaption.Text = "中止しています..."
    End Sub

End Class
