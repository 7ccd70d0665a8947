' Provides the database reads and writes for sales processing. It locks sales-return rows with an
' optimistic CNTER check and raises CNTER on the sales and order headers. It also updates shipment
' flags on order lines and headers, totals the shipped quantity for one order line, and merges off
' days into shipment history rows. Each method builds its SQL by string concatenation, runs it
' through m_Com01 (one read uses gcnnMain), maps the Com01Err result onto an integer code and
' fills PO_ErrMsg. Every method starts its code at -255 and sets 0 only after all steps pass, so
' any Exit Try or exception returns -255 unless a branch set another code. Update_OffYmd chains
' Select_D08_JYU_SYUKKA_OffYmd, two FK21 helpers and Update_D08_JYU_SYUKKA_OffYmd in that order.
Option Strict Off
Option Explicit On

Imports System.Text

Partial Public Class CLS_D11_Uri

#Region "クラス定数＆変数定義"
#End Region

    ''' <summary>
    ''' 売上返却ヘッダ「行ロック」
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_DataNo">データNo</param>
    ''' <returns>0:正常
    '''         -100:他処理で先に更新されている
    '''         -150:他処理で先に更新されて（明細が）存在しない
    '''         -255:例外エラー
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Lock_D13_URI_HENKYAKU(PI_KaisyaCd As String, PI_DataNo As Integer,
                                          ByRef PO_ErrMsg As String,
                                          Optional PI_OldCnter As Integer = -1,
                                          Optional PI_MeiSeq As Integer = 0) As Integer

        ' RtnCd stays -255 unless a branch below overrides it, so the LockErr and Else branches
        ' both come back as -255, told apart only by their messages.
        Dim RtnCd As Integer = -255
        Dim strSql As String
        Dim rtn As Com01Def.Com01Err
        Dim dsRec As DataSet = Nothing
        Dim strGyo_SyuName As String = ""

        Try
            PO_ErrMsg = ""
            ' UPDLOCK makes SQL Server take an update lock on the matched rows. Outside a
            ' transaction that lock ends with the statement, so it protects later updates only
            ' when this call runs inside a transaction.
            strSql = ""

            'データのロック
            strSql &= "SELECT CNTER FROM D13_URI_HENKYAK WITH (UPDLOCK) "
            strSql &= "WHERE "
            strSql &= " HENK_DATA_NO = " & PI_DataNo & " AND "
            ' A PI_MeiSeq of 0 drops the JMEI_SEQ condition, so every row with this HENK_DATA_NO
            ' and company is selected and locked; any other value narrows the lock to one detail
            ' sequence.
            If 0 <> PI_MeiSeq Then
                strSql &= " JMEI_SEQ = " & PI_MeiSeq & " AND "
            End If
            ' Single quotes are doubled so the company code stays inside its SQL string literal.
            strSql &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            dsRec = New DataSet
            rtn = m_Com01.ExecuteAdapter(strSql, dsRec, "")
            Select Case rtn
                Case Com01Def.Com01Err.Ok
                    'ロックOK、更新対象データ有り
                    If -1 <> PI_OldCnter Then
                        ' A PI_OldCnter of -1 skips this check, and only the first returned row is
                        ' compared. Example: the caller read CNTER 3, another process has since
                        ' saved the row as 4, so 3 <> 4 returns -100 even though the lock itself
                        ' succeeded.
                        If PI_OldCnter <> CType(dsRec.Tables(0).Rows(0).Item("CNTER"), Integer) Then
                            '他処理で先に更新されている
                            RtnCd = -100
                            PO_ErrMsg = "対象の" & strGyo_SyuName & "返却データに対して、他処理から更新が行われています。" & vbNewLine _
                                        & "(売上返却データ" & ChrW(12288) & "返却データNo[" & PI_DataNo & "])"
                            Exit Try
                        End If
                    End If

                ' Inv is handled as the lock succeeding with no matching row, meaning the row was
                ' removed before this call, and the method reports -150.
                Case Com01Def.Com01Err.Inv
                    'ロックOK、更新対象データ無し
                    '他処理で先に更新されて（明細が）存在しない
                    RtnCd = -150
                    PO_ErrMsg = "対象の" & strGyo_SyuName & "返却データは既に削除されています。" & vbNewLine _
                                & "(売上返却データ" & ChrW(12288) & "返却データNo[" & PI_DataNo & "])"
                    Exit Try

                ' LockErr means another process holds the rows; RtnCd is left at -255 with a busy
                ' message.
                Case Com01Def.Com01Err.LockErr
                    'ロックNG
                    PO_ErrMsg = "他の処理で処理中のため更新できません。" & vbNewLine _
                                & "(売上返却データ" & ChrW(12288) & "返却データNo[" & PI_DataNo & "])"
                    Exit Try

                Case Else
                    PO_ErrMsg = "対象の" & strGyo_SyuName & "返却データのロックに失敗しました。" & vbNewLine _
                                & "(売上返却データ" & ChrW(12288) & "返却データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            ' GetFrame(0) of a stack trace created here is this method itself, so the message
            ' carries the declaring type and method name under the exception text; every Catch in
            ' this part uses the same pattern.
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        Finally
            ' Errors from Dispose are swallowed so they cannot replace the return code already
            ' decided.
            Try
                If Not dsRec Is Nothing Then
                    dsRec.Dispose()
                    dsRec = Nothing
                End If
            Catch ex As Exception
                'Nothing
            End Try
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' D08_JYU_SYUKKAより「出荷数」を返却する
    ''' （キー項目以外の他のテーブルデータを取得するメソッドは作成しない。）
    ''' </summary>
    ''' <param name="PI_KaisyaCd"></param>
    ''' <param name="PI_JDataNo"></param>
    ''' <param name="PI_JMeiSeq"></param>
    ''' <param name="PI_UriDataNo"></param>
    ''' <param name="PO_SyukkaCnt_Other"></param>
    ''' <param name="PO_SyukkaSur_Other"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSyukkaSur_OtherDataNo(PI_KaisyaCd As String, PI_JDataNo As Integer, PI_JMeiSeq As Integer, PI_UriDataNo As Integer,
                                              ByRef PO_SyukkaCnt_Other As Integer, ByRef PO_SyukkaSur_Other As Decimal,
                                              ByRef PO_ErrMsg As String) As Integer
        Dim RtnCd As Integer = -255
        Dim strSql As New StringBuilder
        Dim rtn As Com01Def.Com01Err
        Dim dsRec As DataSet = Nothing

        ' Totals the shipments already recorded in D08_JYU_SYUKKA for one order line, leaving out
        ' those tied to PI_UriDataNo. Example: rows with URI_SUR 5 and 2 under other sales numbers
        ' give count 2 and total 7.
        Try
            'クリア
            PO_SyukkaCnt_Other = 0
            PO_SyukkaSur_Other = 0
            PO_ErrMsg = ""

            'SQL文
            strSql.Length = 0
            strSql.AppendLine("SELECT ")
            ' COUNT and SUM without GROUP BY return exactly one row even when nothing matches, and
            ' ISNULL turns the empty SUM (NULL) into 0 so the CDec below always gets a number.
            strSql.AppendLine(" ISNULL(COUNT(D08.SYUKKA_DATA_NO), 0) AS SYUKKA_CNT, ")
            strSql.AppendLine(" ISNULL(SUM(D08.URI_SUR), 0) AS URI_SUR_TOTAL ")
            strSql.AppendLine("FROM ")
            strSql.AppendLine(" D08_JYU_SYUKKA AS D08 ")
            strSql.AppendLine("WHERE ")
            strSql.AppendLine(" D08.JDATA_NO = " & PI_JDataNo & " AND")
            strSql.AppendLine(" D08.JMEI_SEQ = " & PI_JMeiSeq & " AND")
            ' Rows whose URI_DATA_NO is NULL also fail this <> comparison under SQL null rules, so
            ' they are left out along with those equal to PI_UriDataNo.
            strSql.AppendLine(" D08.URI_DATA_NO <> " & PI_UriDataNo & " AND")
            ' The company filter here comes from the global gstrKaiCd, and PI_KaisyaCd is not read
            ' anywhere in this method.
            strSql.AppendLine(" D08.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' ")

            dsRec = New DataSet
            ' Runs on gcnnMain, whereas every other query in this part goes through m_Com01.
            rtn = gcnnMain.ExecuteAdapter(strSql.ToString, dsRec, "")
            Select Case rtn
                Case Com01Def.Com01Err.Ok
                    'データセットテーブルへ退避
                    With dsRec.Tables(0).Rows(0)
                        ' With Option Strict Off the COUNT value is converted to Integer
                        ' implicitly.
                        PO_SyukkaCnt_Other = .Item("SYUKKA_CNT")
                        PO_SyukkaSur_Other = CDec(.Item("URI_SUR_TOTAL"))
                    End With

                ' Inv returns 0 with both outputs still at their cleared value of 0.
                Case Com01Def.Com01Err.Inv
                    'データ無し
                    RtnCd = 0
                    Exit Try

                Case Else
                    'エラー
                    PO_ErrMsg = "受注出荷履歴の読み込みに失敗しました。"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        Finally
            Try
                If Not dsRec Is Nothing Then
                    dsRec.Dispose()
                    dsRec = Nothing
                End If
            Catch ex As Exception
                'Nothing
            End Try
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 出荷バックヤードテーブル（出荷数）のT/B退避分を加算する
    ''' </summary>
    ''' <param name="PI_BdLst">
    ''' 返却バックヤードテーブルのT/B退避分
    ''' （返却データサーチにより取得した明細分）
    ''' </param>
    ''' <param name="PI_JDataNo">受チェックをする明細の受注データNo</param>
    ''' <param name="PI_JMeiSeq">受チェックをする明細の受注明細SEQ</param>
    ''' <param name="PO_SyukkaCnt_MyBd">出荷数（件数）</param>
    ''' <param name="PO_SyukkaSur_MyBd">出荷数</param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSyukkaSur_MyBd(ByRef PI_BdLst As List(Of gtypUriBd), PI_JDataNo As Integer, PI_JMeiSeq As Integer,
                                       ByRef PO_SyukkaCnt_MyBd As Integer, ByRef PO_SyukkaSur_MyBd As Decimal,
                                       ByRef PO_ErrMsg As String) As Integer

        Dim RtnCd As Integer = -255
        Dim ii As Integer

        Try
            'クリア
            PO_SyukkaCnt_MyBd = 0
            ' Outputs are cleared first, so an empty list returns 0 with count and total both 0.
            PO_SyukkaSur_MyBd = 0
            PO_ErrMsg = ""

            ' Counts only lines not marked Del whose JDATA_NO and JMEI_SEQ match. Example: three
            ' lines for the same order line with SUR 5, 3 and 4, where the 4 is flagged Del, give
            ' count 2 and total 8.
            For ii = 0 To PI_BdLst.Count - 1
                '削除データでなく、受注データNo、明細SEQが一致するデータ
                If PI_BdLst(ii).KousinSiji <> enmKouSiji.Del AndAlso
                                PI_BdLst(ii).JDATA_NO = PI_JDataNo AndAlso
                                PI_BdLst(ii).JMEI_SEQ = PI_JMeiSeq Then
                    '数
                    PO_SyukkaCnt_MyBd += 1
                    '合計数量
                    PO_SyukkaSur_MyBd += PI_BdLst(ii).SUR
                Else
                    'スルー
                End If
            Next ii

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 売上データヘッダ「CNTER更新」
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_DataNo">売上データヘッダデータナンバー</param>
    ''' <returns>0:正常
    '''         -255:例外エラー
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Update_D11_URI_HD_Cnter(PI_KaisyaCd As String, PI_DataNo As Integer, ByRef PO_ErrMsg As String) As Integer

        Dim RtnCd As Integer = -255
        Dim strSql As String
        Dim RecCnt As Integer
        Dim rtn As Com01Def.Com01Err

        Try
            PO_ErrMsg = ""
            strSql = ""

            '更新
            strSql &= "UPDATE D11_URI_HD SET "
            ' Adding 1 to CNTER changes the value readers keep for an optimistic check, so any
            ' later compare against a saved counter, like the one in Lock_D13_URI_HENKYAKU, sees
            ' the row as changed.
            strSql &= " CNTER = (CNTER + 1) "
            strSql &= "WHERE "
            strSql &= " DATA_NO = " & PI_DataNo & " AND "
            strSql &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "
            rtn = m_Com01.RunSql(strSql, RecCnt)
            Select Case rtn
                ' Ok with RecCnt 0 means no header matched the data number and company; that is
                ' treated as a failure and returns -255 with its own message.
                Case Com01Def.Com01Err.Ok
                    '更新OK
                    If 0 <> RecCnt Then
                        '■更新OK
                        Exit Select
                    Else
                        '更新データなし
                        PO_ErrMsg = "更新データがありませんでした。" & vbNewLine _
                                    & "(売上データヘッダ" & ChrW(12288) & "データNo[" & PI_DataNo & "])"
                        Exit Try
                    End If

                ' LockErr from RunSql gets a separate busy message, but it returns -255 just like
                ' any other failure.
                Case Com01Def.Com01Err.LockErr
                    'ロックNG
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine _
                                & "(売上データヘッダ" & ChrW(12288) & "データNo[" & PI_DataNo & "])"
                    Exit Try

                Case Else
                    '更新失敗
                    PO_ErrMsg = "売上データヘッダの更新に失敗しました。" & vbNewLine _
                                & "(売上データヘッダ" & ChrW(12288) & "データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 受注データヘッダ「CNTER更新」
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_JDataNo">受注データNo</param>
    ''' <returns>0:正常
    '''         -255:例外エラー
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Update_D06_JYU_HD(PI_KaisyaCd As String, PI_JDataNo As Integer, ByRef PO_ErrMsg As String) As Integer

        Dim RtnCd As Integer = -255
        Dim strSql As String
        Dim RecCnt As Integer
        Dim rtn As Com01Def.Com01Err

        Try
            PO_ErrMsg = ""
            strSql = ""

            '更新
            strSql &= "UPDATE D06_JYU_HD SET "
            ' Same counter bump as the sales header, applied to the order header keyed by
            ' JDATA_NO.
            strSql &= " CNTER = (CNTER + 1) "
            strSql &= "WHERE "
            strSql &= " JDATA_NO = " & PI_JDataNo & " AND "
            strSql &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "
            rtn = m_Com01.RunSql(strSql, RecCnt)
            Select Case rtn
                ' A zero row count means no order header exists for this JDATA_NO and company, and
                ' it returns -255.
                Case Com01Def.Com01Err.Ok
                    '更新OK
                    If 0 <> RecCnt Then
                        '■更新OK
                        Exit Select
                    Else
                        '更新データなし
                        PO_ErrMsg = "更新データがありませんでした。" & vbNewLine _
                                    & "(受注データヘッダ" & ChrW(12288) & "データNo[" & PI_JDataNo & "])"
                        Exit Try
                    End If

                Case Com01Def.Com01Err.LockErr
                    'ロックNG
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine _
                                & "(受注データヘッダ" & ChrW(12288) & "データNo[" & PI_JDataNo & "])"
                    Exit Try

                Case Else
                    '更新失敗
                    PO_ErrMsg = "受注データヘッダの更新に失敗しました。" & vbNewLine _
                                & "(受注データヘッダ" & ChrW(12288) & "データNo[" & PI_JDataNo & "])"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 受注データボディ「SYUKKA_FL更新」
    ''' </summary>
    ''' <param name="PI_KaisyaCd"></param>
    ''' <param name="PI_JDataNo"></param>
    ''' <param name="PI_JMeiSeq"></param>
    ''' <param name="PI_SyukkaFl"></param>
    ''' <param name="PI_MntYmd"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update_D07_JYU_BD(PI_KaisyaCd As String, PI_JDataNo As Integer, PI_JMeiSeq As Integer,
                                      PI_SyukkaFl As FKDef.genmSyukkaFl, PI_MntYmd As String,
                                      ByRef PO_ErrMsg As String) As Integer

        Dim RtnCd As Integer = -255
        Dim strSql As String
        Dim RecCnt As Integer
        Dim rtn As Com01Def.Com01Err

        Try
            PO_ErrMsg = ""
            strSql = ""

            '更新
            strSql &= "UPDATE D07_JYU_BD SET "
            ' The enum is concatenated as its numeric value, so SYUKKA_FL receives the underlying
            ' number.
            strSql &= " SYUKKA_FL = " & PI_SyukkaFl & ", "
            strSql &= " MNT_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', "
            ' MNT_YMD and CHG_YMD both receive the same PI_MntYmd string, and INPMAN comes from
            ' the shared FK01.gstrInpMan rather than from a parameter.
            strSql &= " CHG_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', "
            strSql &= " INPMAN = '" & Replace(FK01.gstrInpMan, "'", "''") & "', "
            strSql &= " CNTER = (CNTER + 1) "
            strSql &= "WHERE "
            strSql &= " JDATA_NO = " & PI_JDataNo & " AND "
            strSql &= " JMEI_SEQ = " & PI_JMeiSeq & " AND "
            strSql &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "
            rtn = m_Com01.RunSql(strSql, RecCnt)
            Select Case rtn
                Case Com01Def.Com01Err.Ok
                    ' Zero rows updated means no line exists for this JDATA_NO and JMEI_SEQ, and
                    ' it fails with -255.
                    If 0 <> RecCnt Then
                        Exit Select
                    Else
                        PO_ErrMsg = "更新データがありませんでした。" & vbNewLine _
                                    & "(受注データボディ" & ChrW(12288) & "データNo[" & PI_JDataNo & "]" & ChrW(12288) & "明細SEQ[" & PI_JMeiSeq & "])"
                        Exit Try
                    End If

                Case Com01Def.Com01Err.LockErr
                    'ロックNG
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine _
                                & "(受注データボディ" & ChrW(12288) & "データNo[" & PI_JDataNo & "]" & ChrW(12288) & "明細SEQ[" & PI_JMeiSeq & "])"
                    Exit Try

                Case Else
                    '更新失敗
                    PO_ErrMsg = "受注データボディの更新に失敗しました。" & vbNewLine _
                                & "(受注データボディ" & ChrW(12288) & "データNo[" & PI_JDataNo & "]" & ChrW(12288) & "明細SEQ[" & PI_JMeiSeq & "])"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 受注データヘッダ「 SYUKKA_ALL_FL更新」
    ''' </summary>
    ''' <param name="PI_KaisyaCd"></param>
    ''' <param name="PI_JDataNo"></param>
    ''' <param name="PI_MntYmd"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update_D06_JYU_HD_SyukkaAllFl(PI_KaisyaCd As String, PI_JDataNo As Integer,
                                                  PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer
        Dim RtnCd As Integer = -255
        Dim rtn As Com01Def.Com01Err
        Dim strSql As New StringBuilder
        Dim RecCnt As Integer

        Try
            PO_ErrMsg = ""
            strSql.Length = 0

            ' UPDATE ... FROM joins the header with the one-row aggregate JB; JB has no join
            ' condition, so its single row applies to the header picked by the outer WHERE.
            strSql.AppendLine("UPDATE D06_JYU_HD SET ")
            strSql.AppendLine(" SYUKKA_ALL_FL =  ")
            ' Flags 1,1,1 on three counted lines give count 3 and sum 3, so the header gets 1;
            ' flags 1,0,1 give 3 and 2, so it gets 0. When no line qualifies, COUNT is 0 and SUM
            ' is NULL, the comparison is not true and ELSE writes 0.
            strSql.AppendLine("  (CASE WHEN (JB.JMEI_SEQ_Cnt = JB.SYUKKA_FL_Sum) THEN 1 ELSE 0 END), ")
            strSql.AppendLine(" MNT_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" INPMAN = '" & Replace(FK01.gstrInpMan, "'", "''") & "' ")

            strSql.AppendLine("FROM ")
            strSql.AppendLine(" ( ")
            strSql.AppendLine("  SELECT ")
            strSql.AppendLine("   COUNT(JMEI_SEQ) AS JMEI_SEQ_Cnt, ")
            strSql.AppendLine("   SUM(SYUKKA_FL) as SYUKKA_FL_Sum ")
            strSql.AppendLine("  FROM D07_JYU_BD ")
            strSql.AppendLine("  WHERE ")
            strSql.AppendLine("   JDATA_NO = " & PI_JDataNo & " AND ")
            ' Only lines whose GYO_SYU_FL equals the numeric value of enmGyoSyuFl.SyouHin and
            ' whose DENKU_CD is in the listed codes are counted; all other lines have no effect on
            ' the flag.
            strSql.AppendLine("   GYO_SYU_FL = " & enmGyoSyuFl.SyouHin & "  AND ")
            strSql.Append("   DENKU_CD IN (")
            'D06だと、1件しか取得できないケースがある。
            strSql.Append("'410',")
            strSql.Append("'412',")
            strSql.Append("'413',")
            strSql.Append("'420',")
            strSql.Append("'422',")
            strSql.AppendLine("'423') AND  ")
            strSql.AppendLine("   KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")
            strSql.AppendLine(" ) AS JB ")

            strSql.AppendLine("WHERE ")
            strSql.AppendLine(" JDATA_NO = " & PI_JDataNo & " AND ")
            ' The inner query uses the same JDATA_NO and company, so the aggregate always
            ' describes the header being updated.
            strSql.AppendLine(" KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            rtn = m_Com01.RunSql(strSql.ToString, RecCnt)
            Select Case rtn
                Case Com01Def.Com01Err.Ok
                    '更新OK
                    If 0 <> RecCnt Then
                        '■更新OK
                        Exit Select
                    Else
                        '更新データなし
                        PO_ErrMsg = "更新データがありませんでした。" & vbNewLine _
                                    & "(受注データヘッダ" & ChrW(12288) & "データNo[" & PI_JDataNo & "])"
                        Exit Try
                    End If

                Case Com01Def.Com01Err.LockErr
                    'ロックNG
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine _
                                & "(受注データヘッダ" & ChrW(12288) & "データNo[" & PI_JDataNo & "])"
                    Exit Try

                Case Else
                    '更新失敗
                    PO_ErrMsg = "受注データボディの更新に失敗しました。" & vbNewLine _
                                & "(受注データヘッダ" & ChrW(12288) & "データNo[" & PI_JDataNo & "])"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

#Region "稼動日を統合"

    ''' <summary>
    ''' 稼動日統一（出荷バックヤードテーブル）
    ''' </summary>
    ''' <param name="PI_SyukkaDataNo"></param>
    ''' <param name="PI_UriBd"></param>
    ''' <param name="PI_MntYmd"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Update_OffYmd(PI_SyukkaDataNo As Integer, ByRef PI_UriBd As gtypUriBd, PI_MntYmd As String,
                                   ByRef PO_ErrMsg As String) As Integer
        Dim RtnCd As Integer = -255
        Dim OFF_YMD As New List(Of String)
        Dim UpdOFF_YMD As String = ""

        Try
            ' The read must come first, because the final write replaces OFF_YMD outright and
            ' would otherwise drop days already stored on the row. Each helper fills PO_ErrMsg
            ' itself when it fails.
            PO_ErrMsg = ""

            '出荷受注履歴データより休止日を取得
            If 0 <> Select_D08_JYU_SYUKKA_OffYmd(PI_SyukkaDataNo, OFF_YMD, PO_ErrMsg) Then
                '取得に失敗
                Exit Try
            End If

            '納品期間範囲内でトリム
            If OFF_YMD.Count > 0 Then
                ' Skipped when the history row has no off days; otherwise the list goes in with
                ' the detail line's KIKAN_FROM and KIKAN_TO. FK21.OffYmdLstUnion then combines
                ' PI_UriBd.OFF_YMD_Lst with that list into UpdOFF_YMD, the single string that is
                ' written back.
                Call FK21.Trim_OffYmdLst_InRange(OFF_YMD, PI_UriBd.KIKAN_FROM, PI_UriBd.KIKAN_TO)
            End If

            '月締処理の備考データと出荷受注履歴データの休止日を統合
            Call FK21.OffYmdLstUnion(PI_UriBd.OFF_YMD_Lst, OFF_YMD, UpdOFF_YMD)

            '出荷受注履歴データを更新
            If 0 <> Update_D08_JYU_SYUKKA_OffYmd(PI_SyukkaDataNo, UpdOFF_YMD, PI_MntYmd, PO_ErrMsg) Then
                '更新失敗
                Exit Try
            End If

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 出荷受注履歴データ「休止日」取得
    ''' </summary>
    ''' <param name="PI_SyukkaDataNo"></param>
    ''' <param name="PI_OFF_YMD"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns>0:正常 -255:例外エラー</returns>
    ''' <remarks></remarks>
    Private Function Select_D08_JYU_SYUKKA_OffYmd(PI_SyukkaDataNo As Integer,
                                                  PI_OFF_YMD As List(Of String),
                                                  ByRef PO_ErrMsg As String) As Integer

        Dim RtnCd As Integer = -255
        Dim strSql As String
        Dim dsRec As DataSet = Nothing
        Dim ii As Integer

        Try
            ' The caller's list starts empty, and entries are added only after the read succeeds.
            PI_OFF_YMD.Clear()
            PO_ErrMsg = ""
            strSql = ""
            strSql &= "SELECT "
            strSql &= " OFF_YMD "
            strSql &= "FROM "
            strSql &= " D08_JYU_SYUKKA "
            strSql &= "WHERE "
            strSql &= " SYUKKA_DATA_NO = " & PI_SyukkaDataNo & " AND "
            ' The company filter comes from the global gstrKaiCd, not from a parameter.
            strSql &= " KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' "

            dsRec = New DataSet
            ' Only a negative result counts as failure here; any other result goes on to the row
            ' count check, where zero rows just leaves the list empty.
            If 0 > m_Com01.ExecuteAdapter(strSql, dsRec, "") Then
                '取得失敗
                PO_ErrMsg = "受注出荷履歴データの休止日の読み込みに失敗しました。"
                Exit Try
            End If

            '休止日をList(Of String)に格納
            If 0 < dsRec.Tables(0).Rows.Count Then
                ' Only the first row is read. A blank OFF_YMD adds nothing; otherwise the trimmed
                ' text is split on single spaces, so two space-separated dates give two entries. A
                ' NULL column cannot be cast to String here and ends in the Catch with -255.
                If "" <> CType(dsRec.Tables(0).Rows(0).Item("OFF_YMD"), String).Trim Then
                    Dim arr() As String = CType(dsRec.Tables(0).Rows(0).Item("OFF_YMD"), String).Trim.Split(" "c)
                    For ii = 0 To arr.Length - 1
                        PI_OFF_YMD.Add(arr(ii))
                    Next
                End If
            End If

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

    ''' <summary>
    ''' 出荷受注履歴データ「休止日」更新
    ''' </summary>
    ''' <param name="PI_SyukkaDataNo"></param>
    ''' <param name="PI_OFF_YMD"></param>
    ''' <param name="PI_MntYmd"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns>0:正常 -255:例外エラー</returns>
    ''' <remarks></remarks>
    Private Function Update_D08_JYU_SYUKKA_OffYmd(PI_SyukkaDataNo As Integer, PI_OFF_YMD As String,
                                                  PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer
        Dim RtnCd As Integer = -255
        Dim rtn As Com01Def.Com01Err
        Dim strSql As New StringBuilder
        Dim RecCnt As Integer

        Try
            PO_ErrMsg = ""
            strSql.Length = 0

            strSql.AppendLine("UPDATE D08_JYU_SYUKKA ")
            strSql.AppendLine("SET ")
            ' The given off-day string replaces the previous value completely.
            strSql.AppendLine(" OFF_YMD = '" & Replace(PI_OFF_YMD, "'", "''") & "', ")
            ' Every call writes the fixed 'DL18' as MNT_PG_ID and the global gstrTanmatuName as
            ' MNT_PC_NM.
            strSql.AppendLine(" MNT_PG_ID = 'DL18', ")
            strSql.AppendLine(" MNT_PC_NM = '" & Replace(gstrTanmatuName, "'", "''") & "', ")
            strSql.AppendLine(" MNT_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" CHG_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            strSql.AppendLine(" INPMAN = '" & Replace(FK01.gstrInpMan, "'", "''") & "', ")
            ' CNTER is raised so readers holding the old counter see the row as changed.
            strSql.AppendLine(" CNTER = CNTER + 1 ")
            strSql.AppendLine("WHERE ")
            strSql.AppendLine(" SYUKKA_DATA_NO = " & PI_SyukkaDataNo & " AND ")
            ' The company comes from FK01.gstrKaiCd, so only a row of the globally set company can
            ' match.
            strSql.AppendLine(" KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' ")

            rtn = m_Com01.RunSql(strSql.ToString, RecCnt)
            Select Case rtn
                Case Com01Def.Com01Err.Ok
                    ' Zero rows updated, for example when the history row was deleted after it was
                    ' read, fails with -255.
                    If 0 <> RecCnt Then
                        Exit Select
                    Else
                        PO_ErrMsg = "更新データがありませんでした。" & vbNewLine _
                                    & "(受注出荷履歴" & ChrW(12288) & "出荷データNo[" & PI_SyukkaDataNo & "])"
                        Exit Try
                    End If

                Case Com01Def.Com01Err.LockErr                          'ロックエラー
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine _
                                & "(受注出荷履歴" & ChrW(12288) & "出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try

                Case Else
                    '更新失敗
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" & vbNewLine _
                                & "(受注出荷履歴" & ChrW(12288) & "出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try
            End Select

            RtnCd = 0

        Catch ex As Exception
            '例外エラー
            Dim frm As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & frm.GetMethod.ReflectedType.ToString & vbNewLine & frm.GetMethod.Name
        End Try

        Return RtnCd
    End Function

#End Region

End Class
