' WebReport 連携：アップロード（WebReport データベースへの記録と Azurite へのファイル）と、その拒否
Imports Microsoft.WindowsAzure.Storage

Public Class WebReportTests

    ''' <summary>
    ''' This returns the first column of the first row, so it expects a single-value query such as
    ''' COUNT(*).
    ''' </summary>
    Private Shared Function Count(sql As String, prms() As Object) As Integer
        Dim ds As DataSet = Nothing
        MDL_WebReport.gcnnWReport.ExecuteAdapter(sql, ds, "", prms)
        Return CInt(ds.Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Upload_PutsThePdfIntoTheContainerAndRecordsIt()
        Dim msg As String = ""
        FK01.gstrKaiCd = "001"
        ' A time-based data number keeps each run's records apart from earlier ones.
        Dim dataNo As String = "S" & DateTime.Now.ToString("HHmmssfff")
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "T0001__請求書発行__20241130__1100__見本.pdf")
        IO.File.WriteAllText(path, "%PDF-1.4 test")
        ' The connection opens before Try, so Finally disposes it even when an assertion fails.
        Assert.Equal(0, ConnectToWebReportDB(msg))
        Try
            ' Contract, storage and user lookups run before the upload, which relies on what they
            ' load.
            Assert.Equal(0, GetWRKeiyakuInfo(msg))
            Assert.Equal(0, GetWRAzureInfo(msg))
            Assert.Equal(0, GetWRUser("wruser01", msg))
            Assert.Equal(0, gcnnWReport.BeginTrans())
            Assert.Equal(0, ChoboRecordCheck("tk", "wruser01", "DL18", dataNo, "請求書発行", "0001", msg, 0))
            Assert.Equal(0, ChoboRecordCheck("tk", "wruser01", "DL18", dataNo, "請求書発行", "0001", msg, 0))   ' 既存なら登録しない
            Dim data As gtypWRUploadData = Nothing
            data.initialize()
            data.TKbn = "tk" : data.DataNo = dataNo : data.DenYmd = "20241130" : data.FilePath = path
            data.TorihikiskCd = "T0001" : data.PgId = "DL18" : data.PgNm = "請求書発行" : data.GokeiKin = 1100D : data.Inpman = "0001"
            ' The upload runs inside the open transaction and is committed only after it returns
            ' 0.
            Assert.Equal(0, WRUploadProcess(data, 0, "wruser01", msg, 0))
            gcnnWReport.Commit()

            Assert.Equal(1, Count("SELECT COUNT(*) FROM WR_CHOBO WHERE DATA_NO = @p0", {dataNo}))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM WR_UPLOAD WHERE DATA_NO = @p0 AND GOKEI_KIN = 1100 AND BLOB_NM = @p1",
                                  {dataNo, "wruser01/" & IO.Path.GetFileName(path)}))
            ' The blob is read back from the local development storage account to compare its
            ' content with the file written above.
            Dim blob = CloudStorageAccount.Parse("UseDevelopmentStorage=true").CreateCloudBlobClient() _
                           .GetContainerReference("wr-k000000001").GetBlockBlobReference("wruser01/" & IO.Path.GetFileName(path))
            Assert.Equal("%PDF-1.4 test", blob.DownloadText())
        Finally
            gcnnWReport.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Refusals_NoContractUnlinkedUserAndFailedUploadLeaveNothing()
        Dim msg As String = ""
        Assert.Equal(0, ConnectToWebReportDB(msg))
        Try
            FK01.gstrKaiCd = "999"
            ' Company 999 has no contract, so 15 comes back with a message.
            Assert.Equal(15, GetWRKeiyakuInfo(msg))                 ' 契約なし
            Assert.NotEqual("", msg)
            Assert.Equal(15, GetWRUser("", msg))                     ' 請求先にユーザー名なし
            Assert.Equal(15, GetWRUser("9", msg))                    ' 削除済み
            Assert.Equal(15, GetWRUser("nobody", msg))               ' WebReport に未登録

            FK01.gstrKaiCd = "001"
            Assert.Equal(0, GetWRKeiyakuInfo(msg))
            Assert.Equal(0, GetWRAzureInfo(msg))
            Dim data As gtypWRUploadData = Nothing
            data.initialize()
            data.TKbn = "tk" : data.DataNo = "SMISSING" : data.DenYmd = "20241130" : data.FilePath = "/nonexistent/x.pdf"
            Assert.Equal(0, gcnnWReport.BeginTrans())
            ' A missing file returns -255. Rolling back afterward leaves no upload row for this
            ' data number.
            Assert.Equal(-255, WRUploadProcess(data, 0, "wruser01", msg, 0))  ' ファイルがなければ失敗し、呼出元がロールバックする
            gcnnWReport.RollBack()
            Assert.Equal(0, Count("SELECT COUNT(*) FROM WR_UPLOAD WHERE DATA_NO = @p0", {"SMISSING"}))
        Finally
            gcnnWReport.Dispose()
        End Try
    End Sub

End Class
