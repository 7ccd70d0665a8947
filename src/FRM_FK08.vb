' FRM_FK08 — unit-price picker dialog. Contract through FK08.m_FK08Info (reads rows/titles/rates, writes
' SelectedTnk and IsSelected); may set DialogResult = Abort in the constructor to refuse.
Option Strict On
Option Explicit On

Imports System

''' <summary>
''' 単価計算ダイアログ。m_FK08Info.Rows の表示対象行を一覧し、InitRowIdx/InitColIdx の行から始める。
''' 選択可能な行で決定すると SelectedTnk（掛け率適用対象の行は掛け率適用・端数処理済み）と
''' IsSelected = True を返す。キャンセル時は何も返さない。
''' </summary>
Public Class FRM_FK08
    Inherits System.Windows.Forms.Form

    Private Const MSGBOX_TITLE As String = "単価計算"

    ''' <summary>列</summary>
    Private Enum enmCol
        ''' <summary>
        ''' ListEnd equals the column count (2). It sets ColumnCount and the width of the row
        ''' selection in ShowData.
        ''' </summary>
        Title = 0           ' 品区分
        TrkTnk              ' 単価
        ListEnd
    End Enum

    Friend WithEvents spd1 As FarPoint.Win.Spread.FpSpread
    Friend WithEvents spd1_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents lblToksk As System.Windows.Forms.Label
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    ''' <summary>一覧の行 → m_FK08Info.Rows のインデックス</summary>
    Private m_RowIdx As New List(Of Integer)
    ''' <summary>一覧の行の表示単価</summary>
    Private m_RowTnk As New List(Of Decimal)
    ''' <summary>現在行（一覧の行）</summary>
    Private m_CurRow As Integer = -1

    ''' <summary>コンストラクタ</summary>
    Public Sub New()

        InitializeComponent()

        Dim strMsg As String = ""
        Dim strWk As String = ""

        ' The constructor restores the window, then runs ShowData. Any exception, including CInt
        ' on a non-numeric INI value, shows a message and sets DialogResult to Abort, which the
        ' caller can check to refuse the dialog.
        Try
            'ウインドウの位置やサイズを復元する
            If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "WindowState", strWk) = 0 And strWk <> "" Then
                ' FormClosing saves the state with the same CStr on the enum, so both sides
                ' compare the enum's numeric text. A maximized state restores only the state; a
                ' normal state also restores size and position.
                If strWk = CStr(System.Windows.Forms.FormWindowState.Maximized) Then
                    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
                ElseIf strWk = CStr(System.Windows.Forms.FormWindowState.Minimized) Then
                    '最小化で終了した時は復元しない
                Else
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenWidth", strWk) = 0 And strWk <> "" Then
                        MyBase.Width = CInt(strWk)
                    End If
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenHeight", strWk) = 0 And strWk <> "" Then
                        MyBase.Height = CInt(strWk)
                    End If
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenTop", strWk) = 0 And strWk <> "" Then
                        MyBase.Top = CInt(strWk)
                    End If
                    If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenLeft", strWk) = 0 And strWk <> "" Then
                        MyBase.Left = CInt(strWk)
                    End If
                End If
            End If

            ShowData()

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the constructor itself. The text therefore names this
            ' method, not the place where the exception was thrown.
            strMsg = ex.Message + vbCrLf + vbCrLf _
                   + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().ReflectedType().ToString + vbCrLf _
                   + New System.Diagnostics.StackTrace().GetFrame(0).GetMethod().Name
        Finally
            If strMsg <> "" Then
                MessageBox.Show(strMsg, MSGBOX_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.DialogResult = System.Windows.Forms.DialogResult.Abort
            End If
        End Try

    End Sub

    ''' <summary>画面部品の配置</summary>
    Private Sub InitializeComponent()
        Me.spd1 = New FarPoint.Win.Spread.FpSpread()
        Me.spd1_Sheet1 = New FarPoint.Win.Spread.SheetView()
        Me.lblToksk = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.spd1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.spd1_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()

        Me.lblToksk.Location = New System.Drawing.Point(8, 8)
        Me.lblToksk.Size = New System.Drawing.Size(300, 20)
        Me.lblToksk.Name = "lblToksk"

        Me.spd1.Location = New System.Drawing.Point(8, 32)
        Me.spd1.Size = New System.Drawing.Size(300, 220)
        Me.spd1.Name = "spd1"
        Me.spd1.TabIndex = 0
        Me.spd1.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.spd1_Sheet1})
        Me.spd1_Sheet1.Reset()
        Me.spd1_Sheet1.SheetName = "Sheet1"
        Me.spd1_Sheet1.ColumnCount = enmCol.ListEnd
        Me.spd1_Sheet1.RowCount = 0
        Me.spd1_Sheet1.OperationMode = FarPoint.Win.Spread.OperationMode.RowMode
        Me.spd1_Sheet1.Protect = True
        Me.spd1_Sheet1.ColumnHeader.Cells.Get(0, enmCol.Title).Value = "品区分"
        Me.spd1_Sheet1.ColumnHeader.Cells.Get(0, enmCol.TrkTnk).Value = "単価"
        Me.spd1_Sheet1.Columns.Get(enmCol.Title).Width = 140.0!
        Me.spd1_Sheet1.Columns.Get(enmCol.TrkTnk).Width = 110.0!
        Me.spd1_Sheet1.Columns.Get(enmCol.Title).Locked = True
        Me.spd1_Sheet1.Columns.Get(enmCol.TrkTnk).Locked = True
        Me.spd1_Sheet1.Columns.Get(enmCol.TrkTnk).HorizontalAlignment = FarPoint.Win.Spread.CellHorizontalAlignment.Right
        Me.spd1.ActiveSheet = Me.spd1_Sheet1

        Me.btnOk.Location = New System.Drawing.Point(92, 260)
        Me.btnOk.Size = New System.Drawing.Size(105, 27)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Text = "決定(Enter)"
        Me.btnOk.TabIndex = 1
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(203, 260)
        Me.btnCancel.Size = New System.Drawing.Size(105, 27)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Text = "キャンセル(Esc)"
        Me.btnCancel.TabIndex = 2

        Me.AcceptButton = Me.btnOk
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(316, 296)
        Me.Controls.Add(Me.lblToksk)
        Me.Controls.Add(Me.spd1)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Name = "FRM_FK08"
        Me.Text = "単価計算"
        CType(Me.spd1_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.spd1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>ウインドウの状態・位置・大きさを保存する</summary>
    Private Sub FRM_FK08_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' This runs on every close (OK, Cancel or the window's close button) and overwrites all
        ' five INI keys.
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "WindowState", CStr(MyBase.WindowState))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenWidth", CStr(MyBase.Width))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenHeight", CStr(MyBase.Height))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenTop", CStr(MyBase.Top))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenLeft", CStr(MyBase.Left))
    End Sub

    ''' <summary>表示対象の行を一覧に表示し、初期行を選択する</summary>
    Private Sub ShowData()
        With FK08.m_FK08Info
            ' Trim also removes the full-width separator, so an empty code and empty name leave
            ' the label blank.
            lblToksk.Text = (.TokskCd & "　" & .TokskRm).Trim
            If .IsUseTkaKakeRate Then
                lblToksk.Text &= "　掛け率 " & .TKA_KAKE_RATE.ToString() & "%"
            End If

            For i As Integer = 0 To .Rows.Length - 1
                ' Hidden rows are skipped. List row r maps back to Rows through m_RowIdx(r).
                If Not .Rows(i).IsVisible Then Continue For
                Dim w_Tnk As Decimal = .Rows(i).TrkTnk.Kin
                ' For example, Kin 1000 at a rate of 85 gives 850 before rounding. The rounded
                ' digits come from gKetaTANKA_SYOSU_DISP and the rounding kind from KNG_HSU_FL.
                If .Rows(i).TrkTnk.IsUseTkaKakeRate Then
                    '掛け率適用済み単価（端数は金額端数処理）
                    w_Tnk = Com07.COM07_RoundDecimal(w_Tnk * .TKA_KAKE_RATE / 100D, FK01.gKetaTANKA_SYOSU_DISP, CType(.KNG_HSU_FL, Com07.Com07_RoundKbn), False)
                End If
                ' m_RowIdx and m_RowTnk are appended together, so they stay index-aligned with
                ' each other and with the sheet rows.
                m_RowIdx.Add(i)
                m_RowTnk.Add(w_Tnk)
            Next

            With spd1_Sheet1
                .RowCount = m_RowIdx.Count
                For r As Integer = 0 To m_RowIdx.Count - 1
                    .Cells(r, enmCol.Title).Value = FK08.m_FK08Info.Rows(m_RowIdx(r)).Title
                    If FK08.m_FK08Info.Rows(m_RowIdx(r)).TrkTnk.CanSelect Then
                        ' With 2 display digits the pattern is "#,##0.00", and 1234.5 shows as
                        ' "1,234.50". With 0 digits the pattern ends in "." and TrimEnd drops any
                        ' trailing period.
                        .Cells(r, enmCol.TrkTnk).Value = m_RowTnk(r).ToString("#,##0." & New String("0"c, FK01.gKetaTANKA_SYOSU_DISP)).TrimEnd("."c)
                    Else
                        ' A row that cannot be selected still appears but shows no price.
                        ' SelectRow refuses it.
                        .Cells(r, enmCol.TrkTnk).Value = ""
                    End If
                Next
            End With

            '初期行（非表示行のときは先頭行）
            m_CurRow = m_RowIdx.IndexOf(.InitRowIdx)
            ' IndexOf returns -1 when the initial row is hidden or absent, and then the first row
            ' is used. An empty list leaves m_CurRow at -1 with no active cell.
            If m_CurRow < 0 AndAlso m_RowIdx.Count > 0 Then m_CurRow = 0
            If m_CurRow >= 0 Then
                ' InitColIdx is relative to FK08ColIdx.TrkTnk. An InitColIdx equal to that value
                ' lands on the local TrkTnk column (1).
                spd1_Sheet1.SetActiveCell(m_CurRow, enmCol.TrkTnk + .InitColIdx - FK08.FK08ColIdx.TrkTnk)
                ' This selects the whole row, from column 0 across all ListEnd columns.
                spd1_Sheet1.AddSelection(m_CurRow, 0, 1, enmCol.ListEnd)
            End If
        End With
    End Sub

    ''' <summary>指定行の単価を選択して閉じる（選択不可の行は閉じない）</summary>
    Private Sub SelectRow(PI_Row As Integer)
        ' This guard catches -1 from an empty list or from no selection, and any row index outside
        ' the list.
        If PI_Row < 0 OrElse PI_Row >= m_RowIdx.Count Then Exit Sub
        ' Choosing a row that cannot be selected does nothing. The dialog stays open and
        ' m_FK08Info is not written.
        If Not FK08.m_FK08Info.Rows(m_RowIdx(PI_Row)).TrkTnk.CanSelect Then Exit Sub

        ' The returned price is the displayed value stored in m_RowTnk, with the rate and rounding
        ' already applied. It is not recomputed.
        FK08.m_FK08Info.SelectedTnk = m_RowTnk(PI_Row)
        FK08.m_FK08Info.IsSelected = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>決定：選択行の単価を返す</summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Only the first selection range counts. Without a selection, the previous m_CurRow,
        ' usually the initial row, is used.
        Dim w_Sel() As FarPoint.Win.Spread.Model.CellRange = spd1_Sheet1.GetSelections()
        If w_Sel IsNot Nothing AndAlso w_Sel.Length > 0 AndAlso w_Sel(0).Row >= 0 Then
            m_CurRow = w_Sel(0).Row
        End If
        SelectRow(m_CurRow)
    End Sub

    ''' <summary>ダブルクリック：その行の単価を返す</summary>
    Private Sub spd1_CellDoubleClick(sender As Object, e As FarPoint.Win.Spread.CellClickEventArgs) Handles spd1.CellDoubleClick
        ' A double-click goes through the same guards as the OK button.
        SelectRow(e.Row)
    End Sub

End Class
