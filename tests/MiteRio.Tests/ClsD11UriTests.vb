' CLS_D11_Uri：売上伝票の読込・追加・変更・削除・ロック・返却・回収予定・消費税行（画面と同じく New CLS_D11_Uri(FK01.gcnnMain)）
' FK01 の大域変数（gcnnMain, gstrKaiCd …）を使うので、他のテストクラスと並行に走らせない
<CollectionDefinition("ClsD11Uri", DisableParallelization:=True)>
Public Class ClsD11UriCollection
End Class

<Collection("ClsD11Uri")>
Public Class ClsD11UriTests
    Implements IDisposable

    Private Const TOK As String = "T11TOK"
    Private m_Uri As CLS_D11_Uri
    ''' <summary>
    ''' Receive the error and warning texts from the class under test; assertions such as the lock
    ''' tests read m_Err after a refused call.
    ''' </summary>
    Private m_Err As String = "", m_Wrn As String = ""

    ''' <summary>
    ''' xUnit builds a new instance per test, so this runs before each one: it reuses the shared
    ''' connection, resets the global company, operator and input-date window, and sets the tax line
    ''' number 900 that later appears on generated tax lines.
    ''' </summary>
    Public Sub New()
        If FK01.gcnnMain Is Nothing Then FK01.gcnnMain = New Com01()
        FK01.gstrKaiCd = "001" : FK01.gstrInpMan = "0001" : FK01.gstrTanmatuName = "PC01"
        FK01.gunyINP_MIN_YMD = "" : FK01.gunyINP_MAX_YMD = "" : FK01.gunyRIREKI_KBN = FKDef.genmRirekiKbn.Yes
        FK01.gunyTAX_LAST_LINE_NO = 900 : FK01.gunyZEI_CD = "ZEI"
        For Each s In {"INSERT INTO M32_TOKSK (KAISYA_CD, TOKSK_CD, SEQSK_CD, TOKSK_RM, SIYO_KBN) VALUES ('001', @p0, @p0, 'T', 1)",
                       "INSERT INTO M33_GENBA (KAISYA_CD, TOKSK_CD, GENBA_CD, SIYO_KBN) VALUES ('001', @p0, 'G1', 1), ('001', @p0, 'G0', 0)",
                       "INSERT INTO M52_HIN (KAISYA_CD, HIN_CD, ZAIKO_YOUHI) VALUES ('001', 'T11HIN', 1)",
                       "INSERT INTO M62_HIN_SYU (KAISYA_CD, HIN_SYU_CD, HIN_SYU_BNR) VALUES ('001', 'T01', 0), ('001', 'T11', 111)",
                       "INSERT INTO C06_DENKU (KAISYA_CD, DENKU_CD, URIK_FUGO, SUR_FUGO, ZAIK_FUGO) VALUES ('001', '810', 0, 1, 1), ('001', 'B10', 0, 1, -1)",
                       "INSERT INTO D06_JYU_HD (KAISYA_CD, JDATA_NO) VALUES ('001', 9112)",
                       "INSERT INTO D07_JYU_BD (KAISYA_CD, JDATA_NO, JMEI_SEQ, GYO_SYU_FL, DENKU_CD, SUR) VALUES ('001', 9112, 1, 0, '410', 2.5)",
                       "INSERT INTO M23_KAISYU (KAISYA_CD, KAISYU_CD, HAIBUN_HOU_FL, HAIBUN_RITU, KAISYU_MON_1, KAISYU_DAY_1, KAISYU_MON_2, KAISYU_DAY_2) VALUES ('001', 'T11K', 2, 30, 1, 99, 2, 10)"}
            Run(s & " ON CONFLICT DO NOTHING", TOK)
        Next
        ' Clears the billing-confirmed date and the counter each time, because the lock test sets
        ' SEIQ_KAKUTEI_YMD and slip writes may change CNTER, and either would make later inserts
        ' fail.
        Run("UPDATE M32_TOKSK SET SEIQ_KAKUTEI_YMD = '', CNTER = 0 WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", TOK)
        ' The slip class is constructed inside DL18JobsTests.Drive, and the test requires the
        ' collection it returns to be empty.
        Assert.Empty(DL18JobsTests.Drive(Sub() m_Uri = New CLS_D11_Uri(FK01.gcnnMain)))     ' 売上の伝区・品種は起動データにある
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Rolls back first, so a transaction left open by a failing test releases its row locks
        ' before the cleanup deletes run on the same connection.
        FK01.gcnnMain.RollBack()
        Dim nos = "(SELECT DATA_NO FROM DR11_URI_HD_LOG WHERE TOKSK_CD = @p0 UNION SELECT DATA_NO FROM D11_URI_HD WHERE TOKSK_CD = @p0)"
        ' Detail, log and stock rows are deleted before DR11_URI_HD_LOG and D11_URI_HD, because
        ' the data-number subquery reads those two tables; the log side still finds slips already
        ' removed from D11_URI_HD.
        For Each w In {"D12_URI_BD WHERE DATA_NO IN " & nos, "DR12_URI_BD_LOG WHERE DATA_NO IN " & nos, "R31_SOUKO_HIN WHERE DATA_NO IN " & nos,
                       "D08_JYU_SYUKKA WHERE (TOKSK_CD = @p0 OR URI_DATA_NO IN " & nos & ")", "DR11_URI_HD_LOG WHERE TOKSK_CD = @p0",
                       "D11_URI_HD WHERE TOKSK_CD = @p0", "R11_URINYUKN WHERE SEQSK_CD = @p0", "R12_SEIQ WHERE SEQSK_CD = @p0",
                       "R13_KAISYU_YOTEI WHERE SEQSK_CD = @p0", "D13_URI_HENKYAK WHERE HENK_DATA_NO = 911", "R31_SOUKO_HIN WHERE DATA_NO = 911", "M57_TANPIN WHERE HIN_CD = 'T11HIN'"}
            ' Every fragment ends in a WHERE condition, so appending the company filter limits
            ' each delete to company 001; TOK is passed even to fragments that have no @p0.
            Run("DELETE FROM " & w & " AND KAISYA_CD = '001'", TOK)
        Next
    End Sub

    Private Shared Sub Run(sql As String, ParamArray prms() As Object)
        ' Asserting Ok makes a failing setup or cleanup statement stop the test at once rather
        ' than leaving it to fail later on missing rows.
        Assert.Equal(Com01Def.Com01Err.Ok, FK01.gcnnMain.RunSql(sql, prms))
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as Decimal, or 0 when there is no row or the value
    ''' is NULL, so SUM over no rows and COUNT(*) both compare as 0D.
    ''' </summary>
    Private Shared Function Num(sql As String, ParamArray prms() As Object) As Decimal
        Dim ds As DataSet = Nothing
        Assert.True(FK01.gcnnMain.ExecuteAdapter(sql, ds, "", prms) >= 0)
        Return If(ds.Tables(0).Rows.Count = 0 OrElse IsDBNull(ds.Tables(0).Rows(0)(0)), 0D, CDec(ds.Tables(0).Rows(0)(0)))
    End Function

    Private Shared Function Mnt() As String
        ' The 5 ms pause makes two calls in a row give different millisecond stamps.
        Threading.Thread.Sleep(5)
        Return Now.ToString("yyyy/MM/dd HH:mm:ss.fff")
    End Function

    ''' <summary>
    ''' Builds an Add header for company 001 with slip date 20250115 and closing date 20250199, and
    ''' appends the given lines in argument order.
    ''' </summary>
    Private Shared Function Hd(ParamArray bd() As CLS_D11_Uri.gtypUriBd) As CLS_D11_Uri.gtypUriHd
        Dim h As New CLS_D11_Uri.gtypUriHd
        h.Initialize()
        h.KAISYA_CD = "001" : h.DEN_YMD = "20250115" : h.SIME_YMD = "20250199" : h.KEIJO_FL = FKDef.genmKeijoFl.Sumi
        h.SEQSK_CD = TOK : h.TOKSK_CD = TOK : h.JIGYOU_CD = "001" : h.INPMAN = "0001" : h.KousinSiji = CLS_D11_Uri.enmKouSiji.Add
        h.Bd.AddRange(bd)
        Return h
    End Function

    Private Shared Function Bd(seq As Integer, sur As Decimal, tanka As Decimal, Optional hinSyu As String = "T01") As CLS_D11_Uri.gtypUriBd
        Dim b As New CLS_D11_Uri.gtypUriBd
        b.Initialize()
        b.KousinSiji = CLS_D11_Uri.enmKouSiji.Add : b.MEI_SEQ = seq : b.LINE_NO = seq : b.DENKU_CD = "510" : b.HIN_CD = "T11HIN"
        b.HIN_SYU_CD = hinSyu : b.SOUKO_CD = "S1" : b.KAZEI_CD = "01" : b.ZEIRIT = 10
        ' Amounts follow the arguments at a 10% rate: Bd(1, 2, 1000) gives KIN 2000 and ZEI 200,
        ' and Bd(1, 1, 1005) gives KIN 1005 and ZEI Floor(100.5) = 100.
        b.SUR = sur : b.TANKA = tanka : b.KIN = sur * tanka : b.ZEIOFF = b.KIN : b.ZEI = Decimal.Floor(b.KIN / 10D)
        Return b
    End Function

    ''' <summary>
    ''' Requires the insert to succeed, then rereads the slip by the DATA_NO the insert set on h, so
    ''' callers check what was stored rather than what they built.
    ''' </summary>
    Private Function Insert(h As CLS_D11_Uri.gtypUriHd) As CLS_D11_Uri.gtypUriHd
        Assert.Equal(0, m_Uri.InsertOneDenpyo(h, Mnt(), True, m_Err, m_Wrn))
        Dim r As CLS_D11_Uri.gtypUriHd
        Assert.Equal(0, m_Uri.GetOneDenpyo(h.DATA_NO, r, m_Err))
        Return r
    End Function

    <Fact>
    Public Sub InsertAndRead_NormalSaleWritesLedgersStockAndLog()
        Dim r = Insert(Hd(Bd(1, 2, 1000), Bd(2, 1, 500)))
        Assert.True(r.DATA_NO > 0 AndAlso r.DEN_NO > 0)
        Assert.Equal({1, 2}, r.Bd.Select(Function(b) b.MEI_SEQ).ToArray())
        ' 2 × 1000 + 1 × 500 = 2500.
        Assert.Equal(2500D, r.TOTAL_KIN)
        For Each t In {"R11_URINYUKN", "R12_SEIQ"}     ' 月締の伝票は請求にも載る
            Assert.Equal(2500D, Num("SELECT SUM(ZEIOFF) FROM " & t & " WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
        Next
        ' The two lines ship 2 + 1 = 3 units, recorded as a single outgoing total of −3 under
        ' DEN_BNR_CD '5'.
        Assert.Equal(-3D, Num("SELECT SUM(SUR) FROM R31_SOUKO_HIN WHERE KAISYA_CD = '001' AND DATA_NO = @p0 AND DEN_BNR_CD = '5'", r.DATA_NO))
        Assert.Equal(1D, Num("SELECT COUNT(*) FROM DR11_URI_HD_LOG WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
        ' Data number −1 matches no slip, and the read reports that with 15.
        Assert.Equal(15, m_Uri.GetOneDenpyo(-1, r, m_Err))
        For Each f In {0, 1}                              ' 納品書印刷する品目の売上明細があるか
            Run("UPDATE M52_HIN SET NOUHIN_PRIN_FL = @p0 WHERE KAISYA_CD = '001' AND HIN_CD = 'T11HIN'", f)
            ' With NOUHIN_PRIN_FL 0 no line needs a delivery note and the seek returns 15; with 1
            ' it finds a line and returns 0, hence 15 − 15 × f.
            Assert.Equal(15 - 15 * f, m_Uri.Seek_D12_URI_BD_for_KasiwatasiSokuden(r.DATA_NO, m_Err))
        Next
        Dim lst As New List(Of CLS_D11_Uri.gtypUriHd)
        m_Uri.m_Joken.Initialize() : m_Uri.m_Joken.TokskCd_Fr = TOK : m_Uri.m_Joken.TokskCd_To = TOK
        Assert.Equal(0, m_Uri.GetDenpyoLst(lst, m_Err, True))
        Assert.Equal(0, lst.Single().Bd.Count)           ' ヘッダのみ
    End Sub

    <Fact>
    Public Sub Update_ChangesAddsDeletesLines_AndStaleCnterConflicts()
        Dim r = Insert(Hd(Bd(1, 2, 1000), Bd(2, 1, 500)))
        ' Keeps a copy carrying the counter read right after the insert; after the update the
        ' counter is 1, so this copy later conflicts.
        Dim stale = r.Clone()
        ' Each line is changed through a local variable and then stored back into the list, so the
        ' change reaches r.
        Dim b = r.Bd(0) : b.SUR = 5 : b.KIN = 5000 : b.ZEIOFF = 5000 : b.KousinSiji = CLS_D11_Uri.enmKouSiji.Upd : r.Bd(0) = b
        b = r.Bd(1) : b.KousinSiji = CLS_D11_Uri.enmKouSiji.Del : r.Bd(1) = b
        r.Bd.Add(Bd(3, 1, 100))
        Assert.Equal(0, m_Uri.UpdateOneDenpyo(r, Mnt(), True, m_Err))
        Assert.Equal(0, m_Uri.GetOneDenpyo(r.DATA_NO, r, m_Err))
        Assert.Equal({1, 3}, r.Bd.Select(Function(x) x.MEI_SEQ).ToArray())
        Assert.Equal({1, 5100D, -6D}, {r.CNTER, Num("SELECT SUM(ZEIOFF) FROM R12_SEIQ WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO),
                                       Num("SELECT SUM(SUR) FROM R31_SOUKO_HIN WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO)})
        ' The stale copy still holds counter 0, so the update is refused with −100 and nothing is
        ' written.
        Assert.Equal(-100, m_Uri.UpdateOneDenpyo(stale, Mnt(), True, m_Err))
    End Sub

    <Fact>
    Public Sub Delete_RemovesSlipAndLedgers_ThenVanishedRowIsNotFound()
        ' 単品 K1 は倉庫 S1 に入庫済み：売上で出庫中になり、削除で S1 に戻る
        Run("INSERT INTO M57_TANPIN (KAISYA_CD, HIN_CD, KIKAKU, SOUKO_NOW_CD) VALUES ('001', 'T11HIN', 'K1', 'S1') ON CONFLICT DO NOTHING")
        ' An earlier stock row with data number 911 places unit K1 in S1; the delete must find it
        ' to restore the unit's location.
        Run("INSERT INTO R31_SOUKO_HIN (KAISYA_CD, SOUKO_CD, HIN_CD, DEN_BNR_CD, DATA_NO, KANRI_NO, SUR, MNT_YMD) VALUES ('001', 'S1', 'T11HIN', 'X', 911, 'K1', 1, '2020/01/01')")
        Dim b = Bd(1, 1, 1000) : b.KIKAKU = "K1"
        Dim r = Insert(Hd(b))
        Dim tanpin = "SELECT COUNT(*) FROM M57_TANPIN WHERE KAISYA_CD = '001' AND HIN_CD = 'T11HIN' AND SOUKO_NOW_CD = @p0 AND LAST_DATA_NO = @p1"
        ' After the sale, K1 has an empty current warehouse and points to the sale's data number.
        Assert.Equal(1D, Num(tanpin, "", r.DATA_NO))
        Assert.Equal(0, m_Uri.DeleteOneDenpyo(r, Mnt(), True, m_Err))
        ' Deleting the sale moves the unit back to S1 and restores the data number 911 taken from
        ' the earlier stock row.
        Assert.Equal(1D, Num(tanpin, "S1", 911))
        For Each t In {"D11_URI_HD", "D12_URI_BD", "R11_URINYUKN", "R12_SEIQ", "R31_SOUKO_HIN"}
            Assert.Equal(0D, Num("SELECT COUNT(*) FROM " & t & " WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
        Next
        Assert.Equal(1D, Num("SELECT COUNT(*) FROM DR11_URI_HD_LOG WHERE KAISYA_CD = '001' AND DATA_NO = @p0 AND LOG_FL = '2'", r.DATA_NO))
        ' The slip is already gone, so a second delete returns −150.
        Assert.Equal(-150, m_Uri.DeleteOneDenpyo(r, Mnt(), True, m_Err))
    End Sub

    <Fact>
    Public Sub Locks_BillingConfirmedAndLockHeldElsewhereAreRefused()
        Dim r = Insert(Hd(Bd(1, 1, 100)))
        ' Billing is now confirmed up to the header's own closing date 20250199, so the customer
        ' lock returns −200 and a new insert for that period is refused with −255.
        Run("UPDATE M32_TOKSK SET SEIQ_KAKUTEI_YMD = '20250199' WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", TOK)
        Assert.Equal(-200, m_Uri.Lock_M32_TOKSK("001", TOK, False, FKDef.genmSimeType.Tuki, m_Err, -1, "20250199"))
        Assert.Equal(-255, m_Uri.InsertOneDenpyo(Hd(Bd(1, 1, 100)), Mnt(), True, m_Err, m_Wrn))
        Run("UPDATE M32_TOKSK SET SEIQ_KAKUTEI_YMD = '' WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", TOK)
        Using cn2 As New Com01()
            cn2.BeginTrans()
            ' A second connection takes an update lock on the header row inside its own open
            ' transaction and holds it until the rollback below.
            cn2.ExecuteAdapter("SELECT CNTER FROM D11_URI_HD WITH (UPDLOCK) WHERE KAISYA_CD = '001' AND DATA_NO = @p0", New DataSet(), "", {r.DATA_NO})
            ' Counter 0 matches the fresh slip, so the −255 comes from the row lock held by cn2,
            ' not from a counter conflict.
            Assert.Equal(-255, m_Uri.Lock_D11_URI_HD("001", r.DATA_NO, m_Err, 0))
            Assert.Contains("他の処理", m_Err)
            cn2.RollBack()
        End Using
    End Sub

    <Fact>
    Public Sub Insert_DateOutsideWindowOrFailingSiteLeavesNoRow()
        FK01.gunyINP_MIN_YMD = "20250201"
        ' The slip date 20250115 is before the minimum input date 20250201, so the insert is
        ' refused.
        Assert.Equal(-255, m_Uri.InsertOneDenpyo(Hd(Bd(1, 1, 100)), Mnt(), True, m_Err, m_Wrn))
        FK01.gunyINP_MIN_YMD = ""
        Dim h = Hd(Bd(1, 1, 100)) : h.GENBA_CD = "G0"      ' 使用していない現場：全て書いた後に失敗して巻き戻す
        Assert.Equal(-255, m_Uri.InsertOneDenpyo(h, Mnt(), True, m_Err, m_Wrn))
        Assert.True(h.DATA_NO > 0)                        ' 採番済みでも行は残らない
        For Each t In {"D11_URI_HD", "D12_URI_BD", "R11_URINYUKN", "R31_SOUKO_HIN"}
            Assert.Equal(0D, Num("SELECT COUNT(*) FROM " & t & " WHERE KAISYA_CD = '001' AND DATA_NO = @p0", h.DATA_NO))
        Next
    End Sub

    <Fact>
    Public Sub Rental_BaseAndGuaranteeSubLinesAreWrittenAndReadBack()
        ' The main rental line carries no amount; the base sub-line (3000) and guarantee sub-line
        ' (300) carry it, so the slip totals 3300.
        Dim b = Bd(1, 1, 0, "T11") : b.RENTAL_FL = 1 : b.KIN = 0 : b.ZEIOFF = 0
        b.KihonLine.KousinSiji = CLS_D11_Uri.enmKouSiji.Add : b.KihonLine.KAZEI_CD = "01" : b.KihonLine.ZEIRIT = 10 : b.KihonLine.KIN = 3000 : b.KihonLine.ZEIOFF = 3000
        b.HosyoLine.KousinSiji = CLS_D11_Uri.enmKouSiji.Add : b.HosyoLine.KAZEI_CD = "01" : b.HosyoLine.ZEIRIT = 10 : b.HosyoLine.KIN = 300 : b.HosyoLine.ZEIOFF = 300
        Dim r = Insert(Hd(b))
        ' Main, base and guarantee lines are stored as rows of three different GYO_SYU_FL kinds
        ' under the same slip.
        Assert.Equal(3D, Num("SELECT COUNT(DISTINCT GYO_SYU_FL) FROM D12_URI_BD WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
        Assert.Equal({3000D, 300D, 3300D}, {r.Bd(0).KihonLine.KIN, r.Bd(0).HosyoLine.KIN, r.TOTAL_KIN})
        Assert.Equal(3300D, Num("SELECT SUM(ZEIOFF) FROM R11_URINYUKN WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
        Assert.Equal(0D, Num("SELECT COUNT(*) FROM R31_SOUKO_HIN WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))   ' レンタルは在庫を動かさない
    End Sub

    <Fact>
    Public Sub LumpTaxSlip_InsertUpdateDelete()
        ' Lump-tax line using denku 991 with zero quantity and price and a tax amount of 500; the
        ' preset DEN_NO is kept, as the read-back shows.
        Dim b = Bd(1, 0, 0) : b.DENKU_CD = "991" : b.IKKATUZEI = 500
        Dim h = Hd(b) : h.DEN_NO = 999999999
        Assert.Equal(-255, m_Uri.InsertOneDenpyo(h, Mnt(), True, m_Err, m_Wrn))     ' 通常の追加は一括税伝票を断る
        h.M32_CNTER = 9                                    ' 得意先ロック不要（呼出し側で済み）ならカウンタも見ない
        Assert.Equal(0, m_Uri.InsertOneDenpyo_IkkatuZei(h, Mnt(), True, m_Err, m_Wrn, False))
        Dim r As CLS_D11_Uri.gtypUriHd
        Assert.Equal(0, m_Uri.GetOneDenpyo(h.DATA_NO, r, m_Err))
        Assert.Equal(999999999, r.DEN_NO)
        b = r.Bd(0) : b.IKKATUZEI = 600 : r.Bd(0) = b
        Assert.Equal(0, m_Uri.UpdateOneDenpyo_IkkatuZei(r, Mnt(), True, m_Err))
        ' The changed lump tax of 600 replaces 500 in both the sales ledger and the billing
        ' ledger.
        Assert.Equal({600D, 600D}, {"R11_URINYUKN", "R12_SEIQ"}.Select(Function(t) Num("SELECT SUM(IKKATUZEI) FROM " & t & " WHERE KAISYA_CD = '001' AND DATA_NO = @p0 AND DENKU_CD = '991'", r.DATA_NO)).ToArray())
        ' The update raised the stored counter to 1, so the delete needs that value to pass its
        ' counter check.
        r.CNTER = 1
        Assert.Equal(0, m_Uri.DeleteOneDenpyo_IkkatuZei(r, Mnt(), True, m_Err))
        Assert.Equal(0D, Num("SELECT COUNT(*) FROM R11_URINYUKN WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
    End Sub

    <Fact>
    Public Sub Settlement_InsertAndDeleteInsideTheCallersTransaction()
        Dim h = Hd(Bd(1, 1, 700)) : h.KESSAN_SETL_YMD = "20250331"
        ' The caller opens the transaction; the settlement insert and delete both run inside it,
        ' and only the Commit makes the result final.
        Assert.Equal(0, FK01.gcnnMain.BeginTrans())
        Assert.Equal(0, m_Uri.InsertOneDenpyo_Kessan(h, Mnt(), m_Err, m_Wrn))
        ' The settlement slip reaches the sales ledger (700) but puts nothing into billing.
        Assert.Equal({700D, 0D}, {"R11_URINYUKN", "R12_SEIQ"}.Select(Function(t) Num("SELECT SUM(ZEIOFF) FROM " & t & " WHERE KAISYA_CD = '001' AND DATA_NO = @p0", h.DATA_NO)).ToArray())
        Assert.Equal(0, m_Uri.DeleteOneDenpyo_Kessan("001", h.DATA_NO, Mnt(), m_Err))
        FK01.gcnnMain.Commit()
        Assert.Equal(0D, Num("SELECT COUNT(*) FROM D11_URI_HD WHERE KAISYA_CD = '001' AND DATA_NO = @p0", h.DATA_NO))
    End Sub

    <Fact>
    Public Sub Return_MarksShipmentReturnedAndWritesStockHistory()
        Dim s As New CLS_D11_Uri.gtypJyuSyukka
        s.Initialize()
        s.KAISYA_CD = "001" : s.SYUKKA_DATA_NO = 911 : s.TOKSK_CD = TOK : s.SOUKO_CD = "S1" : s.HIN_CD = "T11HIN" : s.HIN_SYU_CD = "T11" : s.URI_SUR = 3 : s.START_YMD = "20250101"
        Assert.Equal(0, m_Uri.Insert_D08_JYU_SYUKKA(s, Mnt(), m_Err))
        Dim h As New CLS_D11_Uri.gtypUriHenkyak
        h.Initialize()
        h.KAISYA_CD = "001" : h.HENK_DATA_NO = 911 : h.SYUKKA_DATA_NO = 911 : h.HENK_YMD = "20250120" : h.END_YMD = "20250120" : h.HENK_SUR = 3 : h.SOUKO_CD = "S2"
        ' Return 911 takes all 3 shipped units back into S2 on 20250120, and the next call marks
        ' the shipment as returned from this return data.
        Assert.Equal(0, m_Uri.Insert_D13_URI_HENKYAK(h, Mnt(), m_Err))
        Assert.Equal(0, m_Uri.Update_D08_JYU_SYUKKA_Henkyaku("911", Mnt(), m_Err))
        Assert.Equal({1D, 3D, 20250120D}, {"HEN_SUMI_FL", "HEN_SUMI_SUR", "HEN_SUMI_YMD"}.Select(Function(c) Num("SELECT " & c & " FROM D08_JYU_SYUKKA WHERE KAISYA_CD = '001' AND SYUKKA_DATA_NO = 911")).ToArray())
        Assert.Equal(0, m_Uri.Insert_R31_SOUKO_HIN_Henkyak(h, Mnt(), m_Err))
        Assert.Equal(3D, Num("SELECT SUM(SUR) FROM R31_SOUKO_HIN WHERE KAISYA_CD = '001' AND DATA_NO = 911 AND DEN_BNR_CD = '8' AND SOUKO_CD = 'S2'"))
        ' The return row's counter is 0, so an expected counter of 5 gives −100 and 0 succeeds.
        Assert.Equal(-100, m_Uri.Lock_D13_URI_HENKYAKU("001", 911, m_Err, 5))
        Assert.Equal(0, m_Uri.Lock_D13_URI_HENKYAKU("001", 911, m_Err, 0))
        h.SOUKO_CD_Syukka = "S1"                           ' 帳簿上 S1 から出庫し S2 へ入庫、出荷分は S1 から出庫
        Assert.Equal(0, m_Uri.Insert_R31_SOUKO_HIN_Chobo(h, Mnt(), m_Err))
        Assert.Equal(0, m_Uri.Insert_R31_SOUKO_HIN_Rental("001", 911, Mnt(), m_Err))
        ' Each string closes the DENKU_CD literal and adds a warehouse filter: book entries move 3
        ' out of S1 (813) and into S2 (812), and the rental entry takes 3 out of S1 (B10).
        Assert.Equal({-3D, 3D, -3D}, {"813' AND SOUKO_CD = 'S1", "812' AND SOUKO_CD = 'S2", "B10' AND SOUKO_CD = 'S1"}.Select(Function(w) Num("SELECT SUM(SUR) FROM R31_SOUKO_HIN WHERE KAISYA_CD = '001' AND DATA_NO = 911 AND DENKU_CD = '" & w & "'")).ToArray())
        Assert.Equal(0, m_Uri.Delete_R31_SOUKO_HIN_Rental("001", 911, m_Err))
        Using cn2 As New Com01()                           ' 出荷履歴を他がロック中なら失敗（成功と報告しない）
            cn2.BeginTrans()
            cn2.ExecuteAdapter("SELECT CNTER FROM D08_JYU_SYUKKA WITH (UPDLOCK) WHERE KAISYA_CD = '001' AND SYUKKA_DATA_NO = 911", New DataSet(), "")
            Assert.Equal(-255, m_Uri.Update_D08_JYU_SYUKKA_Henkyaku("911", Mnt(), m_Err))
            cn2.ExecuteAdapter("SELECT CNTER FROM D13_URI_HENKYAK WITH (UPDLOCK) WHERE KAISYA_CD = '001' AND HENK_DATA_NO = 911", New DataSet(), "")
            Assert.Equal(-255, m_Uri.Lock_D13_URI_HENKYAKU("001", 911, m_Err))
            ' The message names the return data number after a full-width space.
            Assert.Equal("他の処理で処理中のため更新できません。" & vbNewLine & "(売上返却データ" & ChrW(12288) & "返却データNo[911])", m_Err)
            cn2.RollBack()
        End Using
        Assert.Equal(0, m_Uri.Delete_R31_SOUKO_HIN_Henkyak("001", 911, m_Err))
        Assert.Equal(0, m_Uri.Delete_D13_URI_HENKYAK("001", 911, m_Err))
        Assert.Equal(0D, Num("SELECT COUNT(*) FROM R31_SOUKO_HIN WHERE KAISYA_CD = '001' AND DATA_NO = 911"))
        ' After the return row is deleted, locking it finds nothing and returns −150.
        Assert.Equal(-150, m_Uri.Lock_D13_URI_HENKYAKU("001", 911, m_Err))
    End Sub

    <Fact>
    Public Sub TaxLinesAndCollectionSchedule()
        ' Two lines of 1005 give KIN 2010, with line taxes of 100 each from Bd.
        Dim h = Hd(Bd(1, 1, 1005), Bd(2, 1, 1005))
        Assert.Equal(0, m_Uri.SetBdList_DenpyoZei(FKDef.genmTaxProcFl.DenSoto, FKDef.genmTaxHsuFl.Down, FKDef.genmGenKakeFl.Kake, False, Nothing, h, Nothing, m_Err))
        Dim tax = h.Bd.Last()                              ' 2010 × 10% = 201、明細税 100 + 100 の端数 1 は 1 行目へ
        ' The tax line gets LINE_NO 900 from gunyTAX_LAST_LINE_NO set in the constructor.
        Assert.Equal({"961", "900", "201", "101"}, {tax.DENKU_CD, CStr(tax.LINE_NO), CStr(tax.IKKATUZEI), CStr(h.Bd(0).ZEI)})
        Assert.Equal(0, m_Uri.SetHd_KaisyuKin("T11K", h, m_Err))
        ' Collection code T11K works on goods plus tax: 2010 + 201 = 2211.
        Assert.Equal(2211D, h.GokeiKin_for_KaisyuYoteiData)
        Dim r = Insert(h)
        Assert.Equal(3, r.Bd.Count)                        ' 消費税行も明細行として書かれ読み戻される
        ' T11K splits 2211 with rate 30: the later date gets 663 (30% of 2211 is 663.3, truncated)
        ' and the earlier date gets the remaining 1548.
        Assert.Equal({1548D, 663D}, {"20250299", "20250310"}.Select(Function(y) Num("SELECT SUM(KAISYU_KIN) FROM R13_KAISYU_YOTEI WHERE KAISYA_CD = '001' AND DATA_NO = @p0 AND KAISYU_YMD = @p1", r.DATA_NO, y)).ToArray())
        ' The customer's collection schedule inside the given closing range is removed, including
        ' every row this slip wrote.
        Assert.Equal(0, m_Uri.Delete_R13_KAISYU_YOTEI_SIMEHANI("001", TOK, "20250131", "20241231", m_Err))
        Assert.Equal(0D, Num("SELECT COUNT(*) FROM R13_KAISYU_YOTEI WHERE KAISYA_CD = '001' AND DATA_NO = @p0", r.DATA_NO))
    End Sub

    <Fact>
    Public Sub WriteFromList_BatchIsOneTransaction()
        Dim lst As New List(Of CLS_D11_Uri.gtypUriHd) From {Hd(Bd(1, 1, 100)), Hd(Bd(1, 2, 200))}
        Assert.Equal(0, m_Uri.WriteFromList(lst, Mnt(), True, m_Err, m_Wrn))
        ' 1 × 100 + 2 × 200 = 500 across the two slips written in one call.
        Assert.Equal(500D, Num("SELECT SUM(TOTAL_KIN) FROM D11_URI_HD WHERE KAISYA_CD = '001' AND DATA_NO IN (@p0, @p1)", lst(0).DATA_NO, lst(1).DATA_NO))
        Dim bad = Hd(Bd(1, 1, 100)) : bad.GENBA_CD = "G0"  ' 2 伝票目（使用しない現場）で失敗すれば 1 伝票目の削除も戻る
        Dim d = lst(0) : d.KousinSiji = CLS_D11_Uri.enmKouSiji.Del
        ' The delete of the first slip runs before the second slip fails on the unused site G0;
        ' the whole call is rolled back, so both earlier slips remain.
        Assert.Equal(-255, m_Uri.WriteFromList(New List(Of CLS_D11_Uri.gtypUriHd) From {d, bad}, Mnt(), True, m_Err, m_Wrn))
        Assert.Equal(2D, Num("SELECT COUNT(*) FROM D11_URI_HD WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", TOK))
    End Sub

    <Fact>
    Public Sub DeleteIkkatuRental_DeletesEverySlipOfTheList()
        Dim lst As New List(Of CLS_D11_Uri.gtypUriHd)
        For i = 1 To 2
            Dim b = Bd(1, 1, 0, "T11") : b.RENTAL_FL = 1
            Dim h = Hd(b) : h.RENTAL_FL = 1 : h.KEIZOKU_FL = 1
            lst.Add(Insert(h))
        Next
        ' Only the first slip is tied to order 9112, and the order header's counter is checked
        ' when that order is locked and updated.
        Dim h0 = lst(0) : h0.JDATA_NO = 9112 : h0.JYU_NO = "9112"   ' 受注ヘッダは更新カウンタを確かめてロック・更新する
        Dim cnter = "SELECT CNTER FROM D06_JYU_HD WHERE KAISYA_CD = '001' AND JDATA_NO = 9112", c0 = Num(cnter)
        h0.CNTER_Jyu = CInt(c0) - 1
        ' A counter one below the stored value is refused with −100, and neither slip in the list
        ' is deleted.
        Assert.Equal(-100, m_Uri.DeleteOneDenpyo_IkkatuRental(h0, lst, Mnt(), True, m_Err))
        Assert.Equal(2D, Num("SELECT COUNT(*) FROM D11_URI_HD WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", TOK))
        h0.CNTER_Jyu = CInt(c0)
        Assert.Equal(0, m_Uri.DeleteOneDenpyo_IkkatuRental(h0, lst, Mnt(), True, m_Err))
        Assert.Equal(0D, Num("SELECT COUNT(*) FROM D11_URI_HD WHERE KAISYA_CD = '001' AND TOKSK_CD = @p0", TOK))
        ' The successful delete removed both slips and raised the order header's counter by one.
        Assert.Equal(c0 + 1, Num(cnter))
    End Sub

    <Fact>
    Public Sub OrderLines_ShippedTotalsAndFlagsFollowTheLinesOrder()
        For Each q In {1D, 1.5D, 1D}                       ' ヘッダは受注なし、明細が受注 9112-1（受注数 2.5）を出荷
            Dim b = Bd(1, q, 100) : b.JDATA_NO = 9112 : b.JYU_NO = "9112" : b.JMEI_SEQ = 1 : b.SYUKKA_FL = FKDef.genmSyukkaFl.All
            Assert.Equal(0, m_Uri.InsertOneDenpyo(Hd(b), Mnt(), True, m_Err, m_Wrn, True, False))
        Next
        Run("UPDATE D08_JYU_SYUKKA SET OFF_YMD = '20250110' WHERE KAISYA_CD = '001' AND JDATA_NO = 9112 AND URI_SUR = 1.5")  ' 休日の違う出荷があっても明細は 1 行
        Dim lst As New List(Of CLS_D11_Uri.gtypUriHd)
        m_Uri.m_Joken.Initialize() : m_Uri.m_Joken.TokskCd_Fr = TOK : m_Uri.m_Joken.TokskCd_To = TOK
        Assert.Equal(0, m_Uri.GetDenpyoLst(lst, m_Err))
        Assert.Equal(1, lst(0).Bd.Count)
        Assert.Equal({2D, 2.5D}, {CDec(lst(0).Bd(0).SyukkaCnt_Other), lst(0).Bd(0).SyukkaSur_Other})   ' 他伝票の出荷は 2 件 2.5
        Dim flg = "SELECT SYUKKA_FL FROM D07_JYU_BD WHERE KAISYA_CD = '001' AND JDATA_NO = 9112"
        ' Deleting the first slip (quantity 1) leaves 1.5 + 1 shipped, which still covers the 2.5
        ' ordered.
        Assert.Equal(0, m_Uri.DeleteOneDenpyo(lst(0), Mnt(), True, m_Err))
        Assert.Equal(CDec(FKDef.genmSyukkaFl.All), Num(flg))       ' 残り 1.5 + 1 = 2.5
        Dim r As CLS_D11_Uri.gtypUriHd
        Assert.Equal(0, m_Uri.GetOneDenpyo(lst(1).DATA_NO, r, m_Err))
        ' The second slip's only line is removed through an update, not a slip delete, and the
        ' order line's shipment flag is still recalculated.
        Dim d = r.Bd(0) : d.KousinSiji = CLS_D11_Uri.enmKouSiji.Del : r.Bd(0) = d
        Assert.Equal(0, m_Uri.UpdateOneDenpyo(r, Mnt(), True, m_Err))
        Assert.Equal(CDec(FKDef.genmSyukkaFl.Itibu), Num(flg))     ' 残り 1
    End Sub

End Class
