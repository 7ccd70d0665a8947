' 請求書発行（DL18）の画面：起動時の初期値と、ファンクションキーが画面の処理（SubFnSyori）に届くこと
Imports System.Reflection
Imports System.Windows.Forms

<Collection("Database")>
Public Class DL18ScreenTests

    <Fact>
    Public Sub StartUp_ClosingDateFromIniOrMonthEnd_OfficesFromDatabase()
        ' w_Org keeps the ini's previous SimeYmd so the Finally block can put it back.
        Dim w_Err As String = "", w_Org As String = ""
        Assert.True(FK01.FK01_Init("DL18", {"001", "0001", "T01", "PC01"}, w_Err) = 0, w_Err)
        ' Office E9 exists only in the database, so finding it in the combo shows the list is read
        ' from there.
        FK01.gcnnMain.RunSql("INSERT INTO M20_JIGYOUSYO (KAISYA_CD, JIGYOU_CD, JIGYOU_NM, JIGYOU_RM) VALUES ('001','E9','試験所','試験所')")
        Com05_IniGet(FK01.gstrMyPgIniFullPath, "FRM_LU10_001", "SimeYmd", w_Org)
        Try
            Com05_IniSet(FK01.gstrMyPgIniFullPath, "FRM_LU10_001", "SimeYmd", "20230620")   ' 請求締処理が最後に締めた日
            Using frm As New FRM_DL18_001()
                ' Slashes are stripped because the date box shows a formatted date.
                Assert.Equal("20230620", frm.txtSimeDate.Text.Replace("/", ""))
                ' Collects the display text of each combo item. Item 0 must be blank.
                Dim items As List(Of String) = frm.cboJigyou.Items.Cast(Of GrapeCity.Win.Editors.ListItem)().Select(Function(i) i.Text).ToList()
                Assert.Equal("", items(0))                                                    ' 空白行の後に事業所
                Assert.Contains("001 本社", items)
                Assert.Contains("E9 試験所", items)
                Assert.Equal(FK01.gstrInpJigyou, CStr(frm.cboJigyou.SelectedItem.Tag))      ' ログインの事業所
                Assert.True(frm.rdoHakkoYet.Checked)
            End Using
            ' With SimeYmd empty, the expected date is the first of this month plus one month
            ' minus one day, for example day 30 in a 30-day month.
            Com05_IniSet(FK01.gstrMyPgIniFullPath, "FRM_LU10_001", "SimeYmd", "")
            Using frm As New FRM_DL18_001()
                Dim w_End As Date = New Date(Now.Year, Now.Month, 1).AddMonths(1).AddDays(-1)
                Assert.Equal(w_End.ToString("yyyyMMdd"), frm.txtSimeDate.Text.Replace("/", ""))   ' 今月末
            End Using
        Finally
            ' Restores the ini and removes E9 whatever the asserts did.
            Com05_IniSet(FK01.gstrMyPgIniFullPath, "FRM_LU10_001", "SimeYmd", w_Org)
            FK01.gcnnMain.RunSql("DELETE FROM M20_JIGYOUSYO WHERE JIGYOU_CD = 'E9'")
        End Try
    End Sub

    <Fact>
    Public Sub FunctionKeys_ReachSubF6Syori_AndF12ClosesSavingTheIni()
        ' Both the form and its data come from DL18JobsTests, and its DelData cleans up.
        Dim frm As FRM_DL18_001 = DL18JobsTests.Start()
        ' Calls Form.ProcessCmdKey through reflection with an empty Message, so the form's key
        ' handling runs without a real keystroke.
        Dim press = Sub(k As Keys) GetType(Form).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {New Message(), k})
        Try
            frm.txtSimeDate.Text = "20230620"
            DL18JobsTests.Drive(Sub() press(Keys.F1))                                     ' F1 は検索
            ' The F1 search with closing date 20230620 must list 2 rows.
            Assert.Equal(2, frm.spdBody_Sheet1.RowCount)
            ' Clears every selection so that F6 has nothing to output.
            frm.btnAllCancel.PerformClick()
            Assert.Equal({"出力対象データが選択されていません　一覧から出力したいデータを選択してください"},
                         DL18JobsTests.Drive(Sub() press(Keys.F6)).ToArray())                  ' 選択なしの F6 請求明細
            ' Preview is turned off before F12. After closing, the ini must hold "0" under
            ' FRM_DL18_001/Preview.
            frm.chkPreview.Checked = False
            press(Keys.F12)
            Assert.True(frm.IsDisposed)
            Dim w_Val As String = ""
            Com05_IniGet(FK01.gstrMyPgIniFullPath, "FRM_DL18_001", "Preview", w_Val)
            Assert.Equal("0", w_Val)
        Finally
            ' Dispose runs again so a failure before F12 still frees the form.
            frm.Dispose()
            DL18JobsTests.DelData()
        End Try
    End Sub

End Class
