' 請求書発行（DL18）の各処理：起動（FK01_Init → FRM_DL18_001）から画面の処理を通して、入れたデータの金額を確かめる
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.WindowsAzure.Storage

''' <summary>
''' xUnit runs tests of one collection one after another. These tests share FK01.gcnnMain, the form
''' module state and fixed data numbers, so they must not overlap.
''' </summary>
<Collection("Database")>
Public Class DL18JobsTests

    ''' <summary>
    ''' Every header, R12 row and customer in PutData uses this closing date, and Search reads it
    ''' back through txtSimeDate.
    ''' </summary>
    Private Const C_SIME As String = "20230620"     ' 20 日締（見本データの月末締とは重ならない）

    ' 請求先 E2E01（得意先 E2E01 と E2E11、E2E11 の現場 G1、WebReport ユーザー wruser01）と E2E02
    ' E2E01：前回残 5,000、入金 5,000、売上 10%：10,000 税 1,000、8%：2,000 税 160 → 今回 13,160
    ' E2E02：売上 10%：3,000 税 300 → 今回 3,300
    Friend Shared Sub PutData()
        ' Clearing first lets a run that stopped before its Finally not break these inserts.
        DelData()
        ' E51 is a sale (URIK_FUGO 1) and E61 a payment (URIK_FUGO -1).
        Run("INSERT INTO C06_DENKU (KAISYA_CD, DENKU_CD, DENKU_RM, GENKAKE_FL, URIK_FUGO) VALUES ('001','E51','売上',1,1), ('001','E61','入金',1,-1)")
        ' Each triple holds customer, payer and WebReport user. E2E01 and E2E11 both bill to payer
        ' E2E01, and only E2E01 has a user, which the WebReport upload test relies on.
        For Each t As String() In {New String() {"E2E01", "E2E01", "wruser01"}, New String() {"E2E11", "E2E01", ""}, New String() {"E2E02", "E2E02", ""}}
            ' @p4 (試験 plus the code) fills both name columns, which is why payer names appear as
            ' 試験E2E01 in file names and messages. SIME_TIME here is the baseline that
            ' CheckSimeGoKousin compares a later close against.
            Run("INSERT INTO M32_TOKSK (KAISYA_CD, TOKSK_CD, SEQSK_CD, TOKSK_NM1, TOKSK_RM, JIGYOU_CD, GENKAKE_FL, SIME_YMD1, SEK_PRN_FL, SIYO_KBN, TAX_PROC_FL, SEIQ_SIM_YMD, SIME_TIME, WR_USER_NAME) " &
                     "VALUES ('001', @p0, @p1, @p4, @p4, '001', 1, 20, 1, 1, 1, @p2, '2023-06-21 09:00:00', @p3)", {t(0), t(1), C_SIME, t(2), "試験" & t(0)})
        Next
        Run("INSERT INTO M33_GENBA (KAISYA_CD, TOKSK_CD, GENBA_CD, GENBA_NM1) VALUES ('001','E2E11','G1','試験現場')")
        Run("INSERT INTO M63_SEQSK_ZAN (KAISYA_CD, SEQSK_CD, ST_SEZN_YMD, ST_SEZN_KIN) VALUES ('001','E2E01','20230520',5000)")
        Run("INSERT INTO LU10_SEIQ (KAISYA_CD, SEQSK_CD) VALUES ('001','E2E01'), ('001','E2E02')")
        ' Each array holds data number, payer, customer, site, tax code, rate, net and tax. Payer
        ' E2E01 gets 10,000 + 2,000 = 12,000 net and 1,000 + 160 = 1,160 tax.
        For Each d As Object() In {New Object() {990101, "E2E01", "E2E01", "", "01", 10, 10000D, 1000D}, New Object() {990102, "E2E01", "E2E11", "G1", "02", 8, 2000D, 160D},
                                   New Object() {990103, "E2E02", "E2E02", "", "01", 10, 3000D, 300D}}
            ' The site name is filled only for the line that has site code G1; the others get ''.
            Run("INSERT INTO D11_URI_HD (KAISYA_CD, DATA_NO, DEN_NO, SEQSK_CD, TOKSK_CD, GENBA_CD, GENBA_NM1, DEN_YMD, SIME_YMD, KEIJO_FL) VALUES ('001', @p0, @p0, @p1, @p2, @p3, @p5, '20230610', @p4, 1)", {d(0), d(1), d(2), d(3), C_SIME, If(CStr(d(3)) = "", "", "試験現場")})
            Run("INSERT INTO D12_URI_BD (KAISYA_CD, DATA_NO, MEI_SEQ, LINE_NO, DENKU_CD, HIN_NM1, SUR, TANKA, KIN, ZEIOFF, KAZEI_CD, ZEIRIT, IKKATUZEI) VALUES ('001', @p0, 1, 1, 'E51', '品', 1, @p3, @p3, @p3, @p1, @p2, @p4)", {d(0), d(4), d(5), d(6), d(7)})
            ' Sales go into R12_SEIQ with DEN_BNR_CD '5'. The payment below uses '6' with a
            ' negative ZEIOFF, so 5,000 prior − 5,000 paid + 13,160 leaves 13,160 for E2E01.
            Run("INSERT INTO R12_SEIQ (KAISYA_CD, SEQSK_CD, TOKSK_CD, SEIQ_YMD, DEN_BNR_CD, DATA_NO, DENKU_CD, KAZEI_CD, ZEIRIT, ZEIOFF, IKKATUZEI, KEIJO_FL) VALUES ('001', @p0, @p1, @p2, '5', @p3, 'E51', @p4, @p5, @p6, @p7, 1)", {d(1), d(2), C_SIME, d(0), d(4), d(5), d(6), d(7)})
        Next
        Run("INSERT INTO D71_NYUKN_HD (KAISYA_CD, DATA_NO, DEN_NO, DEN_YMD, SEQSK_CD, TOKSK_CD, SIME_YMD) VALUES ('001', 990201, 990201, '20230615', 'E2E01', 'E2E01', @p0)", {C_SIME})
        Run("INSERT INTO D72_NYUKN_BD (KAISYA_CD, DATA_NO, LINE_NO, DENKU_CD, KIN, ZEIOFF) VALUES ('001', 990201, 1, 'E61', 5000, 5000)")
        Run("INSERT INTO R12_SEIQ (KAISYA_CD, SEQSK_CD, TOKSK_CD, SEIQ_YMD, DEN_BNR_CD, DATA_NO, DENKU_CD, ZEIOFF, KEIJO_FL) VALUES ('001', 'E2E01', 'E2E01', @p0, '6', 990201, 'E61', -5000, 1)", {C_SIME})
    End Sub

    ''' <summary>
    ''' The SQL text is the assert message, so a failure names the statement.
    ''' </summary>
    Private Shared Sub Run(ByVal sql As String, Optional ByVal prms() As Object = Nothing)
        Dim w_Ret As Com01Def.Com01Err = If(prms Is Nothing, FK01.gcnnMain.RunSql(sql), FK01.gcnnMain.RunSql(sql, prms))
        Assert.True(w_Ret = Com01Def.Com01Err.Ok, sql)
    End Sub

    ''' <summary>
    ''' Return values are ignored, so cleanup also runs when some rows were never inserted. Detail
    ''' tables are emptied before their headers. 990202 covers the extra payment the F6 test adds.
    ''' </summary>
    Friend Shared Sub DelData()
        Dim c As Com01 = FK01.gcnnMain
        For Each s As String In {"R12_SEIQ WHERE SEQSK_CD LIKE 'E2E%'", "D12_URI_BD WHERE DATA_NO BETWEEN 990101 AND 990103", "D11_URI_HD WHERE DATA_NO BETWEEN 990101 AND 990103",
                                 "D72_NYUKN_BD WHERE DATA_NO IN (990201, 990202)", "D71_NYUKN_HD WHERE DATA_NO IN (990201, 990202)", "M63_SEQSK_ZAN WHERE SEQSK_CD LIKE 'E2E%'",
                                 "LU10_SEIQ WHERE SEQSK_CD LIKE 'E2E%'", "M33_GENBA WHERE TOKSK_CD LIKE 'E2E%'", "M32_TOKSK WHERE TOKSK_CD LIKE 'E2E%'", "C06_DENKU WHERE DENKU_CD IN ('E51','E61')"}
            c.RunSql("DELETE FROM " & s)
        Next
    End Sub

    ' 起動（Sub Main と同じく FK01_Init の後に画面を作って表示する）。データを入れてから
    Friend Shared Function Start(Optional ByVal PI_WebReport As Boolean = False) As FRM_DL18_001
        Dim w_Err As String = ""
        ' Init comes before PutData so FK01.gcnnMain is used only after FK01_Init has run. The
        ' error text is the assert message.
        Assert.True(FK01.FK01_Init("DL18", {"001", "0001", "T01", "PC01"}, w_Err) = 0, w_Err)
        ' Only the upload test passes True. Others keep whatever option FK01_Init left.
        If PI_WebReport Then FK01.gunyWEB_REPORT_OPTION = FKDef.genmWebReportOption.Ari   'WebReport 連携を契約した会社として
        PutData()
        Dim frm As New FRM_DL18_001()
        ' Show is not modal, so the test keeps control and drives the form through Invoke and its
        ' controls.
        frm.Show()
        Return frm
    End Function

    Friend Shared Sub Invoke(ByVal frm As Form, ByVal name As String, ParamArray args() As Object)
        ' The handlers are private, so reflection finds them by exact name. A wrong name makes
        ' GetMethod return Nothing and fails at Invoke, and args must match the method's
        ' parameters.
        GetType(FRM_DL18_001).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args)
    End Sub

    ' job の間に開くモーダル画面を 0.2 秒ごとに操作する：MessageBox は本文を記録して閉じ、他は dlg に渡す
    Friend Shared Function Drive(ByVal job As Action, Optional ByVal dlg As Action(Of Form) = Nothing) As List(Of String)
        Dim msgs As New List(Of String)
        ' A Windows Forms Timer ticks through the message loop, and a modal dialog runs its own
        ' loop. Ticks therefore keep firing while job is blocked in ShowDialog or MessageBox.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' The list is copied first, because closing a form changes
                               ' OpenForms during the loop.
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If Not f.Modal OrElse f.IsDisposed Then Continue For
                                   If f.GetType().Name = "MessageBoxForm" Then
                                       ' The shown text is read from the dialog's non-public
                                       ' msgbox_text field before closing, so msgs keeps the
                                       ' messages in the order they appeared.
                                       msgs.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                       f.Close()
                                   ElseIf dlg IsNot Nothing Then
                                       ' dlg runs on every tick while the form stays open and
                                       ' modal, so it should close the form, as pressing OK or
                                       ' AcceptButton does.
                                       dlg(f)
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            job()
        Finally
            ' Stopping in Finally keeps a job that throws from leaving the timer closing dialogs
            ' for the next test.
            t.Stop()
            t.Dispose()
        End Try
        Return msgs
    End Function

    Private Shared Function Search(ByVal frm As FRM_DL18_001, ByVal sime As String) As List(Of String)
        frm.txtSimeDate.Text = sime
        ' The click handler gets Nothing for sender and e. Any message it shows is returned, so an
        ' empty list means the search found rows.
        Return Drive(Sub() Invoke(frm, "btnSearch_Click", Nothing, Nothing))
    End Function

    Private Shared Function RowText(ByVal sh As FarPoint.Win.Spread.SheetView, ByVal r As Integer, ByVal c1 As Integer, ByVal c2 As Integer) As String
        ' Columns c1 to c2 inclusive: 3 to 9 gives seven values joined by "|".
        Return String.Join("|", Enumerable.Range(c1, c2 - c1 + 1).Select(Function(c) CStr(sh.Cells(r, c).Value)))
    End Function

    Private Shared Function SeiqFl(ByVal cd As String) As Integer
        Dim ds As DataSet = Nothing
        ' Reads the first matching row, so it fails if the customer is missing.
        FK01.gcnnMain.ExecuteAdapter("SELECT SEIQ_FL FROM M32_TOKSK WHERE TOKSK_CD = @p0", ds, "", {cd})
        Return CInt(ds.Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Search_ListsPayersWithAmounts_SelectsAll_AndSaysNoHit()
        Dim frm As FRM_DL18_001 = Start()
        Try
            Assert.Empty(Search(frm, C_SIME))
            Dim sh = frm.spdBody_Sheet1
            Assert.Equal(2, sh.RowCount)
            ' 前回残、入金、繰越、税抜、消費税、今回売上、今回請求
            Assert.Equal("E2E01|5000|5000|0|12000|1160|13160|13160", CStr(sh.Cells(0, 0).Value).Trim & "|" & RowText(sh, 0, 3, 9))
            Assert.Equal("E2E02|0|0|0|3000|300|3300|3300", CStr(sh.Cells(1, 0).Value).Trim & "|" & RowText(sh, 1, 3, 9))
            Assert.Equal("未発行", sh.Cells(0, 11).Text)
            Assert.Equal(2, sh.GetSelections().Sum(Function(r) r.RowCount))       ' 未発行は全行を選ぶ
            ' A closing date with no data gives no rows, only this one message.
            Assert.Equal({"集計結果は０件でした。"}, Search(frm, "20230621").ToArray())
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub

    <Fact>
    Public Sub SelectAllAndNone()
        Dim frm As FRM_DL18_001 = Start()
        Try
            frm.rdoHakkoAll.Checked = True
            Search(frm, C_SIME)
            ' The unissued filter above selects every row, while the all filter selects only the
            ' first.
            Assert.Equal(1, frm.spdBody_Sheet1.GetSelections().Sum(Function(r) r.RowCount))   ' 全ては 1 行目だけ
            frm.btnAllCancel.PerformClick()
            Assert.Empty(frm.spdBody_Sheet1.GetSelections())
            frm.btnAllChoose.PerformClick()
            Assert.Equal(2, frm.spdBody_Sheet1.GetSelections().Sum(Function(r) r.RowCount))
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub

    <Fact>
    Public Sub Syosai_OkSavesUserOptionsAndSearchesAgain()
        Dim frm As FRM_DL18_001 = Start()
        Dim saved As MDL_DL18_001.Joken = MDL_DL18_Main.m_Joken
        Try
            frm.txtSimeDate.Text = C_SIME
            ' The option is flipped from its current value, so the assert can only pass if OK
            ' stored the new one.
            Dim want As Boolean = Not saved.injiNykMei
            Drive(Sub() frm.btnSyosai.PerformClick(),
                  Sub(f)
                      Dim chk = f.Controls.OfType(Of CheckBox)().First(Function(c) c.Text = "入金明細を印字する")
                      chk.Checked = want
                      ' Index 2 of the first combo box is the exclusion the last assert expects,
                      ' Uri_Zero.
                      f.Controls.OfType(Of ComboBox)().First().SelectedIndex = 2        ' 除外区分：売上がゼロ
                      f.AcceptButton.PerformClick()
                  End Sub)
            Assert.Equal(2, frm.spdBody_Sheet1.RowCount)                                 ' OK で再検索した
            ' Clearing and reloading proves the options were written out, not just kept in memory.
            MDL_DL18_Main.m_Joken.Initialize()                                          ' ReadUnyo_Kyoyu で読み直す
            Assert.Equal(want, MDL_DL18_Main.m_Joken.injiNykMei)
            Assert.Equal(MDL_FK26_SEIQ.enmFk26Jogai.Uri_Zero, MDL_DL18_Main.m_Joken.Jogai)
        Finally
            MDL_DL18_Main.m_Joken = saved
            ' The old options are written back so later runs start from the same settings.
            MDL_DL18_001.WriteUnyo_Kyoyu()
            frm.Close()
            DelData()
        End Try
    End Sub

    <Fact>
    Public Sub Meisai_F6ShowsPayerLinesAndTotals()
        Dim frm As FRM_DL18_001 = Start()
        Try
            Search(frm, C_SIME)
            frm.btnAllCancel.PerformClick()
            ' Selects row 0 only, columns 0 to 12, so F6 shows payer E2E01.
            frm.spdBody_Sheet1.AddSelection(0, 0, 1, 13)
            Assert.Empty(Drive(Sub() Invoke(frm, "SubF6Syori")))
            ' F6 leaves FRM_FK26_SEIQ open without blocking. Single fails if none or several are
            ' open, and Using closes it before the second F6.
            Using fk26 As FRM_FK26_SEIQ = Application.OpenForms.OfType(Of FRM_FK26_SEIQ)().Single()
                Assert.Equal({"5,000", "5,000", "0", "12,000", "1,160", "13,160", "13,160"},
                             {fk26.lblZenkai.Text, fk26.lblKonkaiNyu.Text, fk26.lblKurikosi.Text, fk26.lblKonkaiUri_Nuki.Text, fk26.lblKonkaiZei.Text, fk26.lblKonkaiUri_Komi.Text, fk26.lblKonkaiZan.Text})
                Dim sh = fk26.spd1_Sheet1
                Dim rows As List(Of String) = Enumerable.Range(0, sh.RowCount).Select(Function(r) String.Join("|", Enumerable.Range(0, sh.ColumnCount).Select(Function(c) sh.Cells(r, c).Text.Trim))).ToList()
                Assert.Contains(rows, Function(s) s.Contains("入　金　計") AndAlso s.Contains("5,000"))
                Assert.Contains(rows, Function(s) s.Contains("【試験現場"))
                ' E2E01's lines carry two site-total rows, and one of them holds the 2,000 net and
                ' 160 tax of the G1 line.
                Assert.Equal(2, rows.Where(Function(s) s.Contains("現　場　計")).Count())
                Assert.Contains(rows, Function(s) s.Contains("現　場　計") AndAlso s.Contains("2,000") AndAlso s.Contains("160"))
            End Using
            ' 得意先 E2E11 の入金 1,000 を足すと、入金計は得意先ごと（5,000 と 1,000）
            Run("INSERT INTO D71_NYUKN_HD (KAISYA_CD, DATA_NO, DEN_NO, DEN_YMD, SEQSK_CD, TOKSK_CD, SIME_YMD) VALUES ('001', 990202, 990202, '20230616', 'E2E01', 'E2E11', @p0)", {C_SIME})
            ' With a second payment of 1,000 from customer E2E11 under the same payer, the payment
            ' totals split by customer.
            Run("INSERT INTO D72_NYUKN_BD (KAISYA_CD, DATA_NO, LINE_NO, DENKU_CD, KIN, ZEIOFF) VALUES ('001', 990202, 1, 'E61', 1000, 1000)")
            Run("INSERT INTO R12_SEIQ (KAISYA_CD, SEQSK_CD, TOKSK_CD, SEIQ_YMD, DEN_BNR_CD, DATA_NO, DENKU_CD, ZEIOFF, KEIJO_FL) VALUES ('001', 'E2E01', 'E2E11', @p0, '6', 990202, 'E61', -1000, 1)", {C_SIME})
            Assert.Empty(Drive(Sub() Invoke(frm, "SubF6Syori")))
            Using fk26 As FRM_FK26_SEIQ = Application.OpenForms.OfType(Of FRM_FK26_SEIQ)().Single()
                Dim sh = fk26.spd1_Sheet1
                Dim sums = Enumerable.Range(0, sh.RowCount).Select(Function(r) Enumerable.Range(0, sh.ColumnCount).Select(Function(c) sh.Cells(r, c).Text.Trim).ToList()).Where(Function(r) r.Contains("【入　金　計】"))
                ' The last non-empty cell of each payment-total row is its amount.
                Assert.Equal({"5,000", "1,000"}, sums.Select(Function(r) r.Last(Function(x) x <> "")).ToArray())
            End Using
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub
    ' F11：保存先（ini の PDFPath から始まるフォルダ選択を OK）に 正 の PDF を書く
    Private Shared Function PdfRun(ByVal frm As FRM_DL18_001) As String()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "e2e_pdf")
        ' The folder is recreated empty, so the returned list holds only this run's files.
        If IO.Directory.Exists(dir) Then IO.Directory.Delete(dir, True)
        IO.Directory.CreateDirectory(dir)
        ' PDFPath is written under the form's name in the program ini. The folder dialog starts
        ' there, and dlg presses its OK button.
        Com05_IniSet(FK01.gstrMyPgIniFullPath, frm.Name, "PDFPath", dir)
        ' The copy is switched off so only the original is written.
        frm.chkInsatuOn_Hikae.Checked = False
        Assert.Empty(Drive(Sub() Invoke(frm, "SubF11Syori"), Sub(f) f.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()))
        ' Names only, sorted so the comparison does not depend on directory order.
        Return IO.Directory.GetFiles(dir).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub Pdf_F11WritesOneFilePerPayerAndMarksIssued()
        Dim frm As FRM_DL18_001 = Start()
        Try
            Search(frm, C_SIME)
            ' Each name joins the closing date, payer code with name, and billed amount: 13,160
            ' and 3,300.
            Assert.Equal({"請求書_20230620_E2E01試験E2E01_13160.pdf", "請求書_20230620_E2E02試験E2E02_3300.pdf"}, PdfRun(frm))
            ' Writing the PDF marks the payer's SEIQ_FL as issued.
            Assert.Equal(1, SeiqFl("E2E01"))
            Assert.Equal(1, SeiqFl("E2E02"))
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub

    <Fact>
    Public Sub PaymentGroup_PayersOfOneGroupShareOneInvoiceFile()
        Dim frm As FRM_DL18_001 = Start()
        Try
            Run("UPDATE M32_TOKSK SET NYUKIN_GRP_KBN = 'G1' WHERE SEQSK_CD IN ('E2E01','E2E02')")
            Search(frm, C_SIME)
            Dim files As String() = PdfRun(frm)
            ' With the same NYUKIN_GRP_KBN, both payers land in one file named after E2E02 and the
            ' group.
            Assert.Equal({"請求書_20230620_E2E02G1.pdf"}, files)
            Dim txt As String = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetTempPath(), "e2e_pdf", files(0)))
            ' The PDF holds text as hex strings of UTF-16 units, each character as four uppercase
            ' hex digits after "<".
            Assert.Contains("<" & String.Concat("【合計請求書】".Select(Function(c) AscW(c).ToString("X4"))), txt)   ' PDF の文字は UCS-2 の 16 進
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub

    <Fact>
    Public Sub Print_F10DirectPutsOriginalAndCopyOnThePdfQueue()
        Dim frm As FRM_DL18_001 = Start()
        Try
            Search(frm, C_SIME)
            frm.chkPreview.Checked = False
            frm.chkInsatuOn_Sei.Checked = True
            frm.chkInsatuOn_Hikae.Checked = True
            ' The queue count includes finished jobs, so only the difference from before is
            ' checked.
            Dim before As Integer = Jobs()
            Assert.Empty(Drive(Sub() Invoke(frm, "SubF10Syori")))
            ' Preview is off and both copies are on, so F10 prints directly, sending two jobs.
            Assert.Equal(before + 2, Jobs())                                          ' 正 と 控
            Assert.Equal(1, SeiqFl("E2E01"))
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub

    ' CUPS のキュー PDF が受けた印刷の数（終わったものも含む）
    Private Shared Function Jobs() As Integer
        ' lpstat -W all -o PDF lists every job of the PDF queue, finished or not, one per line.
        Using p As Process = Process.Start(New ProcessStartInfo("lpstat", "-W all -o PDF") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Length
        End Using
    End Function

    <Fact>
    Public Sub Upload_F7PutsLinkedPayersInvoiceIntoWebReport()
        Dim frm As FRM_DL18_001 = Start(True)
        ' The blob sits under the WebReport user's folder, and its name joins fields with "__",
        ' including the 13,160 total.
        Const C_BLOB As String = "wruser01/T0001__請求書発行__20230620__13160__サンプル商事株式会社.pdf"
        ' UseDevelopmentStorage=true connects to the local storage emulator.
        Dim blob = CloudStorageAccount.Parse("UseDevelopmentStorage=true").CreateCloudBlobClient().GetContainerReference("wr-k000000001").GetBlockBlobReference(C_BLOB)
        Dim wr As New Com01("WebReport")
        Try
            frm.chkWRRenkei.Checked = True
            Search(frm, C_SIME)
            ' With the link box checked, only payers with a WebReport user are listed, which
            ' leaves E2E01.
            Assert.Equal(1, frm.spdBody_Sheet1.RowCount)                              ' 連携している請求先だけ
            Assert.Equal({"電子帳簿「請求書（正）」をアップロードしました"}, Drive(Sub() Invoke(frm, "SubF7Syori")).ToArray())
            Assert.True(blob.Exists())
            Dim ds As DataSet = Nothing
            ' The upload row is keyed by "S" plus the closing date, with the billed total and blob
            ' name.
            wr.ExecuteAdapter("SELECT COUNT(*) FROM WR_UPLOAD WHERE DATA_NO = 'S20230620' AND GOKEI_KIN = 13160 AND BLOB_NM = @p0", ds, "", {C_BLOB})
            Assert.Equal(1, CInt(ds.Tables(0).Rows(0)(0)))
            Assert.Equal(1, SeiqFl("E2E01"))
        Finally
            frm.Close()
            DelData()
            ' Cleanup removes the blob and both WebReport rows by the same key, so a rerun finds
            ' nothing left behind.
            blob.DeleteIfExists()
            wr.RunSql("DELETE FROM WR_UPLOAD WHERE DATA_NO = 'S20230620'")
            wr.RunSql("DELETE FROM WR_CHOBO WHERE DATA_NO = 'S20230620'")
            wr.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CheckSimeGoKousin_RefusesUnclosedChangedAndReclosedPayers()
        Dim frm As FRM_DL18_001 = Start()
        Dim msg As String = ""
        Try
            Search(frm, C_SIME)
            ' CheckSimeGoKousin checks m_dtPrintOn, so a copy of the search result table stands in
            ' for the rows chosen for printing.
            MDL_DL18_001.m_dtPrintOn = gdtFK26_Seqsk.Copy()
            Assert.Equal(0, MDL_DL18_001.CheckSimeGoKousin(msg))
            ' The flag is set on customer E2E11, yet the message names its payer E2E01.
            Run("UPDATE M32_TOKSK SET SIME_GO_HENKO_FL = 1 WHERE TOKSK_CD = 'E2E11'")   ' 得意先の伝票が締切後に変わった
            Assert.Equal(-255, MDL_DL18_001.CheckSimeGoKousin(msg))
            Assert.Contains("最終締切後に伝票更新している請求先があります", msg)
            Assert.Contains("E2E01 試験E2E01", msg)
            Run("UPDATE M32_TOKSK SET SIME_GO_HENKO_FL = 0 WHERE TOKSK_CD = 'E2E11'")
            ' SIME_TIME after the one stored at search time counts as closing again after the
            ' search.
            Run("UPDATE M32_TOKSK SET SIME_TIME = '2023-06-22 10:00:00' WHERE TOKSK_CD = 'E2E02'")
            Assert.Equal(-255, MDL_DL18_001.CheckSimeGoKousin(msg))                  ' 検索の後に締め直した
            Assert.Contains("試験E2E02" & vbNewLine & "は検索後に締切処理が行われています", msg)
            ' A SEIQ_SIM_YMD earlier than C_SIME means this period was never closed for the first
            ' row.
            MDL_DL18_001.m_dtPrintOn.Rows(0)("SEIQ_SIM_YMD") = "20230520"             ' 今回の締切をしていない
            Assert.Equal(-255, MDL_DL18_001.CheckSimeGoKousin(msg))
            Assert.Contains("締切処理を行っていない請求先があります", msg)
        Finally
            frm.Close()
            DelData()
        End Try
    End Sub
End Class
