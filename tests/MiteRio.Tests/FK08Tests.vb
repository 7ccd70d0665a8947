' FK08：単価の取得（現場別・得意先別・品マスタ・仕入先別・最終仕入）と単価計算ダイアログ
Imports System.Windows.Forms
Public Class FK08Tests

    ''' <summary>
    ''' Every fixture row uses this item code, and Prepare's deletes are keyed on it.
    ''' </summary>
    Private Const C_HIN As String = "FK08TEST"

    ''' <summary>試験データ（会社 001、品 FK08TEST、得意先 T1/現場 G1、仕入先 S1）を作り直す</summary>
    Private Shared Sub Prepare()
        ' Clears both price-digit globals and creates a connection only when none exists yet.
        FK01.gstrKaiCd = "001" : FK01.gKetaTANKA_SYOSU_DISP = 0 : FK01.gKetaTANKA_SYOSU_CALC = 0
        If FK01.gcnnMain Is Nothing Then FK01.gcnnMain = New Com01()
        ' Deletes in this loop must report Ok. The slip, slip-kind and supplier deletes below are
        ' not checked.
        For Each w_Tbl As String In {"M52_HIN", "M54_TOKSK_HIN_TNK", "M65_GENBA_HIN_TNK", "M55_SIRSK_HIN_TNK", "D32_SIR_BD"}
            Assert.Equal(Com01Def.Com01Err.Ok, FK01.gcnnMain.RunSql("DELETE FROM " & w_Tbl & " WHERE KAISYA_CD = @p0 AND HIN_CD = @p1", {"001", C_HIN}))
        Next
        FK01.gcnnMain.RunSql("DELETE FROM D31_SIR_HD WHERE KAISYA_CD = @p0 AND DATA_NO IN (990001, 990002)", {"001"})
        FK01.gcnnMain.RunSql("DELETE FROM C06_DENKU WHERE KAISYA_CD = @p0 AND DENKU_CD = @p1", {"001", "1Z9"})
        FK01.gcnnMain.RunSql("DELETE FROM M42_SIRSK WHERE KAISYA_CD = @p0 AND SIRSK_CD = @p1", {"001", "S1"})
        ' Master sales price 1 is 1,100 and standard sales is 1,250, with monthly 28,000 and
        ' 30,000. Customer T1 has 1,200 (monthly 29,000), site T1/G1 has 1,150 (monthly 27,000)
        ' and supplier S1 has 780. Master standard purchase is 800. There are two purchase slips,
        ' the earlier at 760 and the later at 770.
        For Each w_Sql As String In {
            "INSERT INTO M52_HIN (KAISYA_CD, HIN_CD, KAKERITU_YOUHI, HURI_TNK_NUKI, URI_TNK1_NUKI, HGEN_TNK_NUKI, MESSON_TNK_NUKI, HSIR_TNK_NUKI, HURI_TNK_NUKI_TUKI, URI_TNK1_NUKI_TUKI) VALUES (@p0, @p1, 1, 1250, 1100, 700, 5000, 800, 30000, 28000)",
            "INSERT INTO M54_TOKSK_HIN_TNK (KAISYA_CD, HIN_CD, TOKSK_CD, URI_TNK_NUKI, URI_TNK_NUKI_TUKI) VALUES (@p0, @p1, 'T1', 1200, 29000)",
            "INSERT INTO M65_GENBA_HIN_TNK (KAISYA_CD, HIN_CD, TOKSK_CD, GENBA_CD, URI_TNK_NUKI, URI_TNK_NUKI_TUKI) VALUES (@p0, @p1, 'T1', 'G1', 1150, 27000)",
            "INSERT INTO M55_SIRSK_HIN_TNK (KAISYA_CD, HIN_CD, SIRSK_CD, SIR_TNK_NUKI) VALUES (@p0, @p1, 'S1', 780)",
            "INSERT INTO C06_DENKU (KAISYA_CD, DENKU_CD, TANKA_UPD_FL) VALUES (@p0, '1Z9', 1)",
            "INSERT INTO M42_SIRSK (KAISYA_CD, SIRSK_CD) VALUES (@p0, 'S1')",
            "INSERT INTO D31_SIR_HD (KAISYA_CD, DATA_NO, SIRSK_CD, DEN_YMD) VALUES (@p0, 990001, 'S1', '20240301')",
            "INSERT INTO D31_SIR_HD (KAISYA_CD, DATA_NO, SIRSK_CD, DEN_YMD) VALUES (@p0, 990002, 'S1', '20240310')",
            "INSERT INTO D32_SIR_BD (KAISYA_CD, DATA_NO, MEI_SEQ, LINE_NO, DENKU_CD, HIN_CD, TANKA_ZEIOFF) VALUES (@p0, 990001, 1, 1, '1Z9', @p1, 760)",
            "INSERT INTO D32_SIR_BD (KAISYA_CD, DATA_NO, MEI_SEQ, LINE_NO, DENKU_CD, HIN_CD, TANKA_ZEIOFF) VALUES (@p0, 990002, 1, 1, '1Z9', @p1, 770)"}
            Assert.Equal(Com01Def.Com01Err.Ok, FK01.gcnnMain.RunSql(w_Sql, {"001", C_HIN}))
        Next
    End Sub

    ''' <summary>
    ''' Sets sales rate 80 and rental rate 90 on sales price 1. Every other field keeps the value
    ''' Initialize gave it.
    ''' </summary>
    Private Shared Function UriArg(PI_Toksk As String, PI_Genba As String) As FK08.gtypFK08UriTnkArg
        Dim w_Arg As New FK08.gtypFK08UriTnkArg
        w_Arg.Initialize()
        w_Arg.TOKSK_CD = PI_Toksk : w_Arg.TOKSK_RM = "得意先" : w_Arg.GENBA_CD = PI_Genba
        w_Arg.TKA_KAKE_RATE = 80 : w_Arg.TKA_SYURUI_RENT = FKDef.genmTokskTkaSyurui.UriTka1 : w_Arg.TKA_KAKE_RATE_RENT = 90
        Return w_Arg
    End Function

    ''' <summary>ダイアログ（型 T）が表示されたら PI_Act を 1 回実行する</summary>
    Friend Shared Sub WhenShown(Of T As Form)(PI_Act As Action(Of T))
        Dim w_Tmr As New Timer With {.Interval = 100}
        AddHandler w_Tmr.Tick,
            Sub()
                For Each w_Frm As Form In Application.OpenForms
                    If TypeOf w_Frm Is T AndAlso w_Frm.Visible Then
                        w_Tmr.Stop()
                        PI_Act(CType(w_Frm, T))
                        Exit For
                    End If
                Next
            End Sub
        w_Tmr.Start()
    End Sub

    ''' <summary>
    ''' Finds spd1 at any depth in the form. Index 0 throws if no such control exists.
    ''' </summary>
    Friend Shared Function Sheet(PI_Frm As Form) As FarPoint.Win.Spread.SheetView
        Return CType(PI_Frm.Controls.Find("spd1", True)(0), FarPoint.Win.Spread.FpSpread).ActiveSheet
    End Function

    ''' <summary>
    ''' Finds PI_Name at any depth and clicks it as a Button.
    ''' </summary>
    Friend Shared Sub Click(PI_Frm As Form, PI_Name As String)
        CType(PI_Frm.Controls.Find(PI_Name, True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub GetUriTnk_Hanbai_SiteThenCustomerThenMasterWithRate()
        Prepare()
        Dim w_Tnk As Decimal
        Dim w_Src As FK08.FK08GetUriTnk_SorceTable
        ' The site price wins for G1 (1,150). G2 has no site price, so the T1 customer price is
        ' used (1,200). T9 has neither, so the master price 1,250 × 80% = 1,000 is used.
        Assert.Equal(0, FK08.GetUriTnk_Hanbai(UriArg("T1", "G1"), C_HIN, w_Tnk, w_Src))
        Assert.Equal((1150D, FK08.FK08GetUriTnk_SorceTable.GenHinTnk), (w_Tnk, w_Src))
        FK08.GetUriTnk_Hanbai(UriArg("T1", "G2"), C_HIN, w_Tnk, w_Src)
        Assert.Equal((1200D, FK08.FK08GetUriTnk_SorceTable.TokHinTnk), (w_Tnk, w_Src))
        FK08.GetUriTnk_Hanbai(UriArg("T9", "G1"), C_HIN, w_Tnk, w_Src)
        Assert.Equal((1000D, FK08.FK08GetUriTnk_SorceTable.Hin), (w_Tnk, w_Src))   ' 1,250 × 80%
        Dim w_Arg = UriArg("T1", "G2")
        ' Setting TOKHIN_TANKA_KBN to 0 skips the customer table, so T1 also gets 1,000.
        w_Arg.TOKHIN_TANKA_KBN = CType(0, FKDef.genmTokhinTankaKbn)                      ' 得意先別単価を使わない
        FK08.GetUriTnk_Hanbai(w_Arg, C_HIN, w_Tnk, w_Src)
        Assert.Equal(1000D, w_Tnk)
    End Sub

    <Fact>
    Public Sub GetUriTnk_Rental_MonthColumnAndRentalRate()
        Prepare()
        Dim w_Tnk As Decimal
        Dim w_Src As FK08.FK08GetUriTnk_SorceTable
        ' Rental looks up in the same order but reads the monthly columns: site 27,000, then
        ' customer 29,000, then master. The master falls back with the rental rate 90, not the
        ' sales rate 80.
        Assert.Equal(0, FK08.GetUriTnk_Rental(UriArg("T1", "G1"), C_HIN, FKDef.genmHinSyuBnr.Rent_TukigimeOnly, w_Tnk, w_Src, False))
        Assert.Equal((27000D, FK08.FK08GetUriTnk_SorceTable.GenHinTnk), (w_Tnk, w_Src))
        FK08.GetUriTnk_Rental(UriArg("T1", "G2"), C_HIN, FKDef.genmHinSyuBnr.Rent_TukigimeOnly, w_Tnk, w_Src, False)
        Assert.Equal((29000D, FK08.FK08GetUriTnk_SorceTable.TokHinTnk), (w_Tnk, w_Src))
        FK08.GetUriTnk_Rental(UriArg("T9", ""), C_HIN, FKDef.genmHinSyuBnr.Rent_TukigimeOnly, w_Tnk, w_Src, False)
        Assert.Equal((25200D, FK08.FK08GetUriTnk_SorceTable.Hin), (w_Tnk, w_Src))  ' 売上単価1（月）28,000 × 90%
    End Sub

    <Fact>
    Public Sub GetSirTnk_SupplierTableOrMasterAndLastPurchase()
        Prepare()
        Dim w_Arg As New FK08.gtypFK08SirTnkArg
        w_Arg.Initialize()
        ' S1 has its own price, 780, and the 110 rate is not applied. S9 falls back to the master
        ' 800, and the rate applies only when Need is passed, giving 880.
        w_Arg.SIRSK_CD = "S1" : w_Arg.TKA_SYURUI = FKDef.genmSirskTkaSyurui.HyojunSir : w_Arg.TKA_KAKE_RATE = 110
        Dim w_Tnk As Decimal
        Assert.Equal(0, FK08.GetSirTnk(w_Arg, C_HIN, w_Tnk))
        Assert.Equal(780D, w_Tnk)
        w_Arg.SIRSK_CD = "S9"
        FK08.GetSirTnk(w_Arg, C_HIN, w_Tnk)
        Assert.Equal(800D, w_Tnk)                                     ' 掛け率不要（既定）
        FK08.GetSirTnk(w_Arg, C_HIN, w_Tnk, FKDef.genmKakerituYouhi.Need)
        Assert.Equal(880D, w_Tnk)                                     ' 800 × 110%
        ' 最終仕入単価：基準日以前の最新の仕入明細、基準日なしなら最新
        Dim w_Msg As String = ""
        ' A cutoff between the two slips picks 760, and no cutoff picks the latest, 770.
        Assert.Equal(0, FK08.FK08_GetLastSirTnk(C_HIN, FKDef.genmTaxProcFl.GyoSoto, "20240305", w_Tnk, w_Msg))
        Assert.Equal(760D, w_Tnk)
        FK08.FK08_GetLastSirTnk(C_HIN, FKDef.genmTaxProcFl.GyoSoto, "", w_Tnk, w_Msg)
        Assert.Equal(770D, w_Tnk)
        FK08.FK08_GetLastSirTnk(C_HIN, FKDef.genmTaxProcFl.GyoSoto, "20240229", w_Tnk, w_Msg)
        Assert.Equal(800D, w_Tnk)                                     ' 仕入なし → 標準仕入単価
    End Sub

    <Fact>
    Public Sub ShowUriTnkBox_Hanbai_ShowsPricesStartsOnSiteRowAndReturnsChoice()
        Prepare()
        ' Starting at -1 makes the asserts fail if the dialog action never ran.
        Dim w_Rows As Integer = -1
        Dim w_InitRow As Integer = -1
        Dim w_SiteTnk As String = ""
        ' Registered first because ShowUriTnkBox_Hanbai does not return until the dialog closes.
        WhenShown(Of FRM_FK08)(
            Sub(f)
                Dim w_Sheet = Sheet(f)
                w_Rows = w_Sheet.RowCount
                w_InitRow = w_Sheet.GetSelections()(0).Row
                w_SiteTnk = CStr(w_Sheet.Cells(w_InitRow, 1).Value)
                ' Replaces the opening selection with row 0. OK then returns 1,100 × 80% = 880.
                w_Sheet.Models.Selection.ClearSelection()
                w_Sheet.AddSelection(0, 0, 1, 2)                        ' 売上単価1
                Click(f, "btnOk")
            End Sub)
        Dim w_Tnk As Decimal = -1D
        Assert.Equal(0, FK08.ShowUriTnkBox_Hanbai(Nothing, UriArg("T1", "G1"), C_HIN, FKDef.genmHinSyuBnr.Hanbai, w_Tnk))
        Assert.Equal(9, w_Rows)                 ' 売上単価1-4・標準原価・標準売上・得意先別・現場別・滅失
        Assert.Equal(7, w_InitRow)              ' 現場別単価の行から始まる
        Assert.Equal("1,150", w_SiteTnk)
        Assert.Equal(880D, w_Tnk)               ' 1,100 × 掛け率 80%

        ' Cancel returns 100 and leaves IsSelected False.
        WhenShown(Of FRM_FK08)(Sub(f) Click(f, "btnCancel"))
        Assert.Equal(100, FK08.ShowUriTnkBox_Hanbai(Nothing, UriArg("T1", "G1"), C_HIN, FKDef.genmHinSyuBnr.Hanbai, w_Tnk))
        Assert.False(FK08.m_FK08Info.IsSelected)
    End Sub

    <Fact>
    Public Sub ShowUriTnkBox_Rental_StartsOnThePriceTheLookupPicks()
        Prepare()
        Dim w_InitRow As Integer = -1
        Dim w_Tnk As Decimal
        ' The rental dialog must open on row 7, the site price of 27,000.
        WhenShown(Of FRM_FK08)(Sub(f)
                                   w_InitRow = Sheet(f).GetSelections()(0).Row
                                   Click(f, "btnOk")
                               End Sub)
        Assert.Equal(0, FK08.ShowUriTnkBox_Rental(Nothing, UriArg("T1", "G1"), C_HIN, FKDef.genmHinSyuBnr.Rent_TukigimeOnly, w_Tnk))
        Assert.Equal((7, 27000D), (w_InitRow, w_Tnk))         ' 現場別単価（GetUriTnk_Rental と同じ）
        ' 単価の登録がない得意先：レンタルの単価種類（売上単価1）の行から始まる
        WhenShown(Of FRM_FK08)(Sub(f)
                                   w_InitRow = Sheet(f).GetSelections()(0).Row
                                   Click(f, "btnCancel")
                               End Sub)
        ' Cancel still returns 100.
        Assert.Equal(100, FK08.ShowUriTnkBox_Rental(Nothing, UriArg("T9", ""), C_HIN, FKDef.genmHinSyuBnr.Rent_TukigimeOnly, w_Tnk))
        Assert.Equal(0, w_InitRow)
    End Sub

    <Fact>
    Public Sub ShowSirTnkBox_StartsOnSupplierPriceAndReturnsRatedStandardPrice()
        Prepare()
        Dim w_Arg As New FK08.gtypFK08SirTnkArg
        w_Arg.Initialize()
        w_Arg.SIRSK_CD = "S1" : w_Arg.TKA_SYURUI = FKDef.genmSirskTkaSyurui.HyojunSir : w_Arg.TKA_KAKE_RATE = 110
        Dim w_Rows As Integer = -1, w_InitRow As Integer = -1
        WhenShown(Of FRM_FK08)(
            Sub(f)
                ' The purchase dialog has 4 rows and opens on row 3, the S1 price of 780. Choosing
                ' row 1 gives 800 × 110% = 880.
                w_Rows = Sheet(f).RowCount : w_InitRow = Sheet(f).GetSelections()(0).Row
                Sheet(f).Models.Selection.ClearSelection()
                Sheet(f).AddSelection(1, 0, 1, 2)                      ' 標準仕入単価
                Click(f, "btnOk")
            End Sub)
        Dim w_Tnk As Decimal
        Assert.Equal(0, FK08.ShowSirTnkBox(Nothing, w_Arg, C_HIN, w_Tnk))
        Assert.Equal((4, 3, 880D), (w_Rows, w_InitRow, w_Tnk))   ' 仕入先別 780 の行から始まり、800 × 110%
        ' Cancel returns 100.
        WhenShown(Of FRM_FK08)(Sub(f) Click(f, "btnCancel"))
        Assert.Equal(100, FK08.ShowSirTnkBox(Nothing, w_Arg, C_HIN, w_Tnk))
    End Sub

End Class
