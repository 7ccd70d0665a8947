'=========================================================================================
' FRM_DL18_001 : WebReport 連携（請求先から WebReport 取引先を求める）
'=========================================================================================
Partial Public Class FRM_DL18_001

    '=========================================================================================
    ' 機能　　：請求先の WebReport ユーザー名を求め、その取引先コード・名称を
    '           m_WRUploadTorihikiskCd / Nm1 / Nm2 に設定する
    ' 返り値　：0 正常、15 連携なし、-255 エラー
    '=========================================================================================
    Private Function GetWRNmFromFKToksk(ByVal seqskCd As String, ByRef wrTorihikisk As String, ByRef errMsg As String) As Integer
        Dim ds As New DataSet
        Try
            errMsg = ""
            wrTorihikisk = ""
            ' The query takes the trimmed billing code as @p0 and the company code as @p1. The
            ' result code picks the path: Ok reads the first row, Inv returns 15 with a not-found
            ' message, and any other code returns -255.
            Select Case FK01.gcnnMain.ExecuteAdapter("SELECT WR_USER_NAME FROM M32_TOKSK WHERE TOKSK_CD = @p0 AND KAISYA_CD = @p1",
                                                     ds, "", New Object() {seqskCd.Trim, FK01.gstrKaiCd})
                Case Com01Def.Com01Err.Ok
                    ' If WR_USER_NAME holds DBNull, CStr throws, and the Catch turns that into
                    ' -255 with the exception text as errMsg.
                    wrTorihikisk = CStr(ds.Tables(0).Rows(0)("WR_USER_NAME")).Trim
                Case Com01Def.Com01Err.Inv
                    errMsg = "請求先（" & seqskCd.Trim & "）が見つかりません。"
                    Return 15
                Case Else
                    errMsg = "請求先の取得に失敗しました。"
                    Return -255
            End Select
            ' A blank name and the stored value "9" are handled the same way, as not linked. The
            ' out value is cleared so the caller never receives "9".
            If wrTorihikisk = "" OrElse wrTorihikisk = "9" Then
                errMsg = "請求先（" & seqskCd.Trim & "）はWebReportユーザーと連携していません。"
                wrTorihikisk = ""
                Return 15
            End If

            ' This call's return value and errMsg become this function's result. The three form
            ' fields are passed as the targets for the code and the two names.
            Return GetWRTorihikisk(wrTorihikisk, m_WRUploadTorihikiskCd, m_WRUploadTorihikiskNm1, m_WRUploadTorihikiskNm2, errMsg)

        Catch ex As Exception
            errMsg = ex.Message
            Return -255
        Finally
            ' Finally runs on every exit, including the early Return 15 and Return -255, so ds is
            ' always disposed.
            ds.Dispose()
        End Try
    End Function

End Class
