Option Explicit On
Option Strict Off

Imports System.Text

Partial Public Class CLS_D11_Uri

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal. It doubles each single quote, so
    ''' it's becomes it''s, and it turns Nothing into an empty string so the caller still gets a
    ''' valid '' literal.
    ''' </summary>
    Private Shared Function SqlQuoteText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' 受注出荷履歴　返却済み数更新
    ''' </summary>
    ''' <param name="PI_SyukkaDataNoCsv">出荷データNo</param>
    ''' <param name="PI_MntYmd">登録日</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>
    ''' 0:成功 -255:失敗
    ''' </returns>
    ''' <remarks>受注出荷履歴　返却済み数更新</remarks>
    Public Function Update_D08_JYU_SYUKKA_Henkyaku(PI_SyukkaDataNoCsv As String _
                               , PI_MntYmd As String _
                               , ByRef PO_ErrMsg As String) As Integer

        Dim lngCnt As Integer
        Dim ErrFlg As Com01Def.Com01Err
        Dim strSQL As New StringBuilder
        ' Defaults to -255. The value is set to 0 only after all four UPDATE statements succeed,
        ' so every Exit Try and the Catch path report failure.
        Update_D08_JYU_SYUKKA_Henkyaku = -255

        Try

            PO_ErrMsg = ""

            ' Clearing the builder here lets the same StringBuilder be reused for each of the four
            ' statements below.
            strSQL.Length = 0
            strSQL.AppendLine("UPDATE D08_JYU_SYUKKA ")
            strSQL.AppendLine("SET ")
            '返却済み数
            strSQL.AppendLine(" HEN_SUMI_SUR = IsNull(")
            ' The GROUP BY sits inside a subquery already tied to one SYUKKA_DATA_NO, so it yields
            ' at most one row, and the SET gets a single value.
            strSQL.AppendLine("   (SELECT SUM(D13.HENK_SUR) FROM D13_URI_HENKYAK AS D13 ")
            strSQL.AppendLine("    WHERE ")
            strSQL.AppendLine("     D13.SYUKKA_DATA_NO IN (" + PI_SyukkaDataNoCsv + ") AND ")
            strSQL.AppendLine("     D08_JYU_SYUKKA.SYUKKA_DATA_NO = D13.SYUKKA_DATA_NO AND ")
            strSQL.AppendLine("     D13.KAISYA_CD = '" + gstrKaiCd + "' ")
            strSQL.AppendLine("    GROUP BY D13.SYUKKA_DATA_NO) ")
            ' IsNull turns the no-return case, where the subquery yields no row, into 0. This is
            ' what resets HEN_SUMI_SUR when every return for a shipment has been removed.
            strSQL.AppendLine("   , 0), ")

            '登録日
            strSQL.AppendLine(" MNT_YMD = '" + SqlQuoteText(PI_MntYmd) + "', ")
            '入力者
            strSQL.AppendLine(" INPMAN = '" + SqlQuoteText(gstrInpMan) + "', ")
            ' CNTER is bumped on every update by this method, so any reader that compares a saved
            ' CNTER value sees that the row changed.
            strSQL.AppendLine(" CNTER = CNTER + 1 ")

            strSQL.AppendLine("WHERE  ")

            ' The same CSV of shipment data numbers limits both the subquery and the outer WHERE.
            ' Only rows in the list and under gstrKaiCd are recalculated.
            strSQL.AppendLine(" SYUKKA_DATA_NO IN (" + PI_SyukkaDataNoCsv + ") AND ")

            strSQL.AppendLine(" KAISYA_CD = '" + gstrKaiCd + "' ")

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL.ToString, lngCnt)

            ' Each of the four statements is checked the same way. A lock error, a failure, or
            ' zero affected rows stops the sequence. This method opens no transaction, so undoing
            ' statements that already ran is left to the caller.
            Select Case ErrFlg
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" + _
                                "(受注出荷履歴　返却済み数更新)"
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                    ' Zero affected rows is treated as an error, for example when none of the
                    ' listed shipment numbers exist in D08 for this company.
                    If lngCnt = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" + _
                                    "(受注出荷履歴　返却済み数更新)"

                        Exit Try
                    End If
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" + _
                                "(受注出荷履歴　返却済み数更新)"
                    Exit Try
            End Select


            '//返却済みフラグ更新
            strSQL.Length = 0
            ' This statement must run after the sum above, because it reads the HEN_SUMI_SUR just
            ' written.
            strSQL.AppendLine("UPDATE D08_JYU_SYUKKA ")
            strSQL.AppendLine("SET ")
            ' Sets the flag when returned equals sold. URI_SUR 5 with HEN_SUMI_SUR 5 gives 1, and
            ' 5 with 3 gives 0. URI_SUR 0 with no returns also gives 1, matching the insert rule
            ' in the struct overload.
            strSQL.AppendLine(" HEN_SUMI_FL = (CASE WHEN (URI_SUR = HEN_SUMI_SUR) THEN 1 ELSE 0 END)")

            strSQL.AppendLine("WHERE  ")

            strSQL.AppendLine(" SYUKKA_DATA_NO IN (" + PI_SyukkaDataNoCsv + ") AND ")

            strSQL.AppendLine(" KAISYA_CD = '" + gstrKaiCd + "' ")

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL.ToString, lngCnt)

            Select Case ErrFlg
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" + _
                                "(受注出荷履歴　返却済みフラグ更新)"
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                    If lngCnt = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" + _
                                    "(受注出荷履歴　返却済みフラグ更新)"

                        Exit Try
                    End If
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" + _
                                "(受注出荷履歴　返却済みフラグ更新)"
                    Exit Try
            End Select

            '//返却済日更新
            strSQL.Length = 0
            ' This statement depends on the flag from the previous step, so the order of the
            ' statements cannot change. Only rows flagged as fully returned get a return date, and
            ' all others get an empty string.
            strSQL.AppendLine("UPDATE D08 ")
            strSQL.AppendLine("SET ")
            strSQL.AppendLine(" HEN_SUMI_YMD = (CASE WHEN (HEN_SUMI_FL = " + CStr(1) + ") THEN ISNULL(D13.HENK_YMD,'') ELSE '' END) ")
            strSQL.AppendLine("FROM  ")
            strSQL.AppendLine(" D08_JYU_SYUKKA AS D08  ")
            ' A LEFT JOIN keeps D08 rows that have no return rows. Their D13 columns are NULL, and
            ' ISNULL above turns the date into an empty string.
            strSQL.AppendLine("LEFT JOIN (  ")
            strSQL.AppendLine(" SELECT  ")
            strSQL.AppendLine("  KAISYA_CD,  ")
            strSQL.AppendLine("  SYUKKA_DATA_NO,  ")
            ' MAX over HENK_YMD picks the latest return date per shipment. Because it is a string
            ' maximum, this holds only if the dates share one fixed-width format.
            strSQL.AppendLine("  MAX(HENK_YMD) AS HENK_YMD  ")
            strSQL.AppendLine(" FROM  ")
            strSQL.AppendLine("  D13_URI_HENKYAK  ")
            strSQL.AppendLine(" WHERE  ")
            ' The derived table covers every shipment of the company. The outer WHERE then limits
            ' the update to the listed shipment numbers.
            strSQL.AppendLine("  KAISYA_CD = '" + gstrKaiCd + "'  ")
            strSQL.AppendLine(" GROUP BY  ")
            strSQL.AppendLine("  KAISYA_CD, SYUKKA_DATA_NO  ")
            strSQL.AppendLine(") AS D13 ON  ")
            strSQL.AppendLine(" D08.SYUKKA_DATA_NO = D13.SYUKKA_DATA_NO AND ")
            strSQL.AppendLine(" D08.KAISYA_CD = D13.KAISYA_CD ")

            strSQL.AppendLine("WHERE  ")
            strSQL.AppendLine(" D08.SYUKKA_DATA_NO IN (" + PI_SyukkaDataNoCsv + ") AND ")
            strSQL.AppendLine(" D08.KAISYA_CD = '" + gstrKaiCd + "' ")

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL.ToString, lngCnt)

            Select Case ErrFlg
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" + _
                                "(受注出荷履歴　返却済日更新)"
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                    If lngCnt = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" + _
                                    "(受注出荷履歴　返却済日更新)"

                        Exit Try
                    End If
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" + _
                                "(受注出荷履歴　返却済日更新)"
                    Exit Try
            End Select


            '//入庫時距離更新
            strSQL.Length = 0
            ' This copies the return's ODOMETER_END onto each listed D08 row. A row with no
            ' matching return row gets 0 through ISNULL.
            strSQL.AppendLine("UPDATE D08_JYU_SYUKKA SET  ")
            strSQL.AppendLine("ODOMETER_END = ISNULL(D13.ODOMETER_END,0) ")
            strSQL.AppendLine("FROM D08_JYU_SYUKKA AS D08 ")
            strSQL.AppendLine("LEFT JOIN ( ")
            strSQL.AppendLine("SELECT SYUKKA_DATA_NO, ODOMETER_END  ")
            strSQL.AppendLine("FROM D13_URI_HENKYAK  ")
            ' Unlike the date step, this derived table is not grouped. It joins each D13 row for
            ' the shipment directly to D08.
            strSQL.AppendLine("WHERE SYUKKA_DATA_NO IN (" & PI_SyukkaDataNoCsv & ")  ")
            strSQL.AppendLine("AND KAISYA_CD ='" & gstrKaiCd & "' ")
            strSQL.AppendLine(") AS D13 ON  ")
            strSQL.AppendLine("D13.SYUKKA_DATA_NO = D08.SYUKKA_DATA_NO ")

            strSQL.AppendLine("WHERE  ")
            strSQL.AppendLine("D08.SYUKKA_DATA_NO  IN  (" & PI_SyukkaDataNoCsv & ") AND ")
            strSQL.AppendLine("D08.KAISYA_CD ='" & gstrKaiCd & "' ")

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL.ToString, lngCnt)

            Select Case ErrFlg
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" +
                            "(受注出荷履歴　入庫時距離)"
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                    If lngCnt = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" +
                                "(受注出荷履歴　入庫時距離)"

                        Exit Try
                    End If
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" +
                            "(受注出荷履歴　入庫時距離)"
                    Exit Try
            End Select


            ' This line is reached only when all four statements ran with a success code and at
            ' least one affected row each.
            Update_D08_JYU_SYUKKA_Henkyaku = 0

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is this method, so the message names this class and this
            ' function.
            Dim frame As StackFrame = New StackTrace().GetFrame(0)
            'エラー内容 :クラス名・関数名
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod().ReflectedType.ToString() & vbCrLf & frame.GetMethod().Name
            ' The jump lands on the label right after End Try. The return value stays -255 and
            ' PO_ErrMsg holds the exception text.
            GoTo ExitTry
        End Try

ExitTry:

        ' The function returns 0 on success and -255 otherwise. PO_ErrMsg is empty only on
        ' success.
        Return Update_D08_JYU_SYUKKA_Henkyaku

    End Function

    ''' <summary>
    ''' 受注出荷履歴　追加処理
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_JDataNo">受注データNo</param>
    ''' <param name="PI_JyuNo">受注NO</param>
    ''' <param name="PI_JMeiSeq">受注明細SEQ</param>
    ''' <param name="PI_SyukkaNo">出荷No</param>
    ''' <param name="PI_UriDataNo">売上データNo</param>
    ''' <param name="PI_UriMeiSeq">売上明細SEQ</param>
    ''' <param name="PI_UriSur">売上数量</param>
    ''' <param name="PI_UriKin">売上金額</param>
    ''' <param name="PI_MntYmd">登録日</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <param name="PI_SokudenMark">測定Mark</param>
    ''' <returns>
    ''' 0:成功 -255:失敗
    ''' </returns>
    ''' <remarks>受注出荷履歴　追加処理</remarks>
    Private Function Insert_D08_JYU_SYUKKA(ByVal PI_KaisyaCd As String _
                                    , ByVal PI_JDataNo As Integer _
                                    , ByVal PI_JyuNo As String _
                                    , ByVal PI_JMeiSeq As Integer _
                                    , ByVal PI_SyukkaNo As Integer _
                                    , ByVal PI_UriDataNo As Integer _
                                    , ByVal PI_UriMeiSeq As Integer _
                                    , ByVal PI_UriSur As Decimal _
                                    , ByVal PI_UriKin As Decimal _
                                    , ByVal PI_MntYmd As String _
                                    , ByRef PO_ErrMsg As String _
                                    , Optional ByVal PI_SokudenMark As Decimal = 0 _
                                    ) As Integer

        Dim lngCnt As Integer
        Dim ErrFlg As Com01Def.Com01Err
        Dim strSQL As New StringBuilder
        ' Same convention as the other methods: -255 until the INSERT reports success.
        Insert_D08_JYU_SYUKKA = -255

        Try

            PO_ErrMsg = ""

            strSQL.Length = 0
            ' The column list and the VALUES list below must stay in the same order. Adding a
            ' column means adding its value at the same position.
            strSQL.AppendLine("INSERT INTO D08_JYU_SYUKKA (")
            strSQL.AppendLine(" KAISYA_CD, ")
            strSQL.AppendLine(" SYUKKA_DATA_NO, ")
            strSQL.AppendLine(" JDATA_NO, ")
            strSQL.AppendLine(" JYU_NO, ")
            strSQL.AppendLine(" JMEI_SEQ, ")
            strSQL.AppendLine(" URI_DATA_NO, ")
            strSQL.AppendLine(" MEI_SEQ, ")
            strSQL.AppendLine(" URI_SUR, ")
            strSQL.AppendLine(" URI_KIN, ")
            strSQL.AppendLine(" SOKUDEN_MARK, ")
            strSQL.AppendLine(" MNT_PG_ID, ")
            strSQL.AppendLine(" MNT_PC_NM, ")
            strSQL.AppendLine(" TRK_YMD, ")
            strSQL.AppendLine(" MNT_YMD, ")
            strSQL.AppendLine(" CHG_YMD, ")
            strSQL.AppendLine(" INPMAN ")
            strSQL.AppendLine(") VALUES (")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_KaisyaCd) + "', ")
            ' The SYUKKA_DATA_NO column receives PI_SyukkaNo. The shipment number passed in
            ' becomes the row's shipment data number.
            strSQL.AppendLine(" " + CStr(PI_SyukkaNo) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JDataNo) + ", ")
            ' JYU_NO is trimmed, then right-aligned with spaces to nine characters. For example,
            ' "123" becomes six spaces followed by 123, and longer values are kept whole. A
            ' Nothing JYU_NO throws here and ends in the Catch with -255.
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuNo.Trim.PadLeft(9)) + "', ")
            strSQL.AppendLine(" " + CStr(PI_JMeiSeq) + ", ")
            strSQL.AppendLine(" " + CStr(PI_UriDataNo) + ", ")
            strSQL.AppendLine(" " + CStr(PI_UriMeiSeq) + ", ")
            strSQL.AppendLine(" " + CStr(PI_UriSur) + ", ")
            strSQL.AppendLine(" " + CStr(PI_UriKin) + ", ")
            ' SOKUDEN_MARK defaults to 0 when the optional argument is omitted.
            strSQL.AppendLine(" " + CStr(PI_SokudenMark) + ", ")
            strSQL.AppendLine(" 'DL18', ")
            strSQL.AppendLine(" '" + SqlQuoteText(gstrTanmatuName) + "', ")
            ' TRK_YMD, MNT_YMD and CHG_YMD all get PI_MntYmd, so a new row starts with identical
            ' registration, maintenance and change dates.
            strSQL.AppendLine(" '" + SqlQuoteText(PI_MntYmd) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_MntYmd) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_MntYmd) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(gstrInpMan) + "' ")
            strSQL.AppendLine(")")

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL.ToString, lngCnt)

            ' A primary-key clash is reported separately, and the message includes the data
            ' number, detail SEQ and shipment number to identify the duplicate. The row count is
            ' not checked for an insert.
            Select Case ErrFlg
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" + vbCrLf + _
                                "(受注出荷履歴　データNo[" + CStr(PI_JDataNo) + "]　" + _
                                               "受注明細SEQ[" + CStr(PI_JMeiSeq) + "]　" + _
                                               "出荷No[" + CStr(PI_SyukkaNo) + "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" + vbCrLf + _
                                "(受注出荷履歴　データNo[" + CStr(PI_JDataNo) + "]　" + _
                                               "受注明細SEQ[" + CStr(PI_JMeiSeq) + "]　" + _
                                               "出荷No[" + CStr(PI_SyukkaNo) + "])"
                    Exit Try
                ' An empty Sucess branch simply leaves the Select so the return value can be set
                ' to 0.
                Case Com01Def.Com01Err.Sucess
                Case Else
                    PO_ErrMsg = "受注出荷履歴の追加に失敗しました。" + vbCrLf + _
                                "(受注出荷履歴　データNo[" + CStr(PI_JDataNo) + "]　" + _
                                               "受注明細SEQ[" + CStr(PI_JMeiSeq) + "]　" + _
                                               "出荷No[" + CStr(PI_SyukkaNo) + "])"
                    Exit Try
            End Select

            Insert_D08_JYU_SYUKKA = 0

        Catch ex As Exception
            Dim frame As StackFrame = New StackTrace().GetFrame(0)
            'エラー内容 :クラス名・関数名
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod().ReflectedType.ToString() & vbCrLf & frame.GetMethod().Name
            GoTo ExitTry
        End Try

ExitTry:

        Return Insert_D08_JYU_SYUKKA

    End Function

    ''' <summary>
    ''' 受注出荷履歴　更新処理（売上後）
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_UriDataNo">売上データNo</param>
    ''' <param name="PI_UriMeiSeq">売上明細SEQ</param>
    ''' <param name="PI_UriSur">売上数量</param>
    ''' <param name="PI_UriKin">売上金額</param>
    ''' <param name="PI_MntYmd">登録日</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>
    ''' 0:成功 -255:失敗
    ''' </returns>
    ''' <remarks>受注出荷履歴　更新処理（売上後）</remarks>
    Private Function Update_D08_JYU_SYUKKA(ByVal PI_KaisyaCd As String _
                                    , ByVal PI_UriDataNo As Integer _
                                    , ByVal PI_UriMeiSeq As Integer _
                                    , ByVal PI_UriSur As Decimal _
                                    , ByVal PI_UriKin As Decimal _
                                    , ByVal PI_MntYmd As String _
                                    , ByRef PO_ErrMsg As String _
                                    ) As Integer

        Dim cnt As Integer
        Dim ErrFlg As Com01Def.Com01Err
        ' Same -255 default. The SQL here is built with plain string concatenation instead of a
        ' StringBuilder.
        Update_D08_JYU_SYUKKA = -255

        Try
            Dim strSQL As String

            PO_ErrMsg = ""

            strSQL = ""
            strSQL &= "UPDATE D08_JYU_SYUKKA "
            strSQL &= "SET "

            ' Only the sold quantity and amount plus the audit columns change. Return totals and
            ' flags are left as they are.
            strSQL &= " URI_SUR = " + CStr(PI_UriSur) + ", "
            strSQL &= " URI_KIN = " + CStr(PI_UriKin) + ", "

            strSQL &= " MNT_YMD = '" & SqlQuoteText(PI_MntYmd) & "', "
            strSQL &= " CHG_YMD = '" & SqlQuoteText(PI_MntYmd) & "', "
            strSQL &= " INPMAN = '" & SqlQuoteText(gstrInpMan) & "', "
            strSQL &= " CNTER = CNTER + 1 "

            strSQL &= "WHERE "
            ' The key is sales data number plus detail SEQ under the company. The company filter
            ' comes from gstrKaiCd, quoted through SqlQuoteText.
            strSQL &= " URI_DATA_NO = " + CStr(PI_UriDataNo) + " AND "
            strSQL &= " MEI_SEQ = " + CStr(PI_UriMeiSeq) + " AND "

            strSQL &= " KAISYA_CD = '" & SqlQuoteText(gstrKaiCd) & "' "

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL, cnt)

            Select Case ErrFlg
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" + vbCrLf + _
                                "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                               "売上明細SEQ[" + CStr(PI_UriMeiSeq) + "])"
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                    ' As in the return update, zero matched rows counts as failure, so the caller
                    ' learns when no history row exists for that sales line.
                    If cnt = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" + vbCrLf + _
                                    "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                                   "売上明細SEQ[" + CStr(PI_UriMeiSeq) + "])"
                        Exit Try
                    End If
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" + vbCrLf + _
                                "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                               "売上明細SEQ[" + CStr(PI_UriMeiSeq) + "])"
                    Exit Try

            End Select

            Update_D08_JYU_SYUKKA = 0

        Catch ex As Exception
            Dim frame As StackFrame = New StackTrace().GetFrame(0)
            'エラー内容 :クラス名・関数名
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod().ReflectedType.ToString() & vbCrLf & frame.GetMethod().Name
            GoTo ExitTry
        End Try

