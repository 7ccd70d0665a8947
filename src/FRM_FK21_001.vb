' FRM_FK21_001 — days-off (休業日) reference dialog. Contract through FK21.m_SansyoInfo (reads ShowType,
' HIN_SYU_BNR, START_YMD, END_YMD, OFF_YMD_Lst; writes IsOkClicked, OFF_YMD_Lst, NISSU).
Option Strict On
Option Explicit On

Imports System

''' <summary>
''' 休業日参照ダイアログ。期間（START_YMD～END_YMD）内の休業日を一覧し、追加・削除する。
''' OKで休業日リストと日数（期間の延べ日数－期間内の休業日数）を m_SansyoInfo に返す。
''' キャンセル時は m_SansyoInfo に何も返さない（呼出元のリストも変更しない）。
''' </summary>
Public Class FRM_FK21_001
    Inherits System.Windows.Forms.Form

    Private Const MSGBOX_TITLE As String = "休業日"

    ''' <summary>列</summary>
    Private Enum enmCol
        ''' <summary>
        ''' ListEnd equals the column count (2) and sets ColumnCount.
        ''' </summary>
        OffYmd = 0          ' 休業日
        Youbi               ' 曜日
        ListEnd
    End Enum

    Friend WithEvents spd1 As FarPoint.Win.Spread.FpSpread
    Friend WithEvents spd1_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents lblKikan As System.Windows.Forms.Label
    Friend WithEvents lblNissu As System.Windows.Forms.Label
    Friend WithEvents txtOffYmd As System.Windows.Forms.TextBox
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnDel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    ''' <summary>編集中の休業日（期間内、昇順）</summary>
    Private m_OffLst As New List(Of String)
    ''' <summary>期間外の休業日（編集しないでそのまま返す）</summary>
    Private m_OutLst As New List(Of String)

    ''' <summary>コンストラクタ</summary>
    Public Sub New()

        InitializeComponent()

        Dim strMsg As String = ""
        Dim strWk As String = ""

        ' The constructor restores the window as in the other dialogs, copies the caller's dates,
        ' and shows them. Any exception shows a message and sets DialogResult to Abort.
        Try
            'ウインドウの位置やサイズを復元する
            If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, MyBase.Name, "WindowState", strWk) = 0 And strWk <> "" Then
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

            ' START_YMD and END_YMD must be yyyyMMdd text; IsInKikan and the later date
            ' conversions rely on that.
            With FK21.m_SansyoInfo
                lblKikan.Text = "期間　" & ToYMDFormat(.START_YMD, FORMAT_DATE_TYPE.SLASH_YMD) _
                              & " ～ " & ToYMDFormat(.END_YMD, FORMAT_DATE_TYPE.SLASH_YMD)
                '呼出元のリストは複写して編集する（キャンセル時に変更を残さない）
                If .OFF_YMD_Lst IsNot Nothing Then
                    For Each w_Ymd As String In .OFF_YMD_Lst
                        ' Each entry is trimmed, and blank entries are dropped, so they never
                        ' reach the returned list.
                        If w_Ymd.Trim = "" Then Continue For
                        ' When ShowType is All, every date becomes editable, even one outside the
                        ' period. Otherwise out-of-period dates are only carried through.
                        If .ShowType = FK21.genmFK21ShowType.All OrElse IsInKikan(w_Ymd.Trim) Then
                            ' Duplicates are removed from the editable list. m_OutLst is not
                            ' checked for duplicates.
                            If Not m_OffLst.Contains(w_Ymd.Trim) Then m_OffLst.Add(w_Ymd.Trim)
                        Else
                            m_OutLst.Add(w_Ymd.Trim)
                        End If
                    Next
                End If
            End With
            ' For equal-length yyyyMMdd text, string order is date order, so the list ends up
            ' chronological.
            m_OffLst.Sort()

            ShowData()

        Catch ex As Exception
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
        Me.lblKikan = New System.Windows.Forms.Label()
        Me.lblNissu = New System.Windows.Forms.Label()
        Me.txtOffYmd = New System.Windows.Forms.TextBox()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnDel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.spd1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.spd1_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()

        Me.lblKikan.Location = New System.Drawing.Point(8, 8)
        Me.lblKikan.Size = New System.Drawing.Size(300, 20)
        Me.lblKikan.Name = "lblKikan"
        Me.lblNissu.Location = New System.Drawing.Point(8, 30)
        Me.lblNissu.Size = New System.Drawing.Size(300, 20)
        Me.lblNissu.Name = "lblNissu"

        Me.spd1.Location = New System.Drawing.Point(8, 56)
        Me.spd1.Size = New System.Drawing.Size(200, 220)
        Me.spd1.Name = "spd1"
        Me.spd1.TabIndex = 0
        Me.spd1.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.spd1_Sheet1})
        Me.spd1_Sheet1.Reset()
        Me.spd1_Sheet1.SheetName = "Sheet1"
        Me.spd1_Sheet1.ColumnCount = enmCol.ListEnd
        Me.spd1_Sheet1.RowCount = 0
        Me.spd1_Sheet1.OperationMode = FarPoint.Win.Spread.OperationMode.RowMode
        Me.spd1_Sheet1.Protect = True
        Me.spd1_Sheet1.ColumnHeader.Cells.Get(0, enmCol.OffYmd).Value = "休業日"
        Me.spd1_Sheet1.ColumnHeader.Cells.Get(0, enmCol.Youbi).Value = "曜日"
        Me.spd1_Sheet1.Columns.Get(enmCol.OffYmd).Width = 100.0!
        Me.spd1_Sheet1.Columns.Get(enmCol.Youbi).Width = 40.0!
        Me.spd1_Sheet1.Columns.Get(enmCol.OffYmd).Locked = True
        Me.spd1_Sheet1.Columns.Get(enmCol.Youbi).Locked = True
        Me.spd1.ActiveSheet = Me.spd1_Sheet1

        Me.txtOffYmd.Location = New System.Drawing.Point(216, 56)
        Me.txtOffYmd.Size = New System.Drawing.Size(100, 20)
        Me.txtOffYmd.MaxLength = 10
        Me.txtOffYmd.Name = "txtOffYmd"
        Me.txtOffYmd.TabIndex = 1
        Me.btnAdd.Location = New System.Drawing.Point(216, 82)
        Me.btnAdd.Size = New System.Drawing.Size(100, 27)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Text = "追加"
        Me.btnAdd.TabIndex = 2
        Me.btnDel.Location = New System.Drawing.Point(216, 114)
        Me.btnDel.Size = New System.Drawing.Size(100, 27)
        Me.btnDel.Name = "btnDel"
        Me.btnDel.Text = "削除"
        Me.btnDel.TabIndex = 3
        Me.btnOk.Location = New System.Drawing.Point(216, 216)
        Me.btnOk.Size = New System.Drawing.Size(100, 27)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Text = "OK"
        Me.btnOk.TabIndex = 4
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(216, 249)
        Me.btnCancel.Size = New System.Drawing.Size(100, 27)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Text = "キャンセル(Esc)"
        Me.btnCancel.TabIndex = 5

        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(326, 286)
        Me.Controls.Add(Me.lblKikan)
        Me.Controls.Add(Me.lblNissu)
        Me.Controls.Add(Me.spd1)
        Me.Controls.Add(Me.txtOffYmd)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnDel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Name = "FRM_FK21_001"
        Me.Text = "休業日参照"
        CType(Me.spd1_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.spd1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>ウインドウの状態・位置・大きさを保存する</summary>
    Private Sub FRM_FK21_001_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "WindowState", CStr(MyBase.WindowState))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenWidth", CStr(MyBase.Width))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenHeight", CStr(MyBase.Height))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenTop", CStr(MyBase.Top))
        Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, MyBase.Name, "GamenLeft", CStr(MyBase.Left))
    End Sub

    ''' <summary>期間内の日付かどうか（yyyyMMdd の文字列比較）</summary>
    Private Function IsInKikan(PI_Ymd As String) As Boolean
        ' This is a plain string comparison. It is correct as date order only while all three
        ' values are 8-digit yyyyMMdd.
        Return PI_Ymd >= FK21.m_SansyoInfo.START_YMD AndAlso PI_Ymd <= FK21.m_SansyoInfo.END_YMD
    End Function

    ''' <summary>日数（期間の延べ日数－期間内の休業日数）</summary>
    Private Function CalcNissu() As Decimal
        Dim w_Nobe As Decimal = 0
        With FK21.m_SansyoInfo
            FK21.CalcNobeNissu(.START_YMD, .END_YMD, w_Nobe)
            ' Only m_OffLst is counted, not m_OutLst. For example, a 30-day total with 4 editable
            ' days off gives 26.
            Return w_Nobe - FK21.Get_OffNissu(m_OffLst, .START_YMD, .END_YMD)
        End With
    End Function

    ''' <summary>一覧と日数を表示する</summary>
    Private Sub ShowData()
        With spd1_Sheet1
            ' The sheet is rebuilt from m_OffLst on every call, so row i always shows m_OffLst(i).
            ' btnDel_Click depends on that.
            .RowCount = m_OffLst.Count
            For i As Integer = 0 To m_OffLst.Count - 1
                .Cells(i, enmCol.OffYmd).Value = ToYMDFormat(m_OffLst(i), FORMAT_DATE_TYPE.SLASH_YMD)
                ' The ja-JP culture gives the Japanese abbreviated weekday whatever the machine's
                ' culture is.
                .Cells(i, enmCol.Youbi).Value = Com06_ToDate(m_OffLst(i), DATESTR_TYPE.YMD).ToString("ddd", New System.Globalization.CultureInfo("ja-JP"))
            Next
        End With
        ' The "0" format shows whole days. The second figure is the same value that btnOk_Click
        ' returns as NISSU.
        lblNissu.Text = "休業日数　" & Get_OffNissu(m_OffLst, FK21.m_SansyoInfo.START_YMD, FK21.m_SansyoInfo.END_YMD).ToString("0") _
                      & "日　　日数　" & CalcNissu().ToString("0") & "日"
    End Sub

    ''' <summary>休業日の追加（期間内の日付のみ）</summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Slashes are removed, so both yyyy/MM/dd (10 characters, within MaxLength) and yyyyMMdd
        ' are accepted. A yyyy/M/d entry with one-digit parts drops below 8 characters and is
        ' rejected.
        Dim w_Ymd As String = txtOffYmd.Text.Trim.Replace("/", "")
        Dim strMsg As String = ""

        ' The checks run in order (format, period, duplicate), and only the first failure is
        ' reported.
        If w_Ymd.Length <> 8 OrElse Not IsDate(ToYMDFormat(w_Ymd, FORMAT_DATE_TYPE.SLASH_YMD)) Then
            strMsg = "日付を入力してください。"
        ElseIf Not IsInKikan(w_Ymd) Then
            strMsg = "期間外の日付は指定できません。"
        ElseIf m_OffLst.Contains(w_Ymd) Then
            strMsg = "既に登録されています。"
        End If
        If strMsg <> "" Then
            MessageBox.Show(strMsg, MSGBOX_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtOffYmd.Focus()
            Exit Sub
        End If

        ' Sorting after each insert keeps the list ascending, which the display order and the
        ' row-to-date mapping rely on.
        m_OffLst.Add(w_Ymd)
        m_OffLst.Sort()
        ShowData()
        txtOffYmd.Text = ""
    End Sub

    ''' <summary>選択行の休業日を削除</summary>
    Private Sub btnDel_Click(sender As Object, e As EventArgs) Handles btnDel.Click
        Dim w_Sel() As FarPoint.Win.Spread.Model.CellRange = spd1_Sheet1.GetSelections()
        If w_Sel Is Nothing OrElse w_Sel.Length = 0 Then Exit Sub

        ' Dates are collected first and removed afterwards, so the row indexes stay valid during
        ' the loop. Removing by value is exact because m_OffLst holds no duplicates.
        Dim w_Del As New List(Of String)
        For Each w_Rng As FarPoint.Win.Spread.Model.CellRange In w_Sel
            ' 行数 -1 は全行選択
            Dim w_From As Integer = Math.Max(w_Rng.Row, 0)
            ' The end row is clamped to the list end. For example, Row 2 with RowCount 3 takes
            ' indexes 2 to 4.
            Dim w_To As Integer = If(w_Rng.Row < 0 OrElse w_Rng.RowCount < 0, m_OffLst.Count - 1, w_Rng.Row + w_Rng.RowCount - 1)
            For i As Integer = w_From To Math.Min(w_To, m_OffLst.Count - 1)
                w_Del.Add(m_OffLst(i))
            Next
        Next
        ' When selection ranges overlap, a date may be listed twice. The second Remove then finds
        ' nothing and changes nothing.
        For Each w_Ymd As String In w_Del
            m_OffLst.Remove(w_Ymd)
        Next
        ShowData()
    End Sub

    ''' <summary>OK：休業日リストと日数を返す</summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' The returned list combines the untouched out-of-period dates with the edited ones,
        ' sorted together.
        Dim w_Lst As New List(Of String)(m_OutLst)
        w_Lst.AddRange(m_OffLst)
        w_Lst.Sort()
        With FK21.m_SansyoInfo
            .NISSU = CalcNissu()
            ' A new list is assigned here, so the object the caller passed in is never modified.
            ' This is why Cancel leaves it as it was.
            .OFF_YMD_Lst = w_Lst
            .IsOkClicked = True
        End With
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
