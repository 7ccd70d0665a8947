' Com01：データベース接続と、SQL Server の代わり（stubs/SqlServerStandIn）が T-SQL を SQL Server と同じ結果で動かすこと
Public Class Com01Tests

    ''' <summary>
    ''' Runs each statement in order and fails at the first one whose RunSql result is not Ok, so
    ''' statements after a failing setup step never run.
    ''' </summary>
    Private Shared Sub Run(cn As Com01, ParamArray sqls() As String)
        For Each s As String In sqls
            Assert.Equal(Com01Def.Com01Err.Ok, cn.RunSql(s))
        Next
    End Sub

    ''' <summary>
    ''' Asserts Ok, and an empty result comes back as Inv (see the last test), so this helper only
    ''' suits queries that are expected to find rows. An empty table name is passed, and the rows
    ''' are read from the first table of the DataSet that ExecuteAdapter fills.
    ''' </summary>
    Private Shared Function Rows(cn As Com01, sql As String, Optional prms() As Object = Nothing) As DataRowCollection
        Dim ds As DataSet = Nothing
        Assert.Equal(Com01Def.Com01Err.Ok, cn.ExecuteAdapter(sql, ds, "", prms))
        Return ds.Tables(0).Rows
    End Function

    <Fact>
    Public Sub TopInDerivedTable_PicksTheLatestLine()
        Using cn As New Com01()
            ' The three d32 rows go in with prices 100, 300 and 200, and the 300 row has the
            ' latest DEN_YMD. Insertion order alone would give 100 first, so 300 comes out only if
            ' the ORDER BY inside the derived table decides which row TOP 1 keeps.
            Run(cn, "CREATE TEMP TABLE m52(HIN_CD char(10), KAISYA_CD char(3))",
                "CREATE TEMP TABLE d32(HIN_CD char(10), DEN_YMD char(8), TANKA_ZEIOFF decimal(12,2))",
                "INSERT INTO m52 VALUES ('H1', '001')",
                "INSERT INTO d32 VALUES ('H1', '20240101', 100), ('H1', '20240301', 300), ('H1', '20240201', 200)")
            ' FK08 の形：ORDER BY 付きの TOP 1 を LEFT JOIN する
            Dim r = Rows(cn, "SELECT M52.HIN_CD, ISNULL(LST_T.TANKA_ZEIOFF,0) AS TANKA_ZEIOFF FROM m52 AS M52 LEFT JOIN (" & Environment.NewLine &
                             "SELECT TOP 1 '001' AS KAISYA_CD, 'H1' AS HIN_CD, SB.TANKA_ZEIOFF FROM d32 AS SB WHERE SB.HIN_CD = 'H1'" & Environment.NewLine &
                             "ORDER BY SB.DEN_YMD DESC ) AS LST_T ON LST_T.HIN_CD = M52.HIN_CD AND LST_T.KAISYA_CD = M52.KAISYA_CD")
            Assert.Equal(300D, CDec(r(0)("TANKA_ZEIOFF")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdLock_SecondConnectionGetsLockErrAfterAShortWait()
        Using cn1 As New Com01(), cn2 As New Com01()
            ' The table is a real table, not TEMP, so the second connection can see it. IF NOT
            ' EXISTS plus DELETE lets a rerun start from the single row ('001', 7, 3) even if an
            ' earlier run never reached the DROP.
            Run(cn1, "CREATE TABLE IF NOT EXISTS tc01_lock(KAISYA_CD char(3), JDATA_NO int, CNTER int, PRIMARY KEY (KAISYA_CD, JDATA_NO))",
                "DELETE FROM tc01_lock", "INSERT INTO tc01_lock VALUES ('001', 7, 3)")
            Try
                Dim sql As String = "SELECT CNTER FROM tc01_lock WITH (UPDLOCK) WHERE JDATA_NO = 7 AND KAISYA_CD = '001' "
                ' BeginTrans gives 0 when it succeeds. The UPDLOCK taken by the next select lasts
                ' only because that select runs inside this open transaction.
                Assert.Equal(0, cn1.BeginTrans())
                Assert.Equal(3, Rows(cn1, sql)(0)("CNTER"))
                Dim sw = Diagnostics.Stopwatch.StartNew()
                ' cn2 runs the same locking select against the row cn1 holds. It gets LockErr
                ' after waiting, and the next assert requires that wait to last between 1 and 10
                ' seconds.
                Assert.Equal(Com01Def.Com01Err.LockErr, cn2.ExecuteAdapter(sql, New DataSet(), ""))
                Assert.InRange(sw.Elapsed.TotalSeconds, 1, 10)
                ' A select without UPDLOCK is not held up by cn1's lock and still reads the
                ' committed value 3.
                Assert.Equal(3, Rows(cn2, "SELECT CNTER FROM tc01_lock")(0)("CNTER"))   ' 読むだけなら待たない
                cn1.RollBack()
                ' The rollback ended cn1's transaction and its lock, so the same locking select
                ' from cn2 now succeeds.
                Assert.Equal(Com01Def.Com01Err.Ok, cn2.ExecuteAdapter(sql, New DataSet(), ""))
            Finally
                ' On the success path this is a second RollBack after the one above. It stays in
                ' Finally so a failed assert cannot leave the lock held before the DROP.
                cn1.RollBack()
                Run(cn1, "DROP TABLE tc01_lock")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ConvertIsNullSpaceAndPlus_GiveSqlServerText()
        Using cn As New Com01()
            ' The first row has SIME_YMD1 5, NULL flag and NULL date; the second has 25 and NULL
            ' TOKSK_NM2 and SIME_TIME. ORDER BY SIME_YMD1 puts the 5 row first.
            Run(cn, "CREATE TEMP TABLE m32(TOKSK_NM1 varchar(20), TOKSK_NM2 varchar(20), SIME_YMD1 int, HOSYO_SEIQ_FL int, ST_SEZN_YMD char(8), SIME_TIME timestamp)",
                "INSERT INTO m32 VALUES ('株式会社', 'ミテリオ', 5, NULL, NULL, '2024-03-05 07:08:09.123'), ('A', NULL, 25, 1, '20240131', NULL)")
            Dim r = Rows(cn, "SELECT CONVERT(VARCHAR, SIME_TIME, 121) AS SIME_TIME, TOKSK_NM1 + TOKSK_NM2 AS NM, " &
                             "IsNull(TOKSK_NM1,'') + ' ' + IsNull(TOKSK_NM2,'') AS NM2, ISNULL(HOSYO_SEIQ_FL, '') AS FL, " &
                             "ISNULL(ST_SEZN_YMD, SPACE(8)) AS ST, (CASE WHEN SIME_YMD1 < 10 THEN '0' + CAST(SIME_YMD1 AS CHAR(1)) " &
                             "ELSE CAST(SIME_YMD1 AS CHAR(2)) END) AS SimeDD FROM m32 ORDER BY SIME_YMD1")
            ' Style 121 gives the time as yyyy-mm-dd hh:mi:ss.mmm. ISNULL of a NULL int with ''
            ' yields 0, so FL is compared through CStr. SPACE(8) gives eight blanks, and 5 < 10
            ' builds '0' + '5' = "05".
            Assert.Equal({"2024-03-05 07:08:09.123", "株式会社ミテリオ", "株式会社 ミテリオ", "0", "        ", "05"},
                         {r(0)("SIME_TIME"), r(0)("NM"), r(0)("NM2"), CStr(r(0)("FL")), r(0)("ST"), r(0)("SimeDD")})
            ' Concatenating NULL with + gives NULL for NM and for the converted time. IsNull turns
            ' the missing name into '', so NM2 keeps the separator as "A ". 25 takes the ELSE
            ' branch and gives "25".
            Assert.Equal({DBNull.Value, DBNull.Value, "A ", 1, "20240131", "25"},
                         {r(1)("SIME_TIME"), r(1)("NM"), r(1)("NM2"), r(1)("FL"), r(1)("ST"), r(1)("SimeDD")})
        End Using
    End Sub

    <Fact>
    Public Sub ImplicitConversionsAndTrailingBlanks_MatchAsOnSqlServer()
        Using cn As New Com01()
            ' Text goes into numeric columns ('999999999', '12.50') and '01' into char(3). In the
            ' next query an unquoted 001 compares numerically and would also match '01'. Only
            ' KAISYA_CD = '001  ' (trailing blanks ignored) and DEN_NO <> '999999999' leave the
            ' single row with DEN_NO 5.
            Run(cn, "CREATE TEMP TABLE d11(KAISYA_CD char(3), DEN_NO int, TANKA decimal(12,2), KESSAN_SETL_YMD char(8))",
                "INSERT INTO d11 VALUES ('001', '999999999', '12.50', ''), ('001', 5, '1', '20240101'), ('01', 6, 0, '')")
            ' 引用なしの会社コード、引用付きの数値、空白で埋まった CHAR と ''、パラメーター（@p0 …）
            Assert.Equal(1, Rows(cn, "SELECT * FROM d11 WHERE KAISYA_CD = 001 AND DEN_NO <> '999999999' AND KAISYA_CD = '001  '").Count)
            ' Two rows have '' in the blank-padded char(8): DEN_NO 999999999 (12.50) and 6 (0).
            ' The text parameter "13" compares as a number, and both prices are below it, so the
            ' count is 2.
            Assert.Equal(2, Rows(cn, "SELECT * FROM d11 WHERE KESSAN_SETL_YMD = '' AND TANKA < @p0", {"13"}).Count)
            ' Parameters bind by position to @p0 and @p1. The integer 999999999 finds the row
            ' whose DEN_NO was inserted as text and returns its 12.50.
            Assert.Equal(12.5D, CDec(Rows(cn, "SELECT TANKA FROM d11 WHERE DEN_NO = @p0 AND KAISYA_CD = @p1", {999999999, "001"})(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFromJoin_UpdatesOnlyTheJoinedRowsOfTheTarget()
        Using cn As New Com01()
            ' Rows 1 and 3 of d08 have HEN_SUMI_FL 1 and row 2 has 0. d13 has two lines, both for
            ' row 1, with ODOMETER_END 10 and 20.
            Run(cn, "CREATE TEMP TABLE d08(KAISYA_CD char(3), SYUKKA_DATA_NO int, HEN_SUMI_FL int, HEN_SUMI_YMD char(8), ODOMETER_END int)",
                "CREATE TEMP TABLE d13(KAISYA_CD char(3), SYUKKA_DATA_NO int, HENK_YMD char(8), ODOMETER_END int)",
                "INSERT INTO d08 VALUES ('001', 1, 1, 'x', 0), ('001', 2, 0, 'x', 0), ('001', 3, 1, 'x', 0)",
                "INSERT INTO d13 VALUES ('001', 1, '20240105', 10), ('001', 1, '20240110', 20)")
            ' CLS_D11_Uri.10 の形：更新先が FROM の別名、LEFT JOIN、SET に修飾なしの列
            Dim n As Integer
            ' The LEFT JOIN keeps rows 2 and 3, which have no d13 match, so all three targets are
            ' updated. Row 1 gets the later HENK_YMD from MAX. Row 3 has flag 1 but no match, so
            ' ISNULL gives ''. Row 2 has flag 0 and also gets ''.
            Assert.Equal(Com01Def.Com01Err.Ok, cn.RunSql("UPDATE D08 SET HEN_SUMI_YMD = (CASE WHEN (HEN_SUMI_FL = 1) THEN ISNULL(D13.HENK_YMD,'') ELSE '' END) " &
                "FROM d08 AS D08 LEFT JOIN ( SELECT KAISYA_CD, SYUKKA_DATA_NO, MAX(HENK_YMD) AS HENK_YMD FROM d13 GROUP BY KAISYA_CD, SYUKKA_DATA_NO " &
                ") AS D13 ON D08.SYUKKA_DATA_NO = D13.SYUKKA_DATA_NO AND D08.KAISYA_CD = D13.KAISYA_CD WHERE D08.SYUKKA_DATA_NO IN (1, 2, 3) AND D08.KAISYA_CD = '001'", n))
            ' The optional second argument of RunSql receives the number of rows the statement
            ' changed.
            Assert.Equal(3, n)
            ' FK23Uri の形：更新先が表名、FROM でその表に別名、INNER JOIN
            Run(cn, "UPDATE d08 SET ODOMETER_END = X.ODO FROM d08 AS D08 INNER JOIN (SELECT SYUKKA_DATA_NO, SUM(ODOMETER_END) AS ODO FROM d13 " &
                "GROUP BY SYUKKA_DATA_NO) AS X ON D08.SYUKKA_DATA_NO = X.SYUKKA_DATA_NO")
            Dim r = Rows(cn, "SELECT HEN_SUMI_YMD, ODOMETER_END FROM d08 ORDER BY SYUKKA_DATA_NO")
            ' '' stored in char(8) reads back as eight blanks.
            Assert.Equal({"20240110", "        ", "        "}, {r(0)(0), r(1)(0), r(2)(0)})
            ' Only row 1 matches X in the INNER JOIN, so it alone gets 10 + 20 = 30; the other
            ' rows keep 0.
            Assert.Equal({30, 0, 0}, {r(0)(1), r(1)(1), r(2)(1)})
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateKey_GivesPrKeyErrAndTheTransactionGoesOn()
        Using cn As New Com01()
            Run(cn, "CREATE TEMP TABLE r13(DATA_NO int PRIMARY KEY, MNT_YMD timestamp)")
            Assert.Equal(0, cn.BeginTrans())
            ' GetSvrTime(False) returns the server time as text in the yyyy/MM/dd HH:mm:ss form
            ' that the parse below expects.
            Dim now As String = cn.GetSvrTime(False)
            Run(cn, "INSERT INTO r13 VALUES (1, '" & now & "')")
            ' A duplicate key comes back as PrKeyErr without ending the transaction. The insert of
            ' key 2 still works, and both rows commit.
            Assert.Equal(Com01Def.Com01Err.PrKeyErr, cn.RunSql("INSERT INTO r13 VALUES (1, '" & now & "')"))
            Run(cn, "INSERT INTO r13 VALUES (2, '" & now & "')")
            cn.Commit()
            Dim r = Rows(cn, "SELECT MNT_YMD FROM r13 ORDER BY DATA_NO")
            Assert.Equal(2, r.Count)
            ' The stored timestamp equals the inserted text to the second, and the next line
            ' requires it to lie within one minute of the local clock.
            Assert.Equal(Date.ParseExact(now, "yyyy/MM/dd HH:mm:ss", Nothing), r(1)(0))
            Assert.InRange((Date.Now - CDate(r(1)(0))).TotalMinutes, -1, 1)
        End Using
    End Sub

    <Fact>
    Public Sub RollBack_UndoesRunSql_AndAnEmptySelectGivesInvWithTheTable()
        Using cn As New Com01()
            Run(cn, "CREATE TEMP TABLE m32s(SEQSK_CD char(10), SEIQ_FL int)", "INSERT INTO m32s VALUES ('S1', 0)")
            Assert.Equal(0, cn.BeginTrans())
            Dim n As Integer
            Assert.Equal(Com01Def.Com01Err.Ok, cn.RunSql("UPDATE m32s SET SEIQ_FL = 1 WHERE SEQSK_CD = 'S1'", n))
            Assert.Equal(1, n)
            ' The rollback undoes the UPDATE, so no row has SEIQ_FL 1 any more.
            cn.RollBack()
            Dim ds As New DataSet()
            ' A select with no rows returns Inv, yet ds still gets a table under the given name
            ' with its columns.
            Assert.Equal(Com01Def.Com01Err.Inv, cn.ExecuteAdapter("SELECT SEQSK_CD FROM m32s WHERE SEIQ_FL = 1", ds, "Seqsk"))
            Assert.Equal(0, ds.Tables("Seqsk").Rows.Count)
            Assert.True(ds.Tables("Seqsk").Columns.Contains("SEQSK_CD"))
            ' An error that is neither a lock nor a key error comes back as a negative value.
            Assert.True(cn.RunSql("SELECT * FROM no_such_table") < 0)
        End Using
    End Sub

End Class
