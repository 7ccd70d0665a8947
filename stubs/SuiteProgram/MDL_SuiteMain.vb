'=========================================================================================
' 代替（stand-in）：業務システムの他のプログラム（FkHb_D11.exe、FkHb_D71.exe、メニューの起動先）。
' 業務システムのプログラムと同じく、起動引数（会社コード 入力者 端末 端末名 [モード...]）で FK01_Init を行い、
' 画面を出したら FK01_UpdateActivePG で C14_ACTIVE_PG に自分の画面を登録する（閉じると HWND = 0 に戻す）。
' 画面には起動されたプログラム ID と引数を表示するだけで、業務の処理はしない。
'=========================================================================================
Option Strict On
Option Explicit On

Imports MiteRio

Module MDL_SuiteMain

    ''' <summary>プログラム ID：実行ファイル名 FkHb_&lt;ID&gt;.exe の &lt;ID&gt;。</summary>
    Public Function GetPgId(ByVal PI_ExePath As String) As String
        Dim W_NM As String = IO.Path.GetFileNameWithoutExtension(PI_ExePath)
        If W_NM.StartsWith("FkHb_", StringComparison.OrdinalIgnoreCase) Then
            Return W_NM.Substring(5)
        End If
        Return W_NM
    End Function

    Public Sub Main(ByVal args() As String)
        Dim W_ERR_MSG As String = ""
        Dim W_PGID As String = GetPgId(Application.ExecutablePath)
        Application.EnableVisualStyles()

        ' 業務システムの起動処理（ログイン情報・接続・運用設定）
        Dim W_INIT_MSG As String = ""
        Dim W_INIT As Integer = FK01.FK01_Init(W_PGID, args, W_INIT_MSG)

        Application.Run(New FRM_SuiteProgram(W_PGID, args, W_INIT = 0, W_INIT_MSG))
    End Sub

End Module

''' <summary>起動されたプログラム ID と引数を表示する画面。</summary>
Public Class FRM_SuiteProgram
    Inherits Form

    Private ReadOnly m_pgId As String
    Private ReadOnly m_initOk As Boolean
    Private m_registered As Boolean

    Public Sub New(ByVal PI_PgId As String, ByVal PI_Args() As String, ByVal PI_InitOk As Boolean, ByVal PI_InitMsg As String)
        m_pgId = PI_PgId
        m_initOk = PI_InitOk
        Me.Text = "FkHb_" & PI_PgId & "（代替）"
        Me.ClientSize = New Size(480, 240)
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim W_TXT As New Text.StringBuilder
        W_TXT.AppendLine("プログラムID：" & PI_PgId)
        W_TXT.AppendLine("引数：" & String.Join(" ", PI_Args))
        For i As Integer = 0 To PI_Args.Length - 1
            W_TXT.AppendLine("  [" & i & "] " & PI_Args(i))
        Next
        If Not PI_InitOk Then W_TXT.AppendLine("起動処理エラー：" & PI_InitMsg)

        Dim W_LBL As New TextBox With {.Name = "txtInfo", .Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill,
                                       .Text = W_TXT.ToString, .ScrollBars = ScrollBars.Vertical}
        Me.Controls.Add(W_LBL)
    End Sub

    Private Sub FRM_SuiteProgram_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Not m_initOk Then Exit Sub
        ' 画面を表示した：C14_ACTIVE_PG に画面のハンドルを登録（起動元はこれを待っている）
        Dim W_MSG As String = ""
        If FK01.FK01_UpdateActivePG(m_pgId, Me.Handle, W_MSG) < 0 Then
            MessageBox.Show(W_MSG, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            m_registered = True
        End If
    End Sub

    Private Sub FRM_SuiteProgram_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Not m_registered Then Exit Sub
        ' 閉じた：画面なし（HWND = 0）に戻す
        Dim W_MSG As String = ""
        FK01.FK01_UpdateActivePG(m_pgId, IntPtr.Zero, W_MSG)
    End Sub

End Class
