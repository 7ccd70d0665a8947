' FK01：起動（ログイン・運用設定）、プログラムマスタの確認、利用者ごとの運用情報
Public Class FK01Tests

    ''' <summary>
    ''' Logs in as company 001, user 0001, terminal T01/PC01 and fails with FK01_Init's message if
    ''' it does not return 0.
    ''' </summary>
    Private Shared Sub Login()
        Dim w_Err As String = ""
        Assert.True(FK01.FK01_Init("DL18", {"001", "0001", "T01", "PC01"}, w_Err) = 0, w_Err)
    End Sub

    <Fact>
    Public Sub Init_SampleLogin_FillsGlobalsAndSettingsFromDatabase()
        Login()
        ' The four login arguments must land, in order, in the shared FK01 globals.
        Assert.Equal({"001", "0001", "T01", "PC01"}, {FK01.gstrKaiCd, FK01.gstrInpMan, FK01.gstrTanmatu, FK01.gstrTanmatuName})
        Assert.Equal("請求書発行", FK01.gstrPgNm)
        Assert.Equal("001", FK01.gstrInpJigyou)                       ' M29_TANTO.JIGYOU_CD
        Assert.EndsWith("DL18.ini", FK01.gstrMyPgIniFullPath)
        Assert.Equal(900, FK01.gunyTAX_LAST_LINE_NO)                   ' C11_UNYO
        Assert.Equal(FKDef.genmKnskInitJigyou.LoginJigyou, FK01.gunyKNSK_INIT_JIGYOU)
        Assert.Equal(4, FK01.gKetaTANKA_SYOSU_CALC)
    End Sub

    <Fact>
    Public Sub Init_UnknownUser_IsRefused()
        Dim w_Err As String = ""
        Try
            ' User 9999 is refused with -255 and a message saying the user is not registered.
            Assert.Equal(-255, FK01.FK01_Init("DL18", {"001", "9999", "T01", "PC01"}, w_Err))
            Assert.Contains("入力者が登録されていません", w_Err)
        Finally
            ' Logs in again so the FK01 shared state is valid for tests that follow this refused
            ' init.
            Login()
        End Try
    End Sub

    <Fact>
    Public Sub GetC12Program_RefusesUnknownAndDisabledProgram()
        Login()
        Dim w_Err As String = ""
        ' An unknown program returns 15. A registered program with SIYO_FL 0 returns -255 with a
        ' message saying it cannot be used.
        Assert.Equal(15, FK01.GetC12Program("ZZ99", w_Err))
        Assert.Contains("登録されていない", w_Err)
        FK01.gcnnMain.RunSql("INSERT INTO C12_PROGRAM (KAISYA_CD, PG_ID, PG_NM, SIYO_FL) VALUES ('001', 'ZZ98', '停止中', 0)")
        Try
            Assert.Equal(-255, FK01.GetC12Program("ZZ98", w_Err))
            Assert.Contains("使用できない", w_Err)
        Finally
            FK01.gcnnMain.RunSql("DELETE FROM C12_PROGRAM WHERE KAISYA_CD = '001' AND PG_ID = 'ZZ98'")
        End Try
    End Sub

    <Fact>
    Public Sub UnyoInfo_RoundTrip_UserValueBeforeCommonValue()
        Login()
        Dim w_Err As String = ""
        Dim w_Val As String = ""
        Try
            ' Before any write, the read returns 15. A common write with the first flag False
            ' reads back "0". A user write with True then reads back "1", so the user's value
            ' wins.
            Assert.Equal(15, FK01.FK01_GetUnyoInfoOne("TEST", "", "FLG", w_Val, w_Err, "", "", ""))
            Assert.Equal(0, FK01.FK01_WriteUnyoInfo("TEST", "", "FLG", "0", w_Err, False, True, "", "", "", ""))   ' 共通
            Assert.Equal(0, FK01.FK01_GetUnyoInfoOne("TEST", "", "FLG", w_Val, w_Err, "", "", ""))
            Assert.Equal("0", w_Val)
            Assert.Equal(0, FK01.FK01_WriteUnyoInfo("TEST", "", "FLG", "1", w_Err, True, True, "", "", "", ""))    ' 入力者
            FK01.FK01_GetUnyoInfoOne("TEST", "", "FLG", w_Val, w_Err, "", "", "")
            Assert.Equal("1", w_Val)
        Finally
            ' Removes every TEST row, both the common one and the user one.
            FK01.gcnnMain.RunSql("DELETE FROM C13_UNYO_INFO WHERE MODULE_NM = 'TEST'")
        End Try
    End Sub

End Class
