' DL18 発行：フォームの印刷処理（PrintData → Print_OneSeqsk → MakeNewPage）で PDF を書き、そのページを調べる
Imports System.Linq
Imports System.Reflection
Imports System.Text.RegularExpressions

<Collection("Database")>
Public Class DL18PrintTests

    ' 請求先 Z01 の 1 月締め：10% の明細 28 行と 8% の明細 2 行（1 伝票）
    Private Shared Sub PutData()
        Dim c As Com01 = FK01.gcnnMain
        c.RunSql("INSERT INTO M32_TOKSK (KAISYA_CD, TOKSK_CD, SEQSK_CD, TOKSK_NM1, TOKSK_RM) VALUES ('001','Z01','Z01','試験請求先','試験')")
        c.RunSql("INSERT INTO C06_DENKU (KAISYA_CD, DENKU_CD, DENKU_RM, GENKAKE_FL) VALUES ('001','Z50','売上',1) ON CONFLICT DO NOTHING")
        c.RunSql("INSERT INTO D11_URI_HD (KAISYA_CD, DATA_NO, DEN_NO, SEQSK_CD, TOKSK_CD, DEN_YMD, SIME_YMD, KEIJO_FL) VALUES ('001',990001,990001,'Z01','Z01','20240131','20240199',1)")
        For i As Integer = 1 To 30
            ' kz fills KAZEI_CD, ZEIRIT and IKKATUZEI. Rows 1 to 28 get '01' at 10, and rows 29
            ' and 30 get '02' at 8. Every row has quantity 1 and price, amount and ZEIOFF of 100,
            ' so the 10% group nets 2,800 and the 8% group nets 200.
            Dim kz As String = If(i <= 28, "'01',10,10", "'02',8,8")
            c.RunSql("INSERT INTO D12_URI_BD (KAISYA_CD, DATA_NO, MEI_SEQ, LINE_NO, DENKU_CD, HIN_NM1, SUR, TANKA, KIN, ZEIOFF, KAZEI_CD, ZEIRIT, IKKATUZEI) VALUES ('001',990001," & i & "," & i & ",'Z50','品" & i & "',1,100,100,100," & kz & ")")
        Next
    End Sub

    ''' <summary>
    ''' Deletes details before their header and leaves the Z50 slip kind in place. It runs before
    ''' PutData so rows from an aborted run cannot collide on DATA_NO 990001.
    ''' </summary>
    Private Shared Sub DelData()
        Dim c As Com01 = FK01.gcnnMain
        c.RunSql("DELETE FROM D12_URI_BD WHERE DATA_NO = 990001")
        c.RunSql("DELETE FROM D11_URI_HD WHERE DATA_NO = 990001")
        c.RunSql("DELETE FROM M32_TOKSK WHERE TOKSK_CD = 'Z01'")
    End Sub

    ' PDF の文字（<16 進 UCS-2> Tj）を行にする
    Private Shared Function PdfLines(ByVal path As String) As List(Of String)
        Dim l As New List(Of String)
        ' Each hex operand followed by Tj becomes one list entry, in the order it appears in the
        ' file.
        For Each m As Match In Regex.Matches(IO.File.ReadAllText(path), "<([0-9A-F]*)> Tj")
            Dim h As String = m.Groups(1).Value, s As String = ""
            ' Four hex digits make one UTF-16 code unit. A 14-digit operand gives i = 0, 4, 8, so
            ' three characters are produced and the last two digits are dropped. An empty operand
            ' gives an empty string.
            For i As Integer = 0 To h.Length - 4 Step 4
                s &= ChrW(Convert.ToInt32(h.Substring(i, 4), 16))
            Next
            l.Add(s)
        Next
        Return l
    End Function

    <Fact>
    Public Sub PrintData_BreaksPageAtDesignCountAndTotalsTaxPerRate()
        Dim w_Err As String = ""
        ' FK01_Init must return 0. Otherwise the assertion shows the text it wrote to w_Err.
        Assert.True(FK01.FK01_Init("DL18", {"001", "0001", "T01", "PC01"}, w_Err) = 0, w_Err)
        DelData()
        PutData()
        ' The output folder is recreated empty so that exactly one PDF can exist afterwards, which
        ' Single() depends on.
        Dim w_Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "dl18test")
        If IO.Directory.Exists(w_Dir) Then IO.Directory.Delete(w_Dir, True)
        IO.Directory.CreateDirectory(w_Dir)
        Dim frm As New FRM_DL18_001()
        Try
            MDL_DL18_Main.m_Joken.Initialize()
            MDL_DL18_Main.m_Joken.injiKubunKisai = True
            MDL_DL18_Main.m_Joken.genbaBetu = False
            MDL_DL18_Main.m_Joken.SimeYmd = "20240131"
            MDL_FK26_SEIQ.gusrFK26_Joken.SimeYmd = "20240131"
            ' Builds a one-row selection table for Z01 with typed columns. URI_KIN 3,296 is the
            ' net 2,800 + 200 plus tax 280 + 16, and IKKATUZEI 296 is that tax.
            Dim t As New DataTable
            For Each n As String In {"SEQSK_CD", "SEQSK_KM", "SEQSK_NM1", "SEQSK_NM2", "NYUKIN_GRP_KBN"}
                t.Columns.Add(n, GetType(String))
            Next
            For Each n As String In {"ZENZAN", "NYU_KIN", "NYU_TYOSEI", "KURIKOSI", "URI_KIN", "IKKATUZEI", "KONZAN"}
                t.Columns.Add(n, GetType(Decimal))
            Next
            t.Columns.Add("TAX_PROC_FL", GetType(Integer))
            t.Columns.Add("Sumi", GetType(Integer))
            t.Rows.Add("Z01", "", "試験請求先", "", "", 0D, 0D, 0D, 0D, 3296D, 296D, 3296D, 0, 0)
            MDL_DL18_001.m_dtPrintOn = t
            ' A processing form is assigned before GetData_Seiqsyo runs and is closed right after
            ' it returns.
            MDL_DL18_Main.m_frmSyori = New FRM_COM09_001(frm, True, "データ取得中")
            Assert.True(MDL_DL18_001.GetData_Seiqsyo(w_Err) = 0, w_Err)
            MDL_DL18_Main.m_frmSyori.Close()

            ' PrintData and m_nowDocNm are private, so both are reached by reflection. PrintData
            ' receives "" and the output folder, and it must return 0.
            GetType(FRM_DL18_001).GetField("m_nowDocNm", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(frm, "請求書")
            Dim args As Object() = {"", w_Dir}
            Assert.Equal(0, GetType(FRM_DL18_001).GetMethod("PrintData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args))

            ' Single() fails if PrintData wrote no PDF or more than one.
            Dim l As List(Of String) = PdfLines(IO.Directory.GetFiles(w_Dir, "*.pdf").Single())
            ' 1 枚目（明細 26 行）に見出しと明細 25 行、残りは 2 枚目（請求書2）
            Assert.Equal({"【請求書】", "【請求書2】"}, l.Where(Function(s) s.StartsWith("【")).Select(Function(s) s.Split(" "c)(0)).ToArray())
            ' p2 is where page 2 starts. The 25 detail names are counted only in the text before
            ' it.
            Dim p2 As Integer = l.FindIndex(Function(s) s.StartsWith("【請求書2】"))
            Assert.Equal(25, l.Take(p2).Count(Function(s) s.StartsWith("**明細_品名１") AndAlso s.Contains(": 品")))
            ' The page-number field showing 2 must appear on the second page.
            Assert.Contains("**頁 (0,0): 2", l.Skip(p2))
            ' 明細の課税区分と税率（税率は M01_KAZEI_BD から 1 回だけ）
            Assert.Equal(28, l.Where(Function(s) s.StartsWith("**明細_課税+税率") AndAlso s.EndsWith(": 課税10%")).Count())
            Assert.Equal(2, l.Where(Function(s) s.StartsWith("**明細_課税+税率") AndAlso s.EndsWith(": 軽減税率8%")).Count())
            ' 税率別の合計（税抜額・消費税）
            Dim i10 As Integer = l.FindIndex(Function(s) s.Contains("【　合計金額 (課税 10%)　】"))
            Dim i8 As Integer = l.FindIndex(Function(s) s.Contains("【　合計金額 (軽減税率 8%)　】"))
            ' Both per-rate totals must be on page 2, with the 10% block before the 8% block.
            Assert.True(i10 > p2 AndAlso i8 > i10)
            ' The two lines after each heading carry net amount and tax. For 10%, 28 × 100 = 2,800
            ' with tax 280. For 8%, 2 × 100 = 200 with tax 16.
            Assert.Contains("2,800", l(i10 + 1))
            Assert.Contains("280", l(i10 + 2))
            Assert.Contains("200", l(i8 + 1))
            Assert.Contains("16", l(i8 + 2))
        Finally
            ' Runs even when an assertion fails, so the form is freed and slip 990001 is removed.
            frm.Dispose()
            DelData()
        End Try
    End Sub

End Class