ExitTry:

        Return Update_D08_JYU_SYUKKA

    End Function

    ''' <summary>
    ''' 受注出荷履歴　削除処理（売上データNo指定）
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_UriDataNo">売上データNo</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <param name="PI_UriMeiSeq">売上明細SEQ</param>
    ''' <returns>
    ''' 0:成功 -255:失敗
    ''' </returns>
    ''' <remarks>受注出荷履歴　削除処理（売上データNo指定）</remarks>
    Private Function Delete_D08_JYU_SYUKKA_by_UriDataNo(ByVal PI_KaisyaCd As String _
                                             , ByVal PI_UriDataNo As Integer _
                                             , ByRef PO_ErrMsg As String _
                                             , Optional ByVal PI_UriMeiSeq As Integer = -1) As Integer

        Dim cnt As Integer
        Dim ErrFlg As Com01Def.Com01Err
        ' Returns 0 even when nothing was deleted, because the Sucess branch does not check the
        ' row count.
        Delete_D08_JYU_SYUKKA_by_UriDataNo = -255

        Try
            Dim strSQL As String

            PO_ErrMsg = ""

            strSQL = ""
            strSQL &= "DELETE FROM D08_JYU_SYUKKA "

            strSQL &= "WHERE "
            strSQL &= " URI_DATA_NO = " + CStr(PI_UriDataNo) + " AND "
            ' The default -1 drops the MEI_SEQ condition, deleting every history row for the sales
            ' data number. Any other value deletes one sales line.
            If PI_UriMeiSeq <> -1 Then
                strSQL &= " MEI_SEQ = " + CStr(PI_UriMeiSeq) + " AND "
            End If

            ' Unlike the update method, the delete filters on the PI_KaisyaCd argument, not on
            ' gstrKaiCd.
            strSQL &= " KAISYA_CD = '" & SqlQuoteText(PI_KaisyaCd) & "' "

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL, cnt)

            Select Case ErrFlg
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    ' The message shows the specific SEQ, or 全て when every line of the sales data
                    ' number was targeted.
                    If PI_UriMeiSeq <> -1 Then
                        PO_ErrMsg &= vbCrLf + _
                                "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                               "売上明細SEQ[" + CStr(PI_UriMeiSeq) + "])"
                    Else
                        PO_ErrMsg &= vbCrLf + _
                                    "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                                   "売上明細SEQ[全て])"
                    End If
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。"
                    If PI_UriMeiSeq <> -1 Then
                        PO_ErrMsg &= vbCrLf + _
                                "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                               "売上明細SEQ[" + CStr(PI_UriMeiSeq) + "])"
                    Else
                        PO_ErrMsg &= vbCrLf + _
                                    "(受注出荷履歴　売上データNo[" + CStr(PI_UriDataNo) + "]　" + _
                                                   "売上明細SEQ[全て])"
                    End If
                    Exit Try

            End Select

            Delete_D08_JYU_SYUKKA_by_UriDataNo = 0

        Catch ex As Exception
            Dim frame As StackFrame = New StackTrace().GetFrame(0)
            'エラー内容 :クラス名・関数名
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod().ReflectedType.ToString() & vbCrLf & frame.GetMethod().Name
            GoTo ExitTry
        End Try

