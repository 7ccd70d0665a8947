' Builds SQL text and runs it through m_Com01.RunSql against tables keyed by company code plus a
' data number. The statements copy D12_URI_BD rows into DR12_URI_BD_LOG, increment CNTER on a
' D11_URI_HD row, delete D16_URI_KESI rows, insert or delete a D13_URI_HENKYAK row, and insert
' grouped, sign-adjusted totals into R11_URINYUKN. Every method follows one contract: preset the
' result to -255, clear PO_ErrMsg, assemble the statement, then map RunSql's Com01Err code either
' to 0 or to a message carrying the keys. An exception instead leaves -255 and puts the exception
' text plus this class and method name into PO_ErrMsg. All methods share the m_Com01 executor and
' the FK01 globals for operator and terminal names.
Option Explicit On

Imports System.Text

Partial Public Class CLS_D11_Uri

#Region "添削処理"

    ''' <summary>
    ''' 売上履歴データボディの追加(SQL実行)
    ''' </summary>
    ''' <returns>
    ''' -255 = エラー
    ''' 0    = 追加成功
    ''' </returns>
    Public Function Insert_DR12_URI_BD_LOG_All(ByVal PI_KaisyaCd As String,
                                               ByVal PI_DataNo As Integer,
                                               ByVal PI_LogKbn As FKDef.genmLogKbn,
                                               ByVal PI_MntYmd As String,
                                               ByRef PO_ErrMsg As String) As Integer

        ' Presetting -255 means every exit through Exit Try or the Catch block reports failure;
        ' only the Success branch overwrites it with 0.
        Insert_DR12_URI_BD_LOG_All = -255

        Try

            ' Cleared up front so that on success the caller receives an empty message, and on
            ' failure only the message written below.
            PO_ErrMsg = ""

            Dim reccnt As Integer
            Dim strSql As New StringBuilder

            strSql.Length = 0
            ' INSERT ... SELECT copies all D12_URI_BD rows for this DATA_NO and KAISYA_CD in one
            ' statement, matching columns by position, so this column list and the SELECT list
            ' below must keep the same count and order; adding a column to only one of them shifts
            ' every later value.
            strSql.AppendLine("INSERT INTO DR12_URI_BD_LOG (")
            strSql.AppendLine(" KAISYA_CD, ")
            strSql.AppendLine(" DATA_NO, ")
            strSql.AppendLine(" MEI_SEQ, ")
            strSql.AppendLine(" LINE_NO, ")
            strSql.AppendLine(" GYO_SYU_FL, ")
            strSql.AppendLine(" DENKU_CD, ")
            strSql.AppendLine(" JDATA_NO, ")
            strSql.AppendLine(" JYU_NO, ")
            strSql.AppendLine(" JMEI_SEQ, ")
            strSql.AppendLine(" SYUKKA_DATA_NO, ")
            strSql.AppendLine(" HENK_YMD, ")
            strSql.AppendLine(" HENK_DATA_NO, ")
            strSql.AppendLine(" KEIZOKU_FL, ")
            strSql.AppendLine(" RENTAL_FL, ")
            strSql.AppendLine(" RENT_MEIS_TYPE, ")
            strSql.AppendLine(" TUKITANKA_KOTEI_FL, ")
            strSql.AppendLine(" SOUKO_CD, ")
            strSql.AppendLine(" HIN_CD, ")
            strSql.AppendLine(" HIN_NM1, ")
            strSql.AppendLine(" KIKAKU, ")
            strSql.AppendLine(" HIN_SYU_CD, ")
            strSql.AppendLine(" KAZEI_CD, ")
            strSql.AppendLine(" ZEIRIT, ")
            strSql.AppendLine(" SUR, ")
            strSql.AppendLine(" TANI_NM, ")
            strSql.AppendLine(" TUKISU, ")
            strSql.AppendLine(" NISSU, ")
            strSql.AppendLine(" OFF_YMD, ")
            strSql.AppendLine(" NISSU_HOSYO_NASI, ")
            strSql.AppendLine(" TANKA, ")
            strSql.AppendLine(" KIN, ")
            strSql.AppendLine(" ZEIOFF, ")
            strSql.AppendLine(" ZEI, ")
            strSql.AppendLine(" IKKATUZEI, ")
            strSql.AppendLine(" GENTANKA, ")
            strSql.AppendLine(" GENKA, ")
            strSql.AppendLine(" GEN_ZEIOFF, ")
            strSql.AppendLine(" GEN_ZEI, ")
            strSql.AppendLine(" HAIT_KBN, ")
            strSql.AppendLine(" KIKAN_FROM, ")
            strSql.AppendLine(" KIKAN_TO, ")
            strSql.AppendLine(" BIKOU, ")
            strSql.AppendLine(" SIRSK_CD, ")
            strSql.AppendLine(" SIR_DATA_NO, ")
            strSql.AppendLine(" SET_OYAKO_FL, ")
            strSql.AppendLine(" CHECK_MK, ")
            strSql.AppendLine(" MNT_PG_ID, ")
            strSql.AppendLine(" MNT_PC_NM, ")
            strSql.AppendLine(" TRK_YMD, ")
            strSql.AppendLine(" MNT_YMD, ")
            strSql.AppendLine(" CHG_YMD, ")
            strSql.AppendLine(" INPMAN, ")
            strSql.AppendLine(" CNTER ")
            strSql.AppendLine(") ")
            strSql.AppendLine("SELECT ")
            strSql.AppendLine(" UB.KAISYA_CD, ")
            strSql.AppendLine(" UB.DATA_NO, ")
            strSql.AppendLine(" UB.MEI_SEQ, ")
            strSql.AppendLine(" UB.LINE_NO, ")
            strSql.AppendLine(" UB.GYO_SYU_FL, ")
            strSql.AppendLine(" UB.DENKU_CD, ")
            strSql.AppendLine(" UB.JDATA_NO, ")
            strSql.AppendLine(" UB.JYU_NO, ")
            strSql.AppendLine(" UB.JMEI_SEQ, ")
            strSql.AppendLine(" UB.SYUKKA_DATA_NO, ")
            strSql.AppendLine(" UB.HENK_YMD, ")
            strSql.AppendLine(" UB.HENK_DATA_NO, ")
            strSql.AppendLine(" UB.KEIZOKU_FL, ")
            strSql.AppendLine(" UB.RENTAL_FL, ")
            strSql.AppendLine(" UB.RENT_MEIS_TYPE, ")
            strSql.AppendLine(" UB.TUKITANKA_KOTEI_FL, ")
            strSql.AppendLine(" UB.SOUKO_CD, ")
            strSql.AppendLine(" UB.HIN_CD, ")
            strSql.AppendLine(" UB.HIN_NM1, ")
            strSql.AppendLine(" UB.KIKAKU, ")
            strSql.AppendLine(" UB.HIN_SYU_CD, ")
            strSql.AppendLine(" UB.KAZEI_CD, ")
            strSql.AppendLine(" UB.ZEIRIT, ")
            strSql.AppendLine(" UB.SUR, ")
            strSql.AppendLine(" UB.TANI_NM, ")
            strSql.AppendLine(" UB.TUKISU, ")
            strSql.AppendLine(" UB.NISSU, ")
            strSql.AppendLine(" UB.OFF_YMD, ")
            strSql.AppendLine(" UB.NISSU_HOSYO_NASI, ")
            strSql.AppendLine(" UB.TANKA, ")
            strSql.AppendLine(" UB.KIN, ")
            strSql.AppendLine(" UB.ZEIOFF, ")
            strSql.AppendLine(" UB.ZEI, ")
            strSql.AppendLine(" UB.IKKATUZEI, ")
            strSql.AppendLine(" UB.GENTANKA, ")
            strSql.AppendLine(" UB.GENKA, ")
            strSql.AppendLine(" UB.GEN_ZEIOFF, ")
            strSql.AppendLine(" UB.GEN_ZEI, ")
            strSql.AppendLine(" UB.HAIT_KBN, ")
            strSql.AppendLine(" UB.KIKAN_FROM, ")
            strSql.AppendLine(" UB.KIKAN_TO, ")
            strSql.AppendLine(" UB.BIKOU, ")
            strSql.AppendLine(" UB.SIRSK_CD, ")
            strSql.AppendLine(" UB.SIR_DATA_NO, ")
            strSql.AppendLine(" UB.SET_OYAKO_FL, ")
            strSql.AppendLine(" UB.CHECK_MK, ")
            strSql.AppendLine(" UB.MNT_PG_ID, ")
            strSql.AppendLine(" UB.MNT_PC_NM, ")
            strSql.AppendLine(" UB.TRK_YMD, ")
            ' MNT_YMD and CHG_YMD of each log row both take the caller's PI_MntYmd instead of the
            ' source values, while TRK_YMD above is kept from the source; doubling single quotes
            ' keeps the text inside one SQL string literal.
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            ' For a Delete log, INPMAN records the current operator from FK01.gstrInpMan; for any
            ' other log kind the source row's INPMAN is copied unchanged.
            If PI_LogKbn = FKDef.genmLogKbn.Delete Then
                strSql.AppendLine(" '" & Replace(FK01.gstrInpMan, "'", "''") & "', ")
            Else
                strSql.AppendLine(" UB.INPMAN, ")
            End If
            strSql.AppendLine(" UB.CNTER ")
            strSql.AppendLine("FROM ")
            strSql.AppendLine(" D12_URI_BD AS UB ")
            strSql.AppendLine("WHERE ")
            ' PI_DataNo is an Integer and goes into the SQL unquoted, while KAISYA_CD is text and
            ' is quoted.
            strSql.AppendLine(" UB.DATA_NO = " & PI_DataNo & " AND ")
            strSql.AppendLine(" UB.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            ' reccnt is filled but never checked here, so a DATA_NO with no body rows inserts
            ' nothing and still returns 0.
            Select Case m_Com01.RunSql(strSql.ToString, reccnt)
                ' The whole body is copied by one statement, so a key clash on any row fails the
                ' entire copy; the message therefore shows 明細SEQ[全て] rather than a single SEQ.
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf _
                              & "(売上履歴データボディ　データNo[" & PI_DataNo & "]　明細SEQ[全て]　更新日時[" & PI_MntYmd & "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf _
                              & "(売上履歴データボディ　データNo[" & PI_DataNo & "]　明細SEQ[全て]　更新日時[" & PI_MntYmd & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success
                    Insert_DR12_URI_BD_LOG_All = 0
                Case Else
                    PO_ErrMsg = "売上履歴データボディの追加に失敗しました。" & vbCrLf _
                              & "(売上履歴データボディ　データNo[" & PI_DataNo & "]　明細SEQ[全て]　更新日時[" & PI_MntYmd & "])"
                    Exit Try
            End Select

        Catch ex As Exception
            ' GetFrame(0) of a fresh StackTrace is this method's own frame, so the message names
            ' this class and method; the return value stays -255.
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf _
                & vbCrLf _
                & st.GetMethod().ReflectedType.ToString _
                & vbCrLf _
                & st.GetMethod().Name
        End Try

    End Function

    ''' <summary>
    ''' 売上データヘッダの更新処理(SQL実行)
    ''' </summary>
    Public Function Update_D11_URI_HD_CnterOnly(ByVal PI_KaisyaCd As String,
                                 ByVal PI_DataNo As Integer,
                                 ByRef PO_ErrMsg As String) As Integer

        ' Same -255 preset; 0 is returned only when at least one row was actually updated.
        Update_D11_URI_HD_CnterOnly = -255

        Try

            PO_ErrMsg = ""

            Dim strSql As String
            Dim reccnt As Integer

            strSql = ""
            strSql += "UPDATE D11_URI_HD SET "
            ' The increment is done inside the UPDATE, so the database reads and writes CNTER in
            ' one statement rather than the program reading a value and writing it back.
            strSql += " CNTER = (CNTER + 1) "
            strSql += "WHERE "
            strSql += " DATA_NO = " & PI_DataNo & " AND "
            strSql += " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            ' There is no PrKeyErr branch here, so a key error would fall to Case Else and be
            ' reported as a general update failure.
            Select Case m_Com01.RunSql(strSql, reccnt)
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf _
                              & "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success
                    ' Unlike the insert and delete methods in this class, a successful statement
                    ' that touched zero rows counts as failure, because no header exists for this
                    ' DATA_NO and KAISYA_CD.
                    If reccnt = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" & vbCrLf _
                                  & "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                        Exit Try
                    Else
                        Update_D11_URI_HD_CnterOnly = 0
                        Exit Try
                    End If
                Case Else
                    PO_ErrMsg = "売上データヘッダの更新に失敗しました。" & vbCrLf _
                              & "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf _
                & vbCrLf _
                & st.GetMethod().ReflectedType.ToString _
                & vbCrLf _
                & st.GetMethod().Name
        End Try

    End Function

    ''' <summary>
    ''' 売上消込データの削除処理(SQL実行)
    ''' </summary>
    Private Function Delete_D16_URI_KESI(ByVal PI_KaisyaCd As String,
                                         ByVal PI_UriDataNo As Integer,
                                         ByRef PO_ErrMsg As String,
                                         Optional ByVal PI_UriMeiSeq As Integer = -1) As Integer

        ' -255 stays unless RunSql reports Success; deleting zero rows is still Success.
        Delete_D16_URI_KESI = -255

        Try

            PO_ErrMsg = ""

            Dim strSql As String
            Dim reccnt As Integer

            strSql = ""
            strSql += "DELETE FROM D16_URI_KESI "
            strSql += "WHERE "
            ' Each condition ends in AND and KAISYA_CD comes last without one, so the optional
            ' MEI_SEQ clause can be slotted in between without leaving a dangling AND.
            strSql += " DATA_NO = " & PI_UriDataNo & " AND "
            ' PI_UriMeiSeq defaults to -1, which means all detail lines. For example, (cd, 1001,
            ' msg) deletes every D16_URI_KESI row of DATA_NO 1001, while (cd, 1001, msg, 3)
            ' deletes only MEI_SEQ 3. -1 therefore cannot be used to target a real MEI_SEQ.
            If PI_UriMeiSeq <> -1 Then
                strSql += " MEI_SEQ = " & PI_UriMeiSeq & " AND "
            End If
            strSql += " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            Select Case m_Com01.RunSql(strSql, reccnt)
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    ' The message mirrors the filter that was used: a specific SEQ when one was
                    ' given, otherwise 売上明細SEQ[全て].
                    If PI_UriMeiSeq <> -1 Then
                        PO_ErrMsg += vbCrLf _
                                  & "(売上消込データ　売上データNo[" & PI_UriDataNo & "]　売上明細SEQ[" & PI_UriMeiSeq & "])"
                    Else
                        PO_ErrMsg += vbCrLf _
                                  & "(売上消込データ　売上データNo[" & PI_UriDataNo & "]　売上明細SEQ[全て])"
                    End If
                    Exit Try
                ' reccnt is not checked, so an empty match returns 0 just like a real deletion.
                Case Com01Def.Com01Err.Success
                    Delete_D16_URI_KESI = 0
                Case Else
                    PO_ErrMsg = "売上消込データの更新に失敗しました。"
                    If PI_UriMeiSeq <> -1 Then
                        PO_ErrMsg += vbCrLf _
                                  & "(売上消込データ　売上データNo[" & PI_UriDataNo & "]　売上明細SEQ[" & PI_UriMeiSeq & "])"
                    Else
                        PO_ErrMsg += vbCrLf _
                                  & "(売上消込データ　売上データNo[" & PI_UriDataNo & "]　売上明細SEQ[全て])"
                    End If
                    Exit Try
            End Select

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf _
                & vbCrLf _
                & st.GetMethod().ReflectedType.ToString _
                & vbCrLf _
                & st.GetMethod().Name
        End Try

    End Function

    '''-------------------------------------------
    ''' <summary>
    ''' 売上返却データの追加(SQL実行)
    ''' </summary>
    ''' <param name="PI_UriHenkyak">売上返却データマージ情報</param>
    ''' <param name="PI_MntYmd">処理日時</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>
    ''' -255 = エラー
    ''' 0    = 追加成功
    ''' </returns>
    Public Function Insert_D13_URI_HENKYAK(ByRef PI_UriHenkyak As gtypUriHenkyak,
                                           ByVal PI_MntYmd As String,
                                           ByRef PO_ErrMsg As String) As Integer

        '初期値設定（ｴﾗｰｺｰﾄﾞ）

        Insert_D13_URI_HENKYAK = -255

        ' On any exception the Catch below fills PO_ErrMsg and the -255 preset is returned.
        Try

            PO_ErrMsg = ""
            Dim strSql As New StringBuilder
            Dim intRecCnt As Integer

            strSql.Length = 0
            strSql.AppendLine("INSERT INTO D13_URI_HENKYAK (")
            strSql.AppendLine(" KAISYA_CD, ")
            strSql.AppendLine(" HENK_DATA_NO, ")
            strSql.AppendLine(" SYUKKA_DATA_NO, ")
            strSql.AppendLine(" HENK_YMD, ")
            strSql.AppendLine(" JDATA_NO, ")
            strSql.AppendLine(" JYU_NO, ")
            strSql.AppendLine(" JMEI_SEQ, ")
            strSql.AppendLine(" END_YMD, ")
            strSql.AppendLine(" HENK_TIME, ")
            strSql.AppendLine(" HENK_SUR, ")
            strSql.AppendLine(" SOUKO_CD, ")
            strSql.AppendLine(" HOSYO_TO_FL, ")
            strSql.AppendLine(" ODOMETER_END, ")
            strSql.AppendLine(" MNT_PG_ID, ")
            strSql.AppendLine(" MNT_PC_NM, ")
            strSql.AppendLine(" TRK_YMD, ")
            strSql.AppendLine(" MNT_YMD, ")
            strSql.AppendLine(" CHG_YMD, ")
            strSql.AppendLine(" INPMAN ")
            strSql.AppendLine(") VALUES (")
            ' Values are taken from PI_UriHenkyak, which is passed ByRef but only read here.
            ' Numeric fields go in unquoted, and text fields are quoted with their single quotes
            ' doubled.
            strSql.AppendLine(" '" & Replace(PI_UriHenkyak.KAISYA_CD, "'", "''") & "', ")
            strSql.AppendLine(" " & PI_UriHenkyak.HENK_DATA_NO & ", ")
            strSql.AppendLine(" " & PI_UriHenkyak.SYUKKA_DATA_NO & ", ")
            strSql.AppendLine(" '" & Replace(PI_UriHenkyak.HENK_YMD, "'", "''") & "', ")
            strSql.AppendLine(" " & PI_UriHenkyak.JDATA_NO & ", ")
            ' JYU_NO is trimmed and then left-padded with spaces to 9 characters, e.g. "1234 "
            ' becomes five spaces followed by "1234". A value already 9 or more characters long
            ' after trimming is left as it is.
            strSql.AppendLine(" '" & Replace(PI_UriHenkyak.JYU_NO.Trim.PadLeft(9), "'", "''") & "', ")
            strSql.AppendLine(" " & PI_UriHenkyak.JMEI_SEQ & ", ")
            strSql.AppendLine(" '" & Replace(PI_UriHenkyak.END_YMD, "'", "''") & "', ")
            strSql.AppendLine(" '" & Replace(PI_UriHenkyak.HENK_TIME, "'", "''") & "', ")
            strSql.AppendLine(" " & PI_UriHenkyak.HENK_SUR & ", ")
            strSql.AppendLine(" '" & Replace(PI_UriHenkyak.SOUKO_CD, "'", "''") & "', ")
            strSql.AppendLine(" " & PI_UriHenkyak.HOSYO_TO_FL & ", ")
            strSql.AppendLine(" " & PI_UriHenkyak.ODOMETER_END & ", ")
            ' MNT_PG_ID is the fixed literal 'DL18', the same value Insert_R11_URINYUKN writes;
            ' MNT_PC_NM comes from FK01.gstrTanmatuName.
            strSql.AppendLine(" 'DL18', ")
            strSql.AppendLine(" '" & Replace(FK01.gstrTanmatuName, "'", "''") & "', ")
            ' TRK_YMD, MNT_YMD and CHG_YMD all receive the same PI_MntYmd, so a new row's
            ' creation, maintenance and change stamps are identical.
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" '" & Replace(FK01.gstrInpMan, "'", "''") & "' ")
            strSql.AppendLine(")")

            Select Case m_Com01.RunSql(strSql.ToString, intRecCnt)
                ' The error messages list HENK_DATA_NO, SYUKKA_DATA_NO, HENK_YMD, JDATA_NO and
                ' JMEI_SEQ so the failing row can be identified without the SQL text.
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf _
                              & "(売上返却データ　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "] " _
                              & " 出荷データNo[" & PI_UriHenkyak.SYUKKA_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "]　受注データNo[" & PI_UriHenkyak.JDATA_NO & "]　受注明細SEQ[" & PI_UriHenkyak.JMEI_SEQ & "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf _
                              & "(売上返却データ　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "] " _
                              & " 出荷データNo[" & PI_UriHenkyak.SYUKKA_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "]　受注データNo[" & PI_UriHenkyak.JDATA_NO & "]　受注明細SEQ[" & PI_UriHenkyak.JMEI_SEQ & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success
                    Insert_D13_URI_HENKYAK = 0
                Case Else
                    PO_ErrMsg = "売上返却データの追加に失敗しました。" & vbCrLf _
                              & "(売上返却データ　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "] " _
                              & " 出荷データNo[" & PI_UriHenkyak.SYUKKA_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "]　受注データNo[" & PI_UriHenkyak.JDATA_NO & "]　受注明細SEQ[" & PI_UriHenkyak.JMEI_SEQ & "])"
                    Exit Try
            End Select

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf _
                & vbCrLf _
                & st.GetMethod().ReflectedType.ToString _
                & vbCrLf _
                & st.GetMethod().Name
        End Try

    End Function

    ''' <summary>
    ''' 売上返却データの削除(SQL実行)
    ''' </summary>
    ''' <returns>
    ''' -255 = エラー
    ''' 0    = 削除成功
    ''' </returns>
    Public Function Delete_D13_URI_HENKYAK(ByVal PI_KaisyaCd As String,
                                           ByVal PI_HenkDataNo As Integer,
                                           ByRef PO_ErrMsg As String) As Integer

        '初期値設定（ｴﾗｰｺｰﾄﾞ）
        Delete_D13_URI_HENKYAK = -255

        ' The deletion is keyed only by HENK_DATA_NO and KAISYA_CD, so every row sharing that
        ' HENK_DATA_NO for the company is removed.
        Try

            PO_ErrMsg = ""

            Dim strSql As New StringBuilder
            Dim intRecCnt As Integer

            strSql.Length = 0
            strSql.AppendLine("DELETE FROM D13_URI_HENKYAK ")
            strSql.AppendLine("WHERE ")
            strSql.AppendLine(" HENK_DATA_NO = " & PI_HenkDataNo & " AND ")
            strSql.AppendLine(" KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            ' intRecCnt is ignored, so deleting nothing still returns 0.
            Select Case m_Com01.RunSql(strSql.ToString, intRecCnt)
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、削除処理ができませんでした。" & vbCrLf _
                              & "(売上返却データ　返却データNo[" & PI_HenkDataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success
                    Delete_D13_URI_HENKYAK = 0
                Case Else
                    PO_ErrMsg = "売上返却データの削除に失敗しました。" & vbCrLf _
                              & "(売上返却データ　返却データNo[" & PI_HenkDataNo & "])"
                    Exit Try
            End Select

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf _
                & vbCrLf _
                & st.GetMethod().ReflectedType.ToString _
                & vbCrLf _
                & st.GetMethod().Name
        End Try

    End Function

    ''' <summary>
    ''' 得意先売上入金累計の追加(SQL実行)
    ''' </summary>
    Private Function Insert_R11_URINYUKN(ByVal PI_KaisyaCd As String,
                                         ByVal PI_DataNo As Integer,
                                         ByVal PI_MntYmd As String,
                                         ByRef PO_ErrMsg As String) As Integer

        ' Success needs only a Success code from RunSql; inserting zero rows also returns 0.
        Insert_R11_URINYUKN = -255

        Try

            PO_ErrMsg = ""

            Dim strSql As New StringBuilder
            Dim reccnt As Integer

            strSql.Length = 0
            ' Produces one R11_URINYUKN row per distinct combination of header fields with the
            ' body's DENKU_CD, KAZEI_CD and ZEIRIT. A header whose body lines use two tax rates
            ' under one DENKU_CD therefore yields two rows.
            strSql.AppendLine("INSERT INTO R11_URINYUKN (")
            strSql.AppendLine(" KAISYA_CD, ")                   '会社CD
            strSql.AppendLine(" SEQSK_CD, ")                    '請求先CD
            strSql.AppendLine(" TOKSK_CD, ")                    '得意先CD
            strSql.AppendLine(" GENBA_CD, ")                    '現場CD
            strSql.AppendLine(" SETL_YMD, ")                    '精算日付
            strSql.AppendLine(" MON_SIMYMD, ")                  '月締日付
            strSql.AppendLine(" DEN_YMD, ")                     '伝票日付
            strSql.AppendLine(" JIGYOU_CD, ")                   '事業CD
            strSql.AppendLine(" DEN_BNR_CD, ")                  '伝区番号CD
            strSql.AppendLine(" DATA_NO, ")                     'データNO
            strSql.AppendLine(" DENKU_CD, ")                    '伝区CD
            strSql.AppendLine(" KAZEI_CD, ")                    '課税区分
            strSql.AppendLine(" ZEIRIT, ")                      '税率
            strSql.AppendLine(" SIME_TYPE, ")                   '締切タイプ
            strSql.AppendLine(" ZEIOFF, ")                      '税抜
            strSql.AppendLine(" ZEI, ")                         '消費税
            strSql.AppendLine(" IKKATUZEI, ")                   '一括税
            strSql.AppendLine(" KEIJO_FL, ")                    '計上済フラグ
            strSql.AppendLine(" MNT_PG_ID, ")
            strSql.AppendLine(" MNT_PC_NM, ")
            strSql.AppendLine(" TRK_YMD, ")
            strSql.AppendLine(" MNT_YMD, ")
            strSql.AppendLine(" INPMAN ")
            strSql.AppendLine(") ")
            strSql.AppendLine("SELECT ")
            strSql.AppendLine(" UH.KAISYA_CD, ")
            strSql.AppendLine(" UH.SEQSK_CD, ")
            strSql.AppendLine(" UH.TOKSK_CD, ")
            strSql.AppendLine(" UH.GENBA_CD, ")
            strSql.AppendLine(" UH.SETL_YMD, ")
            strSql.AppendLine(" UH.MON_SIMYMD, ")
            strSql.AppendLine(" UH.DEN_YMD, ")
            strSql.AppendLine(" UH.JIGYOU_CD, ")
            ' DEN_BNR_CD is the first character of the body's DENKU_CD; because DENKU_CD is
            ' grouped, this value is fixed within each group.
            strSql.AppendLine(" LEFT(UB.DENKU_CD, 1) AS DEN_BNR_CD, ")
            strSql.AppendLine(" UH.DATA_NO, ")
            strSql.AppendLine(" UB.DENKU_CD, ")
            strSql.AppendLine(" UB.KAZEI_CD, ")
            strSql.AppendLine(" UB.ZEIRIT, ")
            strSql.AppendLine(" UH.SIME_TYPE, ")
            ' The amounts are body sums multiplied by C06_DENKU.URIK_FUGO. For example, ZEIOFF
            ' 1000 and 500 under a DENKU_CD with URIK_FUGO -1 insert ZEIOFF -1500. URIK_FUGO is in
            ' the GROUP BY, which is what lets it appear outside the aggregate.
            strSql.AppendLine(" (SUM(UB.ZEIOFF) * DK.URIK_FUGO) AS ZEIOFF, ")
            strSql.AppendLine(" (SUM(UB.ZEI) * DK.URIK_FUGO) AS ZEI, ")
            strSql.AppendLine(" (SUM(UB.IKKATUZEI) * DK.URIK_FUGO) AS IKKATUZEI, ")
            strSql.AppendLine(" UH.KEIJO_FL, ")
            strSql.AppendLine(" 'DL18', ")
            strSql.AppendLine(" '" & Replace(FK01.gstrTanmatuName, "'", "''") & "', ")
            ' TRK_YMD and MNT_YMD both take PI_MntYmd; this table's insert list has no CHG_YMD
            ' column.
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS TRK_YMD, ")
            strSql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS MNT_YMD, ")
            strSql.AppendLine(" '" & Replace(FK01.gstrInpMan, "'", "''") & "' AS INPMAN ")
            strSql.AppendLine("FROM ")
            strSql.AppendLine(" D11_URI_HD AS UH ")
            strSql.AppendLine(" INNER JOIN D12_URI_BD AS UB ON ")
            strSql.AppendLine("  (UH.DATA_NO = UB.DATA_NO AND ")
            ' Body rows are limited to the company by the literal code, not by UH.KAISYA_CD, and
            ' the WHERE clause applies the same code to the header.
            strSql.AppendLine("   UB.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "') ")
            strSql.AppendLine(" INNER JOIN C06_DENKU AS DK ON ")
            strSql.AppendLine("  (UB.DENKU_CD = DK.DENKU_CD AND ")
            ' The DENKU lookup is also restricted to the company, so each body DENKU_CD matches at
            ' most that company's C06_DENKU rows.
            strSql.AppendLine("   DK.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "') ")
            strSql.AppendLine("WHERE ")
            ' Lines whose DENKU_CD has URIK_FUGO 0 are dropped before grouping, so they add
            ' nothing to the totals and produce no row of their own.
            strSql.AppendLine(" DK.URIK_FUGO <> 0 AND ")
            strSql.AppendLine(" UH.DATA_NO = " & PI_DataNo & " AND ")
            strSql.AppendLine(" UH.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")
            ' Every non-aggregated SELECT column must also appear in this list; a column added to
            ' the SELECT but not here makes the statement fail.
            strSql.AppendLine("GROUP BY ")
            strSql.AppendLine(" UH.KAISYA_CD, ")
            strSql.AppendLine(" UH.SEQSK_CD, ")
            strSql.AppendLine(" UH.TOKSK_CD, ")
            strSql.AppendLine(" UH.GENBA_CD, ")
            strSql.AppendLine(" UH.SETL_YMD, ")
            strSql.AppendLine(" UH.MON_SIMYMD, ")
            strSql.AppendLine(" UH.DEN_YMD, ")
            strSql.AppendLine(" UH.JIGYOU_CD, ")
            strSql.AppendLine(" UH.DATA_NO, ")
            strSql.AppendLine(" UB.DENKU_CD, ")
            strSql.AppendLine(" UB.KAZEI_CD, ")
            strSql.AppendLine(" UB.ZEIRIT, ")
            strSql.AppendLine(" UH.SIME_TYPE, ")
            strSql.AppendLine(" DK.URIK_FUGO, ")
            strSql.AppendLine(" UH.KEIJO_FL ")

            ' reccnt is not inspected, so if every line was filtered out by URIK_FUGO, nothing is
            ' inserted and 0 is still returned.
            Select Case m_Com01.RunSql(strSql.ToString, reccnt)
                ' A key error fails the whole grouped insert, so none of this DATA_NO's rows are
                ' added.
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf _
                              & "(得意先売上入金累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf _
                              & "(得意先売上入金累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success
                    Insert_R11_URINYUKN = 0
                Case Else
                    PO_ErrMsg = "得意先売上入金累計の追加に失敗しました。" & vbCrLf _
                              & "(得意先売上入金累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf _
                & vbCrLf _
                & st.GetMethod().ReflectedType.ToString _
                & vbCrLf _
                & st.GetMethod().Name
        End Try

    End Function

#End Region

End Class
