' FK23Uri：継続売上の金額・日数計算（手計算の値と照合）
Imports System.Windows.Forms
''' <summary>
''' Amount and day-count tests compare FK23Uri results with hand-worked figures. The database tests
''' build their own customer, order and shipment rows first.
''' </summary>
Public Class FK23UriTests

    ''' <summary>
    ''' The header carries only the rounding flag on top of Initialize defaults, which is all the
    ''' amount calculation reads here.
    ''' </summary>
    Private Shared Function NewHd(PI_KngHsuFl As FKDef.genmKngHsuFl) As CLS_D11_Uri.gtypUriHd
        Dim w_Hd As New CLS_D11_Uri.gtypUriHd
        w_Hd.Initialize()
        w_Hd.M32_KNG_HSU_FL = PI_KngHsuFl
        Return w_Hd
    End Function

    Private Shared Function NewBd(PI_DenkuCd As String, PI_Bnr As FKDef.genmHinSyuBnr, PI_Sur As Decimal, PI_Tanka As Decimal,
                                  Optional PI_Tukisu As Decimal = 0, Optional PI_Nissu As Decimal = 0) As CLS_D11_Uri.gtypUriBd
        Dim w_Bd As New CLS_D11_Uri.gtypUriBd
        w_Bd.Initialize()
        w_Bd.DENKU_CD = PI_DenkuCd : w_Bd.HIN_SYU_BNR = PI_Bnr
        w_Bd.SUR = PI_Sur : w_Bd.TANKA = PI_Tanka : w_Bd.TUKISU = PI_Tukisu : w_Bd.NISSU = PI_Nissu
        Return w_Bd
    End Function

    ''' <summary>
    ''' The helper runs the amount calculation and fails the test if any message comes back. It
    ''' returns the KIN written into the body that was passed in.
    ''' </summary>
    Private Shared Function Kin(PI_Hd As CLS_D11_Uri.gtypUriHd, PI_Bd As CLS_D11_Uri.gtypUriBd) As Decimal
        Dim w_Msg As String = ""
        FK23Uri.AutoCalc_Kin(PI_Hd, PI_Bd, w_Msg)
        Assert.Equal("", w_Msg)
        Return PI_Bd.KIN
    End Function

    <Fact>
    Public Sub AutoCalc_Kin_ByRentalKind()
        ' One Down-rounding header is shared by every case in this test.
        Dim w_Hd = NewHd(FKDef.genmKngHsuFl.Down)
        ' 日極：2 台 × 10 日 × 150 = 3,000
        Assert.Equal(3000D, Kin(w_Hd, NewBd("510", FKDef.genmHinSyuBnr.Rent_Higime, 2D, 150D, 0D, 10D)))
        ' 月極のみ：2 台 × 1 か月 × 30,000 = 60,000
        Assert.Equal(60000D, Kin(w_Hd, NewBd("510", FKDef.genmHinSyuBnr.Rent_TukigimeOnly, 2D, 30000D, 1D)))
        ' 一括使用料 511：日数に関係なく 2 × 5,000
        Assert.Equal(10000D, Kin(w_Hd, NewBd("511", FKDef.genmHinSyuBnr.Rent_Higime, 2D, 5000D, 0D, 10D)))
        ' 日額 512：日数 0 は数量 × 単価
        Assert.Equal(1000D, Kin(w_Hd, NewBd("512", FKDef.genmHinSyuBnr.Rent_Uri, 2D, 500D)))
        ' 対象外の伝区は計算しない
        Assert.Equal(0D, Kin(w_Hd, NewBd("999", FKDef.genmHinSyuBnr.Rent_Higime, 2D, 500D, 0D, 3D)))
    End Sub

    <Fact>
    Public Sub RoundingModes_KinFollowsCustomerGenkaAlwaysUpDown()
        ' 3 × 7 × 100.5 = 2,110.5
        Dim w_Bd = NewBd("510", FKDef.genmHinSyuBnr.Rent_Higime, 3D, 100.5D, 0D, 7D)
        ' Down truncates 2,110.5 to 2,110, while UpDown on the next line rounds it to 2,111.
        Assert.Equal(2110D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))
        Assert.Equal(2111D, Kin(NewHd(FKDef.genmKngHsuFl.UpDown), w_Bd))
        ' 原価は得意先の端数区分によらず四捨五入
        w_Bd.GENTANKA = 100.5D
        ' The same body is reused, so quantity 3 and days 7 feed cost too: 3 × 7 × 100.5 =
        ' 2,110.5, which becomes 2,111 even under a Down header.
        FK23Uri.AutoCalc_Genka(NewHd(FKDef.genmKngHsuFl.Down), w_Bd, "")
        Assert.Equal(2111D, w_Bd.GENKA)
    End Sub

    <Fact>
    Public Sub ProRatedMonth_DayPriceRoundedFirstOrNot()
        ' 月単価 10,000、1 か月 + 10 日
        Dim w_Bd = NewBd("510", FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew, 1D, 10000D, 1D, 10D)
        ' Both settings are shared globals. They are saved here and restored in Finally so other
        ' tests see their usual values.
        Dim w_Save As Integer = FK01.gunyHIWARI_TNK_HSU_HOU, w_Keta As Integer = FK01.gKetaTANKA_SYOSU_DISP
        Try
            ' Zero decimal places lets the day price round to a whole 333 when the first mode
            ' rounds it first.
            FK01.gKetaTANKA_SYOSU_DISP = 0
            FK01.gunyHIWARI_TNK_HSU_HOU = 0      ' 日割単価 333.33→333 を先に丸める：10,000 + 3,330
            Assert.Equal(13330D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))
            FK01.gunyHIWARI_TNK_HSU_HOU = 1      ' 金額で丸める：10,000 + 3,333.33 → 13,333
            Assert.Equal(13333D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))
        Finally
            FK01.gunyHIWARI_TNK_HSU_HOU = w_Save : FK01.gKetaTANKA_SYOSU_DISP = w_Keta
        End Try
    End Sub

    <Fact>
    Public Sub SwitchOver_DayPriceUntilSwitchDaysPlusOffDays_ThenMonthPrice()
        Dim w_Bd As New CLS_D11_Uri.gtypUriBd
        Dim w_Msg As String = ""
        Const C_OFF As String = "20240405 20240406"
        ' 4/1 起算、切替 20 日、休み 2 日：4/21 まで 21 日 < 22 → 日額、日数 19
        w_Bd = NewBd("510", FKDef.genmHinSyuBnr.Rent_TukigimeKirikae, 1D, 0D)
        ' Arguments after the slip kind are: off days, start, end, guarantee flag, 20 switch days,
        ' 0 guarantee days, 30,000 month price and 1,500 day price. Elapsed days are 21, below 20
        ' + 2 off days = 22, so the day price applies to 21 - 2 = 19 days.
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Syukka(0, C_OFF, "20240401", "20240421", FKDef.genmHosyoSeiqFl.Nyu, 20, 0D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({0D, 19D, 1500D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA})
        Assert.Equal("20240422", w_Bd.KirikaeYmd_addOffYmd)  ' 4/20 + 休み 2 日
        Assert.Equal("20240502", w_Bd.OutouYmd_addOffYmd)    ' 4/30 + 休み 2 日
        ' The period is placed on the body before pricing, as in a real line.
        w_Bd.KIKAN_FROM = "20240401" : w_Bd.KIKAN_TO = "20240421"
        Assert.Equal(28500D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))   ' 19 日 × 1,500
        ' 4/22 まで 22 日 → 月額 1 か月
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Syukka(0, C_OFF, "20240401", "20240422", FKDef.genmHosyoSeiqFl.Nyu, 20, 0D, 30000D, 1500D, w_Bd, w_Msg))
        ' Once the month price is adopted, the fixed-month flag becomes 1. It is converted to
        ' Decimal so all four values compare as one array.
        Assert.Equal({1D, 0D, 30000D, 1D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA, CDec(w_Bd.TUKITANKA_KOTEI_FL)})
    End Sub

    <Fact>
    Public Sub GuaranteeMinimumDays_RaiseToMonthPriceAndGuaranteeFee()
        Dim w_Bd As New CLS_D11_Uri.gtypUriBd
        Dim w_Msg As String = ""
        ' 10 日でも保証 30 日 ≥ 切替 20 日 → 月額
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Syukka(0, "", "20240401", "20240410", FKDef.genmHosyoSeiqFl.Nyu, 20, 30D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({1D, 30000D}, {w_Bd.TUKISU, w_Bd.TANKA})
        ' 保証請求が無効なら 10 日の日額（伝票区分 1）
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Syukka(1, "", "20240401", "20240410", FKDef.genmHosyoSeiqFl.inValid, 20, 30D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({0D, 10D, 1500D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA})
        ' 継続分（4/11-4/15、起算から 15 日）も保証 30 日で月額、応当日 4/30 以前なので 1 か月
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Keizoku(1, "", "20240401", "20240411", "20240415", New List(Of String), FKDef.genmHosyoSeiqFl.Nyu, 20, 30D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({1D, 0D, 30000D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA})
        ' 保証料：日額 2 × 30 日 × 50 = 3,000、定率 28,500 × 3% = 855
        Dim w_Kin As Decimal
        FK23Uri.AutoCalc_HosyoKin("510", FKDef.genmHinSyuBnr.Rent_Higime, 2D, 50D, 30D, FKDef.genmKngHsuFl.Down, w_Kin)
        Assert.Equal(3000D, w_Kin)
        ' The overload without a day count treats 3 as a percentage of the amount: 28,500 × 3 /
        ' 100 = 855.
        FK23Uri.AutoCalc_HosyoKin("510", FKDef.genmHinSyuBnr.Rent_Higime, 28500D, 3, FKDef.genmKngHsuFl.Down, w_Kin)
        Assert.Equal(855D, w_Kin)
        FK23Uri.AutoCalc_HosyoKin("511", FKDef.genmHinSyuBnr.Rent_Higime, 28500D, 3, FKDef.genmKngHsuFl.Down, w_Kin)
        Assert.Equal(0D, w_Kin)                               ' 一括使用料には付かない
    End Sub

    <Fact>
    Public Sub DayCounts_OffDaysInsideThePeriodOnly()
        Dim w_Tuki, w_Nissu As Decimal
        Dim w_Msg As String = ""
        ' 日極：4/1-4/10 の 10 日から期間内の休み 1 日（5/1 は期間外）
        FK23Uri.SetNissu_Higime("20240401", "20240410", New List(Of String) From {"20240405", "20240501"}, w_Tuki, w_Nissu, w_Msg)
        Assert.Equal({0D, 9D}, {w_Tuki, w_Nissu})
        ' 日割月極：応当日までちょうど 1 か月 → 1 か月 0 日、休みがあれば日数 30 - 1
        FK23Uri.SetNissu_Hiwari_Tuki("20240415", "20240514", New List(Of String), w_Tuki, w_Nissu, w_Msg)
        Assert.Equal({1D, 0D}, {w_Tuki, w_Nissu})
        ' An off day inside the month drops the whole-month result. The span's 30 days minus 1 are
        ' counted as days instead.
        FK23Uri.SetNissu_Hiwari_Tuki("20240415", "20240514", New List(Of String) From {"20240420"}, w_Tuki, w_Nissu, w_Msg)
        Assert.Equal({0D, 29D}, {w_Tuki, w_Nissu})
    End Sub

    <Fact>
    Public Sub Calc_PreSimeYmd_RegularCloseAndSettlement()
        Dim w_Pre As String = ""
        Dim w_Msg As String = ""
        ' The closing day "20" is on or before the current date's day, so the previous close is
        ' the 20th of the month before.
        Assert.Equal(0, FK23Uri.Calc_PreSimeYmd("20240520", "20", "", "", True, w_Pre, w_Msg))
        Assert.Equal("20240420", w_Pre)
        FK23Uri.Calc_PreSimeYmd("20240520", "05", "", "", True, w_Pre, w_Msg)
        Assert.Equal("20240505", w_Pre)                      ' 締日が今回日より前なら同月
        ' The "99" closing day gives the previous month end. With the last flag False, the 0515
        ' settlement date is ignored.
        FK23Uri.Calc_PreSimeYmd("20240531", "99", "", "0515", False, w_Pre, w_Msg)
        Assert.Equal("20240430", w_Pre)                      ' 月末締め
        ' With the flag True, the 5/15 settlement lies between 4/30 and 5/31, so it becomes the
        ' previous close.
        FK23Uri.Calc_PreSimeYmd("20240531", "99", "", "0515", True, w_Pre, w_Msg)
        Assert.Equal("20240515", w_Pre)                      ' 決算日が間にあれば決算日
    End Sub

    <Fact>
    Public Sub AutoCalc_LineZei_OnlyExclusiveTaxIsSplit()
        Dim w_Zeioff, w_Zei As Decimal
        FK23Uri.AutoCalc_LineZei(1234D, FKDef.genmTaxProcFl.GyoSoto, FKDef.genmTaxHsuFl.Down, 10, w_Zeioff, w_Zei)
        Assert.Equal({1234D, 123D}, {w_Zeioff, w_Zei})
        FK23Uri.AutoCalc_LineZei(1234D, FKDef.genmTaxProcFl.GyoUchi, FKDef.genmTaxHsuFl.Down, 10, w_Zeioff, w_Zei)
        Assert.Equal({1234D, 0D}, {w_Zeioff, w_Zei})
    End Sub

    ''' <summary>
    ''' The SQL text is the assertion message, so a failing statement names itself.
    ''' </summary>
    Private Shared Sub Run(PI_Sql As String, ParamArray PI_Prms() As Object)
        Assert.True(FK01.gcnnMain.RunSql(PI_Sql, PI_Prms) = Com01Def.Com01Err.Ok, PI_Sql)
    End Sub

    Private Shared Function Rows(PI_Sql As String, ParamArray PI_Prms() As Object) As DataRowCollection
        Dim w_Ds As DataSet = Nothing
        Assert.True(FK01.gcnnMain.ExecuteAdapter(PI_Sql, w_Ds, "", PI_Prms) >= 0)
        Return w_Ds.Tables(0).Rows
    End Function

    ''' <summary>得意先 PI_Tok（請求先も自分、月末締め、本決算日 PI_HonketMd）の伝票・出荷・受注 PI_JNo を消して作り直す</summary>
    Private Shared Sub NewToksk(PI_Tok As String, PI_JNo As Integer, Optional PI_HonketMd As String = "")
        ' The connection is created only once and reused by every database test. The company,
        ' operator and terminal globals are set before any insert reads them.
        If FK01.gcnnMain Is Nothing Then FK01.gcnnMain = New Com01()
        FK01.gstrKaiCd = "001" : FK01.gstrInpMan = "0001" : FK01.gstrTanmatu = "T01" : FK01.gstrTanmatuName = "PC01"
        ' This subquery finds the customer's slips through D11_URI_HD, so every body-level delete
        ' must run before that header table is cleared.
        Dim w_Nos As String = "(SELECT DATA_NO FROM D11_URI_HD WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0)"
        ' Order matters: bodies, logs and stock rows go first, then headers, billing, shipments
        ' and order rows, and the customer master last.
        For Each w_Tbl As String In {"D12_URI_BD WHERE DATA_NO IN " & w_Nos, "DR12_URI_BD_LOG WHERE DATA_NO IN " & w_Nos, "R31_SOUKO_HIN WHERE DATA_NO IN " & w_Nos,
                                     "DR11_URI_HD_LOG WHERE TOKSK_CD = @p0", "D11_URI_HD WHERE TOKSK_CD = @p0", "R12_SEIQ WHERE SEQSK_CD = @p0", "R13_KAISYU_YOTEI WHERE SEQSK_CD = @p0",
                                     "D08_JYU_SYUKKA WHERE TOKSK_CD = @p0", "D07_JYU_BD WHERE JDATA_NO = @p1", "D06_JYU_HD WHERE JDATA_NO = @p1", "M32_TOKSK WHERE TOKSK_CD = @p0"}
            ' Each entry already ends in a WHERE clause, so the company condition is appended with
            ' AND. @p0 is the customer and @p1 the order number.
            Run("DELETE FROM " & w_Tbl & " AND KAISYA_CD = '001'", PI_Tok, PI_JNo)
        Next
        ' Product-kind and product masters are shared across tests and never deleted. ON CONFLICT
        ' DO NOTHING lets every run insert them again without error.
        For Each w_Sql As String In {
            "INSERT INTO M32_TOKSK (KAISYA_CD, TOKSK_CD, SEQSK_CD, TOKSK_RM, SIYO_KBN, SIME_YMD1, HOSYO_SEIQ_FL, HONKET_MD) VALUES ('001', @p0, @p0, 'T', 1, 99, 9, @p2)",
            "INSERT INTO M62_HIN_SYU (KAISYA_CD, HIN_SYU_CD, HIN_SYU_BNR) VALUES ('001', 'F23', 111), ('001', 'F21', 121), ('001', 'F51', 151) ON CONFLICT DO NOTHING",
            "INSERT INTO M52_HIN (KAISYA_CD, HIN_CD, HOSYO_TYPE_FL) VALUES ('001', 'FK23HIN', 0), ('001', 'FK23HOS', 1) ON CONFLICT DO NOTHING",
            "INSERT INTO D06_JYU_HD (KAISYA_CD, JDATA_NO, JIGYOU_CD, SIME_TYPE, GENKAKE_FL, TAX_PROC_FL, CNTER) VALUES ('001', @p1, '001', 0, 1, 4, 0)"}
            ' All three parameters go to each statement: customer, order number and settlement
            ' month-day.
            Run(w_Sql, PI_Tok, PI_JNo, PI_HonketMd)
        Next
    End Sub

    ''' <summary>受注明細 1（2 台）とその出荷（出荷データNo = 受注データNo）を作る</summary>
    Private Shared Sub AddSyukka(PI_Tok As String, PI_JNo As Integer, PI_HinSyu As String, PI_Start As String, PI_Tanka As Decimal,
                                 Optional PI_Off As String = "", Optional PI_Hin As String = "FK23HIN", Optional PI_TankaHi As Decimal = 0, Optional PI_Kirikae As Integer = 0)
        Run("INSERT INTO D07_JYU_BD (KAISYA_CD, JDATA_NO, JMEI_SEQ, GYO_SYU_FL, LINE_NO, DENKU_CD, SUR, TANKA, TANKA_HIWARI, KIRIKAE_NISSU) VALUES ('001', @p0, 1, 0, 1, '510', 2, @p1, @p2, @p3)", PI_JNo, PI_Tanka, PI_TankaHi, PI_Kirikae)
        ' The shipment reuses the order number as its own data number and as the order number text
        ' (@p6). The start and delivery dates are the same.
        Run("INSERT INTO D08_JYU_SYUKKA (KAISYA_CD, SYUKKA_DATA_NO, JDATA_NO, JYU_NO, JMEI_SEQ, TOKSK_CD, HIN_CD, HIN_SYU_CD, URI_SUR, START_YMD, HAIT_YMD, OFF_YMD) VALUES ('001', @p0, @p0, @p6, 1, @p1, @p2, @p3, 2, @p4, @p4, @p5)",
            PI_JNo, PI_Tok, PI_Hin, PI_HinSyu, PI_Start, PI_Off, CStr(PI_JNo))
    End Sub

    Private Shared Function Keizoku(PI_Tok As String, PI_SimeYmd As String, ByRef PO_Cnt As Integer, ByRef PO_Msg As String) As Integer
        Dim w_Wrn As String = ""
        Assert.True(FK23Uri.Initialize(Nothing, Nothing, PO_Msg) = 0, PO_Msg)
        Dim w_Joken As New FK23Uri.gtypKeizokuJoken
        ' Billing is limited to this one customer, given both as a list and as a quoted value for
        ' SQL.
        w_Joken.SIME_YMD = PI_SimeYmd : w_Joken.SEQSK_CD_List = New List(Of String) From {PI_Tok} : w_Joken.SEQSK_CD_csv = "'" & PI_Tok & "'"
        Return FK23Uri.AutoKeizokuProc(Nothing, w_Joken, PO_Cnt, PO_Msg, w_Wrn)
    End Function

    ''' <summary>得意先の売上明細（0 円の付随行を除く）を「伝票日付 行種別 金額 備考」で</summary>
    Private Shared Function Lines(PI_Tok As String) As String()
        ' The filter keeps every main line (kind 0) and other kinds only when non-zero. The sort
        ' is by slip date, then larger amounts first, then line kind, so the expected arrays have
        ' a fixed order.
        Return Rows("SELECT H.DEN_YMD, B.GYO_SYU_FL, B.KIN, B.BIKOU FROM D11_URI_HD H INNER JOIN D12_URI_BD B ON B.KAISYA_CD = H.KAISYA_CD AND B.DATA_NO = H.DATA_NO WHERE H.KAISYA_CD = '001' AND H.TOKSK_CD = @p0 AND (B.GYO_SYU_FL = 0 OR B.KIN <> 0) ORDER BY H.DEN_YMD, B.KIN DESC, B.GYO_SYU_FL", PI_Tok).
            Cast(Of DataRow).Select(Function(r) (CStr(r(0)).Trim & " " & CStr(r(1)) & " " & CDec(r(2)).ToString("0") & " " & CStr(r(3))).Trim).ToArray()
    End Function

    <Fact>
    Public Sub AutoKeizokuProc_MakesOneSlipPerShipmentStillOnRent()
        Const C_TOK As String = "FK23TOK"
        NewToksk(C_TOK, 990201)
        AddSyukka(C_TOK, 990201, "F23", "20240410", 1000D, "20240505 20240610")
        Dim w_Msg As String = "", w_Cnt As Integer
        ' Closing on 5/31 gives a previous close of 4/30 (month-end customer), so the continued
        ' period is 5/1 to 5/31.
        Assert.True(Keizoku(C_TOK, "20240531", w_Cnt, w_Msg) = FK01.RTN_OK, w_Msg)
        Assert.Equal(1, w_Cnt)
        ' 4/30 締め後の継続分：5/1-5/31 の 31 日 - 休み 1 日 = 30 日 × 2 台 × 1,000
        Dim w_Bd = Rows("SELECT H.DEN_YMD, H.SIME_YMD, H.KEIZOKU_FL, B.KIKAN_FROM, B.KIKAN_TO, B.NISSU, B.KIN, B.OFF_YMD FROM D11_URI_HD H INNER JOIN D12_URI_BD B ON B.KAISYA_CD = H.KAISYA_CD AND B.DATA_NO = H.DATA_NO AND B.GYO_SYU_FL = 0 WHERE H.KAISYA_CD = '001' AND H.TOKSK_CD = @p0", C_TOK)
        Assert.Equal(1, w_Bd.Count)
        Assert.Equal({"20240531", "20240599", "1", "20240501", "20240531", "30", "60000", "20240505"},
                     {CStr(w_Bd(0)(0)).Trim, CStr(w_Bd(0)(1)).Trim, CStr(w_Bd(0)(2)), CStr(w_Bd(0)(3)).Trim, CStr(w_Bd(0)(4)).Trim, CDec(w_Bd(0)(5)).ToString("0"), CDec(w_Bd(0)(6)).ToString("0"), CStr(w_Bd(0)(7)).Trim})
        ' 同じ締日で再実行しても二重に作らない
        Assert.Equal(FK01.RTN_OK, Keizoku(C_TOK, "20240531", w_Cnt, w_Msg))
        Assert.Equal(0, w_Cnt)
        Assert.Equal(1, Rows("SELECT DATA_NO FROM D11_URI_HD WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", C_TOK).Count)
    End Sub

    <Fact>
    Public Sub AutoKeizokuProc_AfterSettlementClose_ReversesSettlementSlipsAndZeroesMonthlyOnly()
        Const C_TOK As String = "FK23KES"
        NewToksk(C_TOK, 990211, "0515")
        ' Monthly-only at 30,000 for 2 units bills 60,000 at the 5/15 close.
        AddSyukka(C_TOK, 990211, "F21", "20240401", 30000D)                 ' 月極のみ
        Dim w_Msg As String = "", w_Cnt As Integer
        Assert.True(Keizoku(C_TOK, "20240515", w_Cnt, w_Msg) = FK01.RTN_OK, w_Msg)   ' 本決算日の締め
        ' 決算時に売上画面で請求した日極の伝票（得意先決算分）
        Dim w_Hd As New CLS_D11_Uri.gtypUriHd, w_Bd As New CLS_D11_Uri.gtypUriBd
        w_Hd.Initialize() : w_Bd.Initialize()
        w_Hd.KAISYA_CD = "001" : w_Hd.DEN_YMD = "20240515" : w_Hd.SIME_YMD = "20240515" : w_Hd.KEIJO_FL = FKDef.genmKeijoFl.Sumi : w_Hd.TOKSK_KESSAN_FL = 1
        w_Hd.SEQSK_CD = C_TOK : w_Hd.TOKSK_CD = C_TOK : w_Hd.JIGYOU_CD = "001" : w_Hd.INPMAN = "0001" : w_Hd.KousinSiji = CLS_D11_Uri.enmKouSiji.Add
        w_Bd.KousinSiji = CLS_D11_Uri.enmKouSiji.Add : w_Bd.MEI_SEQ = 1 : w_Bd.LINE_NO = 1 : w_Bd.DENKU_CD = "510" : w_Bd.HIN_CD = "FK23HIN" : w_Bd.HIN_SYU_CD = "F23"
        w_Bd.SUR = 1 : w_Bd.TANKA = 5000 : w_Bd.KIN = 5000 : w_Bd.ZEIOFF = 5000 : w_Bd.RENTAL_FL = 1
        w_Hd.Bd.Add(w_Bd)
        Assert.Equal(0, New CLS_D11_Uri(FK01.gcnnMain).InsertOneDenpyo(w_Hd, Now.ToString("yyyy/MM/dd HH:mm:ss.fff"), True, w_Msg, ""))
        Assert.True(Keizoku(C_TOK, "20240531", w_Cnt, w_Msg) = FK01.RTN_OK, w_Msg)
        ' One slip is made at 5/31. It holds the monthly line at 0, already billed at settlement,
        ' and a -5,000 line reversing the settlement slip.
        Assert.Equal(1, w_Cnt)
        ' 月極のみは決算日に 1 か月分請求済みなので 0 円、決算伝票は月末の締日で赤伝
        Assert.Equal({"20240515 0 60000", "20240515 0 5000", "20240531 0 0 前回ご請求済み", "20240531 0 -5000 決算時請求分"}, Lines(C_TOK))
    End Sub

    <Fact>
    Public Sub AutoKeizokuProc_SwitchOverContinued_DeductsDayAmountBilledLastMonth()
        Const C_TOK As String = "FK23KRK"
        NewToksk(C_TOK, 990221)
        ' The shipment starts 4/25 and switches after 10 days, with a day price of 1,500 and a
        ' month price of 30,000. It uses the product whose guarantee type is 1.
        AddSyukka(C_TOK, 990221, "F51", "20240425", 30000D, "", "FK23HOS", 1500D, 10)      ' 切替 10 日、日額 1,500、月額 30,000
        ' Order lines of kind 1 (2 × 2,000) and kind 2 (2 × 100) sit beside the rental line in the
        ' same order line.
        Run("INSERT INTO D07_JYU_BD (KAISYA_CD, JDATA_NO, JMEI_SEQ, GYO_SYU_FL, LINE_NO, DENKU_CD, SUR, TANKA) VALUES ('001', 990221, 1, 1, 1, '510', 2, 2000), ('001', 990221, 1, 2, 1, '510', 2, 100)")
        Dim w_Msg As String = "", w_Cnt As Integer
        ' April must be closed first, because the May run subtracts what April billed: 4/25 to
        ' 4/30 is 6 days, below the 10-day switch, so 6 × 2 × 1,500 = 18,000.
        Assert.True(Keizoku(C_TOK, "20240430", w_Cnt, w_Msg) = FK01.RTN_OK, w_Msg)
        Assert.True(Keizoku(C_TOK, "20240531", w_Cnt, w_Msg) = FK01.RTN_OK, w_Msg)
        ' 4 月：6 日 × 2 × 1,500、基本料 2 × 2,000、保証 6 日 × 2 × 100
        ' 5 月：応当日 5/24 まで 1 か月 + 7 日割（2 × 30,000 + 2 × 7 × 1,000）- 前月分 18,000、保証 31 日 × 2 × 100
        Assert.Equal({"20240430 0 18000", "20240430 1 4000", "20240430 2 1200", "20240531 0 56000 前回請求済み差引", "20240531 2 6200 前回請求済み差引"}, Lines(C_TOK))
    End Sub

    ''' <summary>他端末（別接続）が受注 PI_JNo の行を PI_Sql で押さえたまま継続処理を走らせ、
    ''' 継続処理がその行のロック待ちになったら PI_Act を実行してから他端末を確定する</summary>
    Private Shared Function KeizokuWhileLocked(PI_Tok As String, PI_JNo As Integer, PI_Sql As String, PI_Act As Action, ByRef PO_Msg As String) As Integer
        ' Two extra connections are used. w_Cn plays the other terminal holding the lock, and
        ' w_Mon watches for the billing run to start waiting on it.
        Using w_Cn As New Com01(), w_Mon As New Com01()
            Assert.Equal(0, w_Cn.BeginTrans())
            Assert.Equal(Com01Def.Com01Err.Ok, w_Cn.RunSql(PI_Sql, {PI_JNo}))
            Dim w_Th As New Threading.Thread(
                Sub()
                    ' The check polls every 10 ms, up to 300 times, for a session waiting on a
                    ' lock whose query text contains the order number. It carries on anyway once
                    ' the loop ends.
                    For w_Try As Integer = 1 To 300
                        Threading.Thread.Sleep(10)
                        If w_Mon.ExecuteAdapter("SELECT 1 FROM pg_stat_activity WHERE wait_event_type = 'Lock' AND query LIKE @p0", New DataSet, "", {"%" & PI_JNo & "%"}) = Com01Def.Com01Err.Ok Then Exit For
                    Next
                    PI_Act()
                    ' Committing releases the lock so the blocked billing run can go on and
                    ' return.
                    w_Cn.Commit()
                End Sub)
            w_Th.Start()
            Dim w_Cnt As Integer
            ' The billing run happens on the test thread and blocks here while the other
            ' connection holds the row.
            KeizokuWhileLocked = Keizoku(PI_Tok, "20240531", w_Cnt, PO_Msg)
            ' Joining before the Using block ends keeps both connections alive until the helper
            ' thread has committed.
            w_Th.Join()
        End Using
    End Function

    <Fact>
    Public Sub AutoKeizokuProc_CancelOrOrderChangedElsewhere_LeavesNothing()
        Const C_TOK As String = "FK23CAN"
        NewToksk(C_TOK, 990231)
        AddSyukka(C_TOK, 990231, "F23", "20240410", 1000D)
        Dim w_Msg As String = ""
        ' 受注のロック待ちの間に中止を押す：受注の更新も巻き戻して何も残さない
        Assert.Equal(FK01.RTN_CANCEL, KeizokuWhileLocked(C_TOK, 990231, "SELECT CNTER FROM D06_JYU_HD WITH (UPDLOCK) WHERE KAISYA_CD = '001' AND JDATA_NO = @p0",
            Sub()
                ' The dialog is opened by the blocked billing run. Its first button is clicked
                ' through BeginInvoke so the click runs on that form's own thread.
                Dim w_Frm As Form = Application.OpenForms.OfType(Of FRM_COM09_001).First()
                w_Frm.BeginInvoke(New Action(Sub() w_Frm.Controls.OfType(Of Button).First().PerformClick()))
            End Sub, w_Msg))
        Assert.Equal("処理を中止しました。", w_Msg)
        Assert.Empty(Lines(C_TOK))
        ' The counter is still 0, so the order update made during the run was rolled back with
        ' everything else.
        Assert.Equal(0, CInt(Rows("SELECT CNTER FROM D06_JYU_HD WHERE KAISYA_CD = '001' AND JDATA_NO = 990231")(0)(0)))
        ' 読込後に他端末が受注を更新：ロック時にカウンター不一致
        Assert.Equal(FK01.RTN_NODATA, KeizokuWhileLocked(C_TOK, 990231, "UPDATE D06_JYU_HD SET CNTER = CNTER + 1 WHERE KAISYA_CD = '001' AND JDATA_NO = @p0", Sub() Return, w_Msg))
        Assert.Contains("他処理から更新", w_Msg)
        Assert.Empty(Lines(C_TOK))
    End Sub

    <Fact>
    Public Sub TudoClosing_DayCountsAndSwitchOver()
        Dim w_Tuki, w_Nissu As Decimal
        Dim w_Msg As String = ""
        ' 4/15-5/24 から休み 2 日分だけ終わりを戻す：4/15-5/22 = 1 か月 + 8 日
        Assert.Equal(0, FK23Uri.SetNissu_Hiwari_Tudo("20240415", "20240524", New List(Of String) From {"20240420", "20240501"}, w_Tuki, w_Nissu, w_Msg))
        Assert.Equal({1D, 8D}, {w_Tuki, w_Nissu})
        ' 切替 20 日・休み 4/5：4/15 までは日額 15 - 1 日、5/10 までなら応当日 5/1 まで 1 か月 + 5/2-5/10 の 9 日
        Dim w_Bd As New CLS_D11_Uri.gtypUriBd
        ' 4/1 to 4/15 is 15 days, below 20 + 1 off day, so the day price applies to 15 - 1 = 14
        ' days.
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Tudo("20240401", "20240415", "20240405", FKDef.genmHosyoSeiqFl.Nyu, 20, 0D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({0D, 14D, 1500D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA})
        ' 4/1 to 5/10 passes the 21-day threshold. The anniversary 4/30 plus the off day gives
        ' 5/1, so the result is one month plus 5/2 to 5/10, which is 9 days.
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Tudo("20240401", "20240510", "20240405", FKDef.genmHosyoSeiqFl.Nyu, 20, 0D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({1D, 9D, 30000D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA})
    End Sub

    <Fact>
    Public Sub UpdateUriStruct_RenumbersLinesAndSetsTudoCollectionAmount()
        NewToksk("FK23UPD", 990241)
        ' The collection master is shared like the other masters, so a repeat insert is ignored.
        Run("INSERT INTO M23_KAISYU (KAISYA_CD, KAISYU_CD, HAIBUN_HOU_FL, KAISYU_MON_1, KAISYU_DAY_1) VALUES ('001', 'F23K', 1, 0, 99) ON CONFLICT DO NOTHING")
        Dim w_Msg As String = ""
        Assert.Equal(0, FK23Uri.Initialize(Nothing, Nothing, w_Msg))
        Dim w_Hd = NewHd(FKDef.genmKngHsuFl.Down)
        w_Hd.SIME_TYPE = FKDef.genmSimeType.Tudo : w_Hd.M32_KAISYU_CD_TUDO = "F23K" : w_Hd.TAX_PROC_FL = FKDef.genmTaxProcFl.GyoSoto
        w_Hd.GENKAKE_FL = FKDef.genmGenKakeFl.Kake : w_Hd.KEIJO_FL = FKDef.genmKeijoFl.Sumi
        ' Lines are added with sequence 7 before 3 to show that line numbers follow list order,
        ' not the sequence.
        For Each w_Seq In {7, 3}
            Dim w_Bd = NewBd("510", FKDef.genmHinSyuBnr.Rent_Higime, 1D, 1000D)
            w_Bd.MEI_SEQ = w_Seq : w_Bd.KIN = 1000 : w_Bd.ZEIOFF = 1000 : w_Bd.ZEI = 100 : w_Bd.ZEIRIT = 10
            w_Hd.Bd.Add(w_Bd)
        Next
        Assert.True(FK23Uri.UpdateUriStruct(w_Hd, w_Msg) = 0, w_Msg)
        Assert.Equal({1, 2}, w_Hd.Bd.Select(Function(b) b.LINE_NO).ToArray())
        ' Two lines of 1,000 plus 100 tax each give a collection total of 2,200.
        Assert.Equal(2200D, w_Hd.GokeiKin_for_KaisyuYoteiData)
    End Sub

End Class
