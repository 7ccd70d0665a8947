'=========================================================================================
' MDL_WebReport : WebReport（電子帳簿）連携
'   WebReport データベース（App.config の "WebReport"）から契約者・ストレージ・ユーザーを読み、
'   請求書 PDF を契約者のコンテナへアップロードして、その登録を WebReport データベースに記録する。
'=========================================================================================
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob

Public Module MDL_WebReport

    ''' <summary>WRUploadProcess に渡すアップロードファイル情報</summary>
    Public Structure gtypWRUploadData
        Public TKbn As String           'チョボ回収形態（tk）
        Public DataNo As String         'データＮｏ
        Public DenNo As String          '伝票Ｎｏ
        Public DenYmd As String         '伝票日付
        Public TorihikiskCd As String   '取引先コード
        Public TorihikiskNm1 As String  '取引先名１
        Public TorihikiskNm2 As String  '取引先名２
        Public FilePath As String       'アップロードするファイルのフルパス
        Public PgId As String
        Public PgNm As String
        Public GokeiKin As Decimal      '合計金額
        Public Inpman As String

        ''' <summary>
        ''' Sets every string to "" and the amount to 0; a Nothing FilePath would make the Replace
        ''' in WRUploadProcess throw, which that method reports as -255.
        ''' </summary>
        Public Sub initialize()
            TKbn = ""
            DataNo = ""
            DenNo = ""
            DenYmd = ""
            TorihikiskCd = ""
            TorihikiskNm1 = ""
            TorihikiskNm2 = ""
            FilePath = ""
            PgId = ""
            PgNm = ""
            GokeiKin = 0D
            Inpman = ""
        End Sub
    End Structure

    ''' <summary>WebReport データベースの接続</summary>
    Public gcnnWReport As Com01

    ''' <summary>
    ''' Module state is filled by GetWRKeiyakuInfo (contract code and container) and GetWRAzureInfo
    ''' (storage string) and read by ChoboRecordCheck and WRUploadProcess, so the order is
    ''' ConnectToWebReportDB, GetWRKeiyakuInfo, GetWRAzureInfo, then the others; called out of
    ''' order, queries run with "" keys.
    ''' </summary>
    Private m_WRKeiyakuCd As String = ""     '契約者コード
    Private m_WRContainerNm As String = ""   'ストレージのコンテナ名
    Private m_WRStorageConnStr As String = "" 'ストレージの接続文字列

    '=========================================================================================
    ' 機能　　：WebReport データベースに接続する（呼出元が Close・Dispose する）
    ' 返り値　：0 正常、-255 エラー
    '=========================================================================================
    Public Function ConnectToWebReportDB(ByRef errMsg As String) As Integer
        Try
            errMsg = ""
            ' gcnnWReport is assigned only if the constructor returns, so on an exception it keeps
            ' its earlier value.
            gcnnWReport = New Com01("WebReport")
            Return 0
        Catch ex As Exception
            errMsg = "WebReportデータベースに接続できません。" & vbNewLine & ex.Message
            Return -255
        End Try
    End Function

    '=========================================================================================
    ' 機能　　：ログイン会社の WebReport 契約者情報を取得する
    ' 返り値　：0 正常、15 契約なし、-255 エラー
    '=========================================================================================
    Public Function GetWRKeiyakuInfo(ByRef errMsg As String) As Integer
        Dim w_Row As DataRow = Nothing
        ' Cleared first so that a 15 or -255 leaves "" rather than values from an earlier call;
        ' m_WRStorageConnStr is not cleared here.
        m_WRKeiyakuCd = ""
        m_WRContainerNm = ""
        Dim w_Rtn As Integer = ReadOneRow("SELECT KEIYAKU_CD, CONTAINER_NM FROM WR_KEIYAKU WHERE KAISYA_CD = @p0 AND DEL_FL = 0",
                                          New Object() {FK01.gstrKaiCd}, "WebReportの契約がありません。",
                                          "WebReport契約者情報の取得に失敗しました。", w_Row, errMsg)
        If w_Rtn = 0 Then
            ' This is outside any Try: a null column makes CStr throw, and the exception reaches
            ' the caller instead of becoming -255.
            m_WRKeiyakuCd = CStr(w_Row("KEIYAKU_CD")).Trim
            m_WRContainerNm = CStr(w_Row("CONTAINER_NM")).Trim
        End If
        Return w_Rtn
    End Function

    '=========================================================================================
    ' 機能　　：契約者のストレージ情報を取得する（GetWRKeiyakuInfo の後）
    ' 返り値　：0 正常、15 なし、-255 エラー
    '=========================================================================================
    Public Function GetWRAzureInfo(ByRef errMsg As String) As Integer
        Dim w_Row As DataRow = Nothing
        m_WRStorageConnStr = ""
        ' Keyed by m_WRKeiyakuCd, which stays "" until GetWRKeiyakuInfo returns 0.
        Dim w_Rtn As Integer = ReadOneRow("SELECT CONNECT_STR FROM WR_STORAGE WHERE KEIYAKU_CD = @p0",
                                          New Object() {m_WRKeiyakuCd}, "WebReportストレージ情報がありません。",
                                          "WebReportストレージ情報の取得に失敗しました。", w_Row, errMsg)
        If w_Rtn = 0 Then m_WRStorageConnStr = CStr(w_Row("CONNECT_STR")).Trim
        Return w_Rtn
    End Function

    '=========================================================================================
    ' 機能　　：WebReport ユーザーの存在確認（空白・'9'（削除）は連携なし）
    ' 返り値　：0 既存ユーザー、15 連携なし、-255 エラー
    '=========================================================================================
    Public Function GetWRUser(ByVal userName As String, ByRef errMsg As String) As Integer
        Dim w_Cd As String = "", w_Nm1 As String = "", w_Nm2 As String = ""
        errMsg = ""
        ' Nothing, blank or "9" gives 15 without a database query and leaves errMsg as "".
        If userName Is Nothing OrElse userName.Trim = "" OrElse userName.Trim = "9" Then Return 15
        Dim w_Rtn As Integer = GetWRTorihikisk(userName, w_Cd, w_Nm1, w_Nm2, errMsg)
        ' An unregistered user also gives 15 with no message, the same result as a blank user;
        ' only -255 carries text, and the code and names that were read are discarded.
        If w_Rtn = 15 Then errMsg = ""      '連携なしはメッセージなし
        Return w_Rtn
    End Function

    '=========================================================================================
    ' 機能　　：WebReport ユーザーの取引先コード・名称を取得する
    ' 返り値　：0 正常、15 なし、-255 エラー
    '=========================================================================================
    Public Function GetWRTorihikisk(ByVal userName As String, ByRef PO_Cd As String, ByRef PO_Nm1 As String, ByRef PO_Nm2 As String,
                                    ByRef errMsg As String) As Integer
        Dim w_Row As DataRow = Nothing
        ' userName.Trim runs outside ReadOneRow's Try, so a Nothing userName throws
        ' NullReferenceException to the caller; GetWRUser screens out Nothing before calling.
        Dim w_Rtn As Integer = ReadOneRow("SELECT TORIHIKISK_CD, TORIHIKISK_NM1, TORIHIKISK_NM2 FROM WR_USER WHERE USER_NAME = @p0 AND DEL_FL = 0",
                                          New Object() {userName.Trim}, "WebReportユーザー（" & userName.Trim & "）が登録されていません。",
                                          "WebReportユーザーの取得に失敗しました。", w_Row, errMsg)
        ' The PO_ values are written only on 0; on 15 or -255 the caller's variables keep what
        ' they held.
        If w_Rtn = 0 Then
            PO_Cd = CStr(w_Row("TORIHIKISK_CD")).Trim
            PO_Nm1 = CStr(w_Row("TORIHIKISK_NM1")).Trim
            PO_Nm2 = CStr(w_Row("TORIHIKISK_NM2")).Trim
        End If
        Return w_Rtn
    End Function

    '=========================================================================================
    ' 機能　　：WebReport データベースから 1 行を読む
    ' 返り値　：0 正常（PO_Row にその行）、15 なし（PI_NoneMsg）、-255 エラー（PI_FailMsg）
    '=========================================================================================
    Private Function ReadOneRow(ByVal PI_Sql As String, ByVal PI_Prms() As Object, ByVal PI_NoneMsg As String, ByVal PI_FailMsg As String,
                                ByRef PO_Row As DataRow, ByRef errMsg As String) As Integer
        Dim ds As New DataSet
        Try
            errMsg = ""
            ' Ok, Inv and any other result map to 0, 15 and -255; a thrown exception also gives
            ' -255, but with its own message instead of PI_FailMsg.
            Select Case gcnnWReport.ExecuteAdapter(PI_Sql, ds, "", PI_Prms)
                Case Com01Def.Com01Err.Ok
                    ' Only the first row is used; further matching rows are ignored.
                    PO_Row = ds.Tables(0).Rows(0)
                    Return 0
                Case Com01Def.Com01Err.Inv
                    errMsg = PI_NoneMsg
                    Return 15
                Case Else
                    errMsg = PI_FailMsg
                    Return -255
            End Select
        Catch ex As Exception
            errMsg = ex.Message
            Return -255
        Finally
            ds.Dispose()
        End Try
    End Function

    '=========================================================================================
    ' 機能　　：帳簿（チョボ）履歴レコードの存在確認、なければ登録する（gcnnWReport のトランザクション内）
    ' 返り値　：0 正常、-255 エラー
    '=========================================================================================
    Public Function ChoboRecordCheck(ByVal tKbn As String, ByVal wrTorihikisk As String, ByVal pgId As String, ByVal dataNo As String,
                                     ByVal pgNm As String, ByVal inpMan As String, ByRef errMsg As String, ByVal mode As Integer) As Integer
        Dim ds As New DataSet
        Try
            errMsg = ""
            ' The record key is contract, tKbn, trimmed user, pgId and dataNo; pgNm and inpMan are
            ' written only on insert.
            Dim prms() As Object = {m_WRKeiyakuCd, tKbn, wrTorihikisk.Trim, pgId, dataNo}
            Select Case gcnnWReport.ExecuteAdapter("SELECT DATA_NO FROM WR_CHOBO WHERE KEIYAKU_CD = @p0 AND T_KBN = @p1 AND USER_NAME = @p2 AND PG_ID = @p3 AND DATA_NO = @p4",
                                                   ds, "", prms)
                Case Com01Def.Com01Err.Ok
                    ' An existing record is left unchanged, so repeated calls for one key insert
                    ' once and keep the first pgNm and inpMan.
                    Return 0
                Case Com01Def.Com01Err.Inv
                    ' INS_YMD takes Now from the local clock of this machine.
                    If gcnnWReport.RunSql("INSERT INTO WR_CHOBO (KEIYAKU_CD, T_KBN, USER_NAME, PG_ID, DATA_NO, PG_NM, INPMAN, INS_YMD) " &
                                          "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                          New Object() {m_WRKeiyakuCd, tKbn, wrTorihikisk.Trim, pgId, dataNo, pgNm, inpMan, Now}) = Com01Def.Com01Err.Ok Then
                        Return 0
                    End If
                    errMsg = "帳簿履歴の登録に失敗しました。"
                    Return -255
                Case Else
                    errMsg = "帳簿履歴の取得に失敗しました。"
                    Return -255
            End Select
        Catch ex As Exception
            errMsg = ex.Message
            Return -255
        Finally
            ds.Dispose()
        End Try
    End Function

    '=========================================================================================
    ' 機能　　：ファイルのアップロード登録（WebReport データベースに記録し、コンテナへアップロードする）
    ' 返り値　：0 正常、-255 エラー（呼出元が gcnnWReport をロールバックする）
    '=========================================================================================
    Public Function WRUploadProcess(ByVal data As gtypWRUploadData, ByVal mode As Integer, ByVal wrTorihikisk As String,
                                    ByRef errMsg As String, ByVal mode2 As Integer) As Integer
        Try
            errMsg = ""
            ' The blob name is the trimmed user, "/" and the file name: " U01 " with
            ' "C:\out\inv.pdf" gives "U01/inv.pdf", so a second file of the same name for that
            ' user gets the same blob name.
            Dim blobNm As String = wrTorihikisk.Trim & "/" & System.IO.Path.GetFileName(data.FilePath.Replace("\", "/"))

            ' The row is inserted before the upload: a failed insert uploads nothing, and a failed
            ' upload returns -255 so that the caller's rollback drops the row.
            If gcnnWReport.RunSql("INSERT INTO WR_UPLOAD (KEIYAKU_CD, USER_NAME, T_KBN, DATA_NO, DEN_NO, DEN_YMD, TORIHIKISK_CD, TORIHIKISK_NM1, " &
                                  "TORIHIKISK_NM2, BLOB_NM, PG_ID, PG_NM, GOKEI_KIN, INPMAN, INS_YMD) " &
                                  "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                                  New Object() {m_WRKeiyakuCd, wrTorihikisk.Trim, data.TKbn, data.DataNo, data.DenNo, data.DenYmd, data.TorihikiskCd,
                                                data.TorihikiskNm1, data.TorihikiskNm2, blobNm, data.PgId, data.PgNm, data.GokeiKin, data.Inpman, Now}) _
                                  <> Com01Def.Com01Err.Ok Then
                errMsg = "アップロードファイルの登録に失敗しました。"
                Return -255
            End If

            ' The account is parsed on every call; an empty or malformed m_WRStorageConnStr
            ' (GetWRAzureInfo not run, or failed) throws here and ends as -255.
            Dim container As CloudBlobContainer = CloudStorageAccount.Parse(m_WRStorageConnStr).CreateCloudBlobClient().GetContainerReference(m_WRContainerNm)
            ' Creates the contract's container on its first upload; later calls find it and do
            ' nothing.
            container.CreateIfNotExists()
            ' UploadFromFile replaces any block blob that already has this name.
            container.GetBlockBlobReference(blobNm).UploadFromFile(data.FilePath.Replace("\", "/"))
            Return 0

        Catch ex As Exception
            errMsg = "ファイルのアップロードに失敗しました。" & vbNewLine & ex.Message
            Return -255
        End Try
    End Function

End Module
