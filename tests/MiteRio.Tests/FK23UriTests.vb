' FK23Uri：継続売上の金額・日数計算（手計算の値と照合）
Public Class FK23UriTests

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

    Private Shared Function Kin(PI_Hd As CLS_D11_Uri.gtypUriHd, PI_Bd As CLS_D11_Uri.gtypUriBd) As Decimal
        Dim w_Msg As String = ""
        FK23Uri.AutoCalc_Kin(PI_Hd, PI_Bd, w_Msg)
        Assert.Equal("", w_Msg)
        Return PI_Bd.KIN
    End Function

    <Fact>
    Public Sub AutoCalc_Kin_ByRentalKind()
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
        Assert.Equal(2110D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))
        Assert.Equal(2111D, Kin(NewHd(FKDef.genmKngHsuFl.UpDown), w_Bd))
        ' 原価は得意先の端数区分によらず四捨五入
        w_Bd.GENTANKA = 100.5D
        FK23Uri.AutoCalc_Genka(NewHd(FKDef.genmKngHsuFl.Down), w_Bd, "")
        Assert.Equal(2111D, w_Bd.GENKA)
    End Sub

    <Fact>
    Public Sub ProRatedMonth_DayPriceRoundedFirstOrNot()
        ' 月単価 10,000、1 か月 + 10 日
        Dim w_Bd = NewBd("510", FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew, 1D, 10000D, 1D, 10D)
        Dim w_Save As Integer = FK01.gunyHIWARI_TNK_HSU_HOU
        Try
            FK01.gunyHIWARI_TNK_HSU_HOU = 0      ' 日割単価 333.33→333 を先に丸める：10,000 + 3,330
            Assert.Equal(13330D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))
            FK01.gunyHIWARI_TNK_HSU_HOU = 1      ' 金額で丸める：10,000 + 3,333.33 → 13,333
            Assert.Equal(13333D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))
        Finally
            FK01.gunyHIWARI_TNK_HSU_HOU = w_Save
        End Try
    End Sub

    <Fact>
    Public Sub SwitchOver_DayPriceUntilSwitchDaysPlusOffDays_ThenMonthPrice()
        Dim w_Bd As New CLS_D11_Uri.gtypUriBd
        Dim w_Msg As String = ""
        Const C_OFF As String = "20240405 20240406"
        ' 4/1 起算、切替 20 日、休み 2 日：4/21 まで 21 日 < 22 → 日額、日数 19
        w_Bd = NewBd("510", FKDef.genmHinSyuBnr.Rent_TukigimeKirikae, 1D, 0D)
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Syukka(0, C_OFF, "20240401", "20240421", FKDef.genmHosyoSeiqFl.Nyu, 20, 0D, 30000D, 1500D, w_Bd, w_Msg))
        Assert.Equal({0D, 19D, 1500D}, {w_Bd.TUKISU, w_Bd.NISSU, w_Bd.TANKA})
        Assert.Equal("20240422", w_Bd.KirikaeYmd_addOffYmd)  ' 4/20 + 休み 2 日
        Assert.Equal("20240502", w_Bd.OutouYmd_addOffYmd)    ' 4/30 + 休み 2 日
        w_Bd.KIKAN_FROM = "20240401" : w_Bd.KIKAN_TO = "20240421"
        Assert.Equal(28500D, Kin(NewHd(FKDef.genmKngHsuFl.Down), w_Bd))   ' 19 日 × 1,500
        ' 4/22 まで 22 日 → 月額 1 か月
        Assert.Equal(0, FK23Uri.SetNissuTanka_Kirikae_Syukka(0, C_OFF, "20240401", "20240422", FKDef.genmHosyoSeiqFl.Nyu, 20, 0D, 30000D, 1500D, w_Bd, w_Msg))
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
        FK23Uri.SetNissu_Hiwari_Tuki("20240415", "20240514", New List(Of String) From {"20240420"}, w_Tuki, w_Nissu, w_Msg)
        Assert.Equal({0D, 29D}, {w_Tuki, w_Nissu})
    End Sub

    <Fact>
    Public Sub Calc_PreSimeYmd_RegularCloseAndSettlement()
        Dim w_Pre As String = ""
        Dim w_Msg As String = ""
        Assert.Equal(0, FK23Uri.Calc_PreSimeYmd("20240520", "20", "", "", True, w_Pre, w_Msg))
        Assert.Equal("20240420", w_Pre)
        FK23Uri.Calc_PreSimeYmd("20240520", "05", "", "", True, w_Pre, w_Msg)
        Assert.Equal("20240505", w_Pre)                      ' 締日が今回日より前なら同月
        FK23Uri.Calc_PreSimeYmd("20240531", "99", "", "0515", False, w_Pre, w_Msg)
        Assert.Equal("20240430", w_Pre)                      ' 月末締め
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

End Class