ExitTry:

        Return Delete_D08_JYU_SYUKKA_by_UriDataNo

    End Function

    ''' <summary>
    ''' 受注出荷履歴　追加処理　パラメータ（構造体）版
    ''' </summary>
    ''' <param name="PI_JyuSyukka">D08_JYU_SYUKKAレコード</param>
    ''' <param name="PI_MntYmd">登録日</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <returns>
    ''' 0:成功 -255:失敗
    ''' </returns>
    ''' <remarks>受注出荷履歴　追加処理　パラメータ（構造体）版</remarks>
    Public Function Insert_D08_JYU_SYUKKA(ByVal PI_JyuSyukka As gtypJyuSyukka _
                                    , ByVal PI_MntYmd As String _
                                    , ByRef PO_ErrMsg As String _
                                    ) As Integer

        Dim lngCnt As Integer
        Dim ErrFlg As Com01Def.Com01Err
        Dim strSQL As New StringBuilder
        ' This overload takes every column from a gtypJyuSyukka record. It differs from the
        ' private overload only by its parameter list.
        Insert_D08_JYU_SYUKKA = -255

        Try

            PO_ErrMsg = ""

            strSQL.Length = 0
            strSQL.AppendLine("INSERT INTO D08_JYU_SYUKKA ( ")
            strSQL.AppendLine(" KAISYA_CD, ")
            strSQL.AppendLine(" SYUKKA_DATA_NO, ")
            strSQL.AppendLine(" JDATA_NO, ")
            strSQL.AppendLine(" JYU_NO, ")
            strSQL.AppendLine(" JMEI_SEQ, ")
            strSQL.AppendLine(" URI_DATA_NO, ")
            strSQL.AppendLine(" MEI_SEQ, ")
            strSQL.AppendLine(" URI_SUR, ")
            strSQL.AppendLine(" URI_KIN, ")
            strSQL.AppendLine(" START_YMD, ")
            strSQL.AppendLine(" HAIT_YMD, ")
            strSQL.AppendLine(" TOKSK_CD, ")
            strSQL.AppendLine(" GENBA_CD, ")
            strSQL.AppendLine(" DENKU_CD, ")
            strSQL.AppendLine(" SOUKO_CD, ")
            strSQL.AppendLine(" HIN_CD, ")
            strSQL.AppendLine(" HIN_NM1, ")
            strSQL.AppendLine(" KIKAKU, ")
            strSQL.AppendLine(" HIN_SYU_CD, ")
            strSQL.AppendLine(" TANKA, ")
            strSQL.AppendLine(" GENTANKA, ")
            strSQL.AppendLine(" HEN_SUMI_FL, ")
            strSQL.AppendLine(" HEN_SUMI_SUR, ")
            strSQL.AppendLine(" OFF_YMD, ")
            strSQL.AppendLine(" SOKUDEN_MARK, ")
            strSQL.AppendLine(" DEN_FL, ")
            strSQL.AppendLine(" ODOMETER_START, ")
            strSQL.AppendLine(" MNT_PG_ID, ")
            strSQL.AppendLine(" MNT_PC_NM, ")
            strSQL.AppendLine(" TRK_YMD, ")
            strSQL.AppendLine(" MNT_YMD, ")
            strSQL.AppendLine(" CHG_YMD, ")
            strSQL.AppendLine(" INPMAN ")
            strSQL.AppendLine(") VALUES ( ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.KAISYA_CD) + "', ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.SYUKKA_DATA_NO) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.JDATA_NO) + ", ")
            ' Same nine-character right alignment as the private overload, so JYU_NO values stored
            ' by either path compare alike.
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.JYU_NO.Trim.PadLeft(9)) + "', ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.JMEI_SEQ) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.URI_DATA_NO) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.MEI_SEQ) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.URI_SUR) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.URI_KIN) + ", ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.START_YMD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.HAIT_YMD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.TOKSK_CD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.GENBA_CD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.DENKU_CD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.SOUKO_CD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.HIN_CD) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.HIN_NM1) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.KIKAKU) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.HIN_SYU_CD) + "', ")
            ' TANKA and GENTANKA are written inside quotes, unlike the other numeric columns, and
            ' rely on the database converting the text.
            strSQL.AppendLine(" '" + CStr(PI_JyuSyukka.TANKA) + "', ")
            strSQL.AppendLine(" '" + CStr(PI_JyuSyukka.GENTANKA) + "', ")
            '売上数量が0の場合は返却済みとする
            If PI_JyuSyukka.URI_SUR = 0 Then
                strSQL.AppendLine(" 1, ")
                strSQL.AppendLine(" 0, ")
            Else
                strSQL.AppendLine(" 0, ")
                strSQL.AppendLine(" 0, ")
            End If
            strSQL.AppendLine(" '" + SqlQuoteText(PI_JyuSyukka.OFF_YMD) + "', ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.SOKUDEN_MARK) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.DEN_FL) + ", ")
            strSQL.AppendLine(" " + CStr(PI_JyuSyukka.ODOMETER_START) + ", ")
            ' The remaining values follow the same audit pattern as the private overload: program
            ' ID, terminal name, three dates from PI_MntYmd, then the input user.
            strSQL.AppendLine(" 'DL18', ")
            strSQL.AppendLine(" '" + SqlQuoteText(gstrTanmatuName) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_MntYmd) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_MntYmd) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(PI_MntYmd) + "', ")
            strSQL.AppendLine(" '" + SqlQuoteText(gstrInpMan) + "' ")
            strSQL.AppendLine(") ")

            'SQL文実行
            ErrFlg = m_Com01.RunSql(strSQL.ToString, lngCnt)

            Select Case ErrFlg
                ' Duplicate-key messages here identify the row by shipment data number, order data
                ' number and order detail SEQ, the fields this overload receives.
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" + vbCrLf + _
                                "(受注出荷履歴　出荷データNo[" + CStr(PI_JyuSyukka.SYUKKA_DATA_NO) + "]　" + _
                                               "受注データNo[" + CStr(PI_JyuSyukka.JDATA_NO) + "]　" + _
                                               "受注明細SEQ[" + CStr(PI_JyuSyukka.JMEI_SEQ) + "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" + vbCrLf + _
                                "(受注出荷履歴　出荷データNo[" + CStr(PI_JyuSyukka.SYUKKA_DATA_NO) + "]　" + _
                                               "受注データNo[" + CStr(PI_JyuSyukka.JDATA_NO) + "]　" + _
                                               "受注明細SEQ[" + CStr(PI_JyuSyukka.JMEI_SEQ) + "])"
                    Exit Try
                Case Com01Def.Com01Err.Sucess
                Case Else
                    PO_ErrMsg = "受注出荷履歴の追加に失敗しました。" + vbCrLf + _
                                "(受注出荷履歴　出荷データNo[" + CStr(PI_JyuSyukka.SYUKKA_DATA_NO) + "]　" + _
                                               "受注データNo[" + CStr(PI_JyuSyukka.JDATA_NO) + "]　" + _
                                               "受注明細SEQ[" + CStr(PI_JyuSyukka.JMEI_SEQ) + "])"
                    Exit Try
            End Select

            ' Success is set only after a Sucess result. As with the other insert, the affected
            ' row count is not examined.
            Insert_D08_JYU_SYUKKA = 0

        Catch ex As Exception
            Dim frame As StackFrame = New StackTrace().GetFrame(0)
            'エラー内容 :クラス名・関数名
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod().ReflectedType.ToString() & vbCrLf & frame.GetMethod().Name
            GoTo ExitTry
        End Try

ExitTry:

        ' The function returns 0 on success and -255 on any failure, with PO_ErrMsg explaining
        ' which case occurred.
        Return Insert_D08_JYU_SYUKKA

    End Function

End Class
