' Prepares the automatic continuation run that turns shipment data into sales data. Initialize
' binds the sales and collection classes and loads the tax category table, the slip category list
' and the consumption tax item code into module fields that later steps share. ReadSyukkaData then
' drives the work table WF34_TOKSK in a fixed order: it clears this terminal's rows, inserts one
' row per selected customer, computes each customer's previous closing date, and reads shipment
' rows into a list while a cancellable progress form is shown. The functions return 0 on success
' and -255 on failure, with the reason in PO_ErrMsg wherever the code sets one. Some return 15
' when nothing qualifies, and ReadSyukkaData returns 100 on cancel. Delete and update statements
' filter by the terminal id, so a run only removes or changes rows that carry its own terminal id.
Partial Public Module FK23Uri

    '----以下の定数は売上データ作成時に使用----2011/05/06
    Private Const C_DENPYOUZEI_HINMEI As String = "消費税"
    Private Const C_AKAMEISAI_BIKOU As String = "前月分"
#Region "初期処理と自動継続処理"

    'クラスモジュール
    Private m_clsUri As CLS_D11_Uri
    Private m_clsKaisyu As CLS_M23_Kaisyu

    '売上更新
    Private m_Kazei() As MDL_FK14.gtypFK14Kazei

    ''' <summary>
    ''' Slip category list for code "5", filled by Initialize; a loader result of 15 is reported as
    ''' too few master rows.
    ''' </summary>
    Private m_DenkuUriAll() As FK07.gtypFK07Denku

    ''' <summary>
    ''' Created once when the module loads; as module fields they keep their contents between calls
    ''' until some code clears them.
    ''' </summary>
    Private m_UpdHdLst As New List(Of CLS_D11_Uri.gtypUriHd)
    Private m_DelHdLst As New List(Of CLS_D11_Uri.gtypUriHd)
    Private m_AkaHdLst As New List(Of CLS_D11_Uri.gtypUriHd)
    Private m_SeqskLst As New List(Of FK23Uri.gtypToksk)

    '消費税品名
    Private m_sHinSyuCd_Zei As String = ""

    Private m_JyuCnterLst As New List(Of FK23Uri.typJyuCnter)

    'ProgressForm用の定数----2011/04/22----------------------------------------------
    Private Const C_BIKOU_SUMI_TOKSK_KESSAN As String = "前回ご請求済み"
    ''' <summary>
    ''' Progress titles; ReadSyukkaData passes the first two of them to its progress form, in this
    ''' order.
    ''' </summary>
    Private Const C_NOTICE_CALC_PRESIMEYMD As String = "各得意先の前回締日の算出"
    Private Const C_NOTICE_READ_SYUKKADATA As String = "自動継続対象データの読み込み"
    Private Const C_NOTICE_EDIT_URIDATA As String = "登録用売上データの編集"
    Private Const C_NOTICE_CHECK_JYU_WARIKOMI As String = "受注データの割り込み更新チェック"
    Private Const C_NOTICE_CHECK_TOKSK_KESSAN As String = "得意先決算データのチェック"
    Private Const C_NOTICE_INSERT_URIDATA As String = "売上データの登録"
    '-------------------------------------------------------------------------------------

    Public Function Initialize(ByRef PI_clsUri As CLS_D11_Uri,
                               ByRef PI_clsKaisyu As CLS_M23_Kaisyu,
                               ByRef PO_ErrMsg As String) As Integer



        Dim iRtn As Integer
        ' Stays -255 unless every load below succeeds; each early Exit Function returns it.
        Initialize = -255

        Try
            PO_ErrMsg = ""

            If PI_clsUri Is Nothing Then
                m_clsUri = New CLS_D11_Uri(FK01.gcnnMain)
            Else
                m_clsUri = PI_clsUri
            End If

            If PI_clsKaisyu Is Nothing Then
                m_clsKaisyu = New CLS_M23_Kaisyu(FK01.gcnnMain)
            Else
                m_clsKaisyu = PI_clsKaisyu
            End If

            '課税区分マスタの読込とセット
            iRtn = MDL_FK14.FK14_SetKazeiInfo(m_Kazei, PO_ErrMsg)
            If iRtn <> 0 Then
                If iRtn = 15 Then
                    PO_ErrMsg = "システムエラーです。" & vbCrLf & "（課税区分マスタのデータが空です。）"
                End If
                Exit Function
            End If

            '伝区情報のマスタ読込とセット
            iRtn = FK07.FK07_SetDenkuLst("5", m_DenkuUriAll, Nothing, PO_ErrMsg, 1, "", False)
            If iRtn <> 0 Then
                If iRtn = 15 Then
                    PO_ErrMsg = "システムエラーです。" & vbCrLf & "（伝区マスタのデータが不足しています。）"
                End If
                Exit Function
            End If


            '消費税の品名コード取得
            iRtn = FK02.FK02_Search_Hin(FK01.gunyZEI_CD, False, Nothing, FK02.FK02Siyokbn.SiyoAll)
            If iRtn = 0 Then
                m_sHinSyuCd_Zei = FK02.gusrFK02_Hin.HIN_SYU_CD
            ElseIf iRtn < 0 Then
                Exit Function
            End If

            Initialize = 0

        Catch ex As Exception
            ' A StackTrace created here has the current method as frame 0, so the message ends
            ' with this module's type name and method name.
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name

        End Try

    End Function

    ''' <summary>
    ''' Rebuilds this terminal's work rows and reads the shipment rows for the conditions into
    ''' PO_DataLst. Returns 0 with at least one row, 15 when no customer or shipment row qualifies,
    ''' 100 on cancel and -255 otherwise. PO_DataLst must already exist, because it is cleared, not
    ''' created.
    ''' </summary>
    Public Function ReadSyukkaData(ByVal PI_OwnerForm As Form,
                                   ByVal PI_KeizokuJoken As gtypKeizokuJoken,
                                   ByRef PO_DataLst As List(Of gtypSyukkaData),
                                   ByRef PO_ErrMsg As String) As Integer

        Dim iRtn As Integer
        Dim sSql As String
        Dim ds As DataSet = Nothing
        ' A single buffer reused for every row; SetToStruct_SyukkaData fills it before each Add.
        Dim KesikomiInfo As New FK23Uri.gtypSyukkaData

        '--------------------追加 2011/04/22------------------------------
        Dim fComPrc As FRM_COM09_001 = Nothing
        ' The first ShowProgress argument follows this order: 0 for the three work-table steps, 1
        ' for reading rows.
        Dim sTitle As String() =
            {C_NOTICE_CALC_PRESIMEYMD, _
             C_NOTICE_READ_SYUKKADATA}
        '-----------------------------------------------------------------------

        ReadSyukkaData = -255

        Try
            '初期化
            PO_DataLst.Clear()
            PO_ErrMsg = ""

            fComPrc = New FRM_COM09_001(PI_OwnerForm, True, sTitle)

            '過去の自動継続処理ワークの一括削除
            iRtn = DeleteTable_WF34_TOKSK(PO_ErrMsg)
            If iRtn <> 0 Then
                Exit Function
            End If

            'フォームでチェックされた得意先に関する情報を仮登録
            fComPrc.ShowProgress(0, 1, 3)
            ' 15 means no customer matched and is passed on as 15; other failures return -255 with
            ' the callee's message.
            iRtn = Insert_WF34_TOKSK(PI_KeizokuJoken, PO_ErrMsg)
            If iRtn <> 0 Then
                If iRtn = 15 Then
                    ReadSyukkaData = 15
                End If
                Exit Function
            End If

            '採用する前回締日の入力(WF34_TOKSKのPreSimeDD～PreSimeYmd_with_ChuHonKet)
            fComPrc.ShowProgress(0, 2, 3)
            ' Fills the previous closing date columns of the rows inserted just above, so it has
            ' to follow the insert.
            iRtn = Update_WF34_TOKSK(PI_KeizokuJoken.SIME_YMD, PO_ErrMsg)
            If iRtn <> 0 Then
                Exit Function
            End If

            fComPrc.ShowProgress(0, 3, 3)
            '出荷データを帳合先別に読んでデータセット作成
            '(自動継続処理ワークの各労務コードを読みにいってる)
            sSql = MakeSqlRead_SyukkaData(PI_KeizokuJoken)
            ds = New DataSet

            '対象データがない場合は 15 とする
            Select Case FK01.gcnnMain.ExecuteAdapter(sSql, ds, "")
                Case Com01Def.Com01Err.Inv
                    ReadSyukkaData = 15
                    Exit Function
                Case Com01Def.Com01Err.Normal
                    '正常
                Case Else
                    PO_ErrMsg = "出荷データの読み込みに失敗しました。"
                    Exit Function
            End Select

            'ProgressBar制御
            fComPrc.ShowProgress(1, 0, ds.Tables(0).Rows.Count)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1

                'データセットをコレクション（クラスの構造体）に格納
                iRtn = SetToStruct_SyukkaData(ds.Tables(0).Rows(i), PI_KeizokuJoken.SIME_YMD, KesikomiInfo, PO_ErrMsg)
                If iRtn <> 0 Then '異常
                    Exit Function
                End If

                'コレクションに追加
                PO_DataLst.Add(KesikomiInfo)

                'ProgressBar制御
                fComPrc.ShowProgress(1, i + 1, ds.Tables(0).Rows.Count)

                '中止のチェック
                Application.DoEvents()
                If fComPrc.CancelClicked Then
                    ReadSyukkaData = 100
                    Exit Function
                End If

            Next i

            ' Covers a read that succeeded but produced no stored rows.
            If PO_DataLst.Count = 0 Then
                ReadSyukkaData = 15
                Exit Function
            End If

            '正常終了
            ReadSyukkaData = 0

        Catch ex As Exception
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
            Exit Function
        Finally
            'データセット破棄
            Try
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            Catch ex As Exception

            End Try
            '-----------------------------------------------
            'Progress破棄
            Try
                ' The progress form is closed on every exit path, including cancel, early returns
                ' and exceptions.
                If fComPrc IsNot Nothing Then
                    fComPrc.Close()
                    fComPrc = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try

    End Function

    ''' <summary>
    ''' Deletes every work row that carries this terminal's id, for any company code. Deleting zero
    ''' rows counts as success.
    ''' </summary>
    Public Function DeleteTable_WF34_TOKSK(ByRef PO_ErrMsg As String) As Integer

        Dim cm As New System.Text.StringBuilder
        Dim Com01ErrWk As Com01Def.Com01Err

        DeleteTable_WF34_TOKSK = -255

        Try

            PO_ErrMsg = ""
            cm.Length = 0
            cm.AppendLine("DELETE FROM WF34_TOKSK ")
            ' Single quotes are doubled so the terminal id stays inside the SQL string literal;
            ' the other statements quote their values the same way.
            cm.AppendLine(" WHERE TANID = '" & Replace(FK01.gstrTanmatu, "'", "''") & "' ")

            Select Case FK01.gcnnMain.RunSql(cm.ToString)
                Case Com01Def.Com01Err.Normal
                ' LockErr means the rows are held by a run on this or another terminal.
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他端末もしくは自端末で処理中のため、全件削除処理ができませんでした。" & vbCrLf & "(自動継続処理ワーク)"
                    Exit Function
                Case Else
                    PO_ErrMsg = "自動継続処理ワークの全件削除に失敗しました。"
                    Exit Function
            End Select

            DeleteTable_WF34_TOKSK = 0

        Catch ex As Exception
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' 自動継続処理ワークの追加(1得意先1データ)
    ''' </summary>
    Public Function Insert_WF34_TOKSK(
                                      ByVal PI_KeizokuJoken As gtypKeizokuJoken,
                                      ByRef PO_ErrMsg As String) As Integer

        Dim cm As New System.Text.StringBuilder
        Dim iAffectedCnt As Integer
        Dim Com01ErrWk As Com01Def.Com01Err

        ' Filled by a single INSERT…SELECT, so every customer row goes in through one statement.
        Insert_WF34_TOKSK = -255

        Try
            PO_ErrMsg = ""
            cm.Length = 0
            cm.AppendLine("INSERT INTO WF34_TOKSK (")
            cm.AppendLine(" TANID, ")
            cm.AppendLine(" KAISYA_CD, ")
            cm.AppendLine(" SEQSK_CD, ")
            cm.AppendLine(" SIME_YMD1, ")
            cm.AppendLine(" KAISYU_CD1, ")
            cm.AppendLine(" CHUKET_MD, ")
            cm.AppendLine(" CHUKET_KAISYU_CD, ")
            cm.AppendLine(" HONKET_MD, ")
            cm.AppendLine(" HONKET_KAISYU_CD, ")
            cm.AppendLine(" SimeDD ")
            cm.AppendLine(") ")
            cm.AppendLine("SELECT ")
            cm.AppendLine(" '" & Replace(FK01.gstrTanmatu, "'", "''") & "', ")
            cm.AppendLine(" '" & Replace(FK01.gstrKaiCd, "'", "''") & "', ")
            cm.AppendLine(" M32.TOKSK_CD, ")
            cm.AppendLine(" M32.SIME_YMD1, ")
            cm.AppendLine(" M32.KAISYU_CD1, ")
            cm.AppendLine(" M32.CHUKET_MD, ")
            cm.AppendLine(" M32.CHUKET_KAISYU_CD, ")
            cm.AppendLine(" M32.HONKET_MD, ")
            cm.AppendLine(" M32.HONKET_KAISYU_CD, ")
            ' SimeDD is the closing day as two characters: 5 becomes '05' and 25 stays '25', so
            ' the string comparisons in Update_WF34_TOKSK order days correctly.
            cm.AppendLine(" (CASE ")
            cm.AppendLine("   WHEN M32.SIME_YMD1 < 10 THEN ")
            cm.AppendLine("    '0' + CAST(M32.SIME_YMD1 AS CHAR(1)) ")
            cm.AppendLine("   ELSE ")
            cm.AppendLine("    CAST(M32.SIME_YMD1 AS CHAR(2)) ")
            cm.AppendLine("  END) AS SimeDD ")
            cm.AppendLine("FROM ")
            cm.AppendLine(" M32_TOKSK AS M32 ")
            cm.AppendLine("WHERE ")
            ' An empty SEQSK_CD_List leaves out the IN filter, so every customer of the company is
            ' inserted. Otherwise codes 001 and 002 give IN ('001', '002').
            If PI_KeizokuJoken.SEQSK_CD_List.Count > 0 Then
                cm.AppendLine(" M32.TOKSK_CD IN ('" & Replace(CStr(PI_KeizokuJoken.SEQSK_CD_List.Item(0)), "'", "''") & "'")
                For j As Integer = 1 To PI_KeizokuJoken.SEQSK_CD_List.Count - 1
                    cm.AppendLine(", '" & Replace(CStr(PI_KeizokuJoken.SEQSK_CD_List.Item(j)), "'", "''") & "'")
                Next
                cm.AppendLine(" ) AND ")
            End If
            cm.AppendLine(" M32.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' ")

            '登録します
            Com01ErrWk = FK01.gcnnMain.RunSql(cm.ToString, iAffectedCnt)

            Select Case Com01ErrWk
                ' A primary key clash means rows with the same key were registered by this or
                ' another terminal.
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "他端末もしくは自端末で同じ主キーをもつデータが登録されたため登録できませんでした。" & vbCrLf & "(自動継続処理ワーク)"
                    Exit Function
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他端末もしくは自端末で処理中のため、追加処理ができませんでした。" & vbCrLf & "(自動継続処理ワーク)"
                    Exit Function
                Case Com01Def.Com01Err.Normal
                    '処理を続ける
                    If iAffectedCnt = 0 Then
                        Insert_WF34_TOKSK = 15
                        Exit Function
                    End If
                Case Else
                    PO_ErrMsg = "自動継続処理ワークの追加に失敗しました。" & vbCrLf
                    Exit Function
            End Select

            Insert_WF34_TOKSK = 0

        Catch ex As Exception
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' For each of this terminal's work rows, computes the previous closing date to adopt relative
    ''' to the current closing date PI_KonSimeYmd. The result comes from one UPDATE built on three
    ''' nested SELECT stages and is stored as yyyyMMdd text in PreSimeYmd and, when a mid-term or
    ''' annual settlement falls later, in PreSimeYmd_with_ChuHonKet.
    ''' </summary>
    Public Function Update_WF34_TOKSK(ByVal PI_KonSimeYmd As String,
                                      ByRef PO_ErrMsg As String) As Integer

        Dim cm As New System.Text.StringBuilder
        Dim iAffectedCnt As Integer
        Dim Com01ErrWk As Com01Def.Com01Err
        ' Only its year and month are used, to build Dt as the first day of the closing month.
        ' This is evaluated before the Try, so a malformed date raises to the caller instead of
        ' returning -255.
        Dim KonSimeYmdDD99 As String = Com06.Com06_99toDD(PI_KonSimeYmd)
        ' Its last two characters are compared as text with SimeDD, and its last four with the
        ' settlement month-days.
        Dim KonSimeYmdDD As String = Com06.Com06_DDto99(PI_KonSimeYmd)
        Dim Dt As DateTime = New DateTime(CInt(Left(KonSimeYmdDD99, 4)), CInt(Mid(KonSimeYmdDD99, 5, 2)), 1)
        Dim Dt2 As DateTime

        Update_WF34_TOKSK = -255

        Try

            PO_ErrMsg = ""

            '今回の締日(末日DD表記)
            '今回の締日と締日1～中間決算、本決算のどれかが同じ月になるため(今回締日<=締日1,中間決算、本決算1月分)
            '今回の締日(末日DD表記)の年月と同年月の末日DDをセット
            '>締日1,中間決算、本決算が今回の締日と同じ月だと、次の更新処理において
            'Rightなどの関数でのデータのとりこぼし有りのため
            Dt2 = DateAdd(DateInterval.Month, 1, Dt)            'Dtの1ヶ月後
            ' Example: a closing date yyyy0315 gives Dt yyyy0301. One month on and one day back
            ' gives KonSimeYmdEom yyyy0331, and one day before Dt gives BefKonSimeYmdEom yyyy0228
            ' or yyyy0229.
            Dt2 = DateAdd(DateInterval.DayOfYear, -1, Dt2)      'Dtの月の末日
            Dim KonSimeYmdEom As String = Dt2.ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)                '末日を取得
            Dt2 = DateAdd(DateInterval.DayOfYear, -1, Dt)       'その月の末日の月末のためふたたび1か月前
            Dim BefKonSimeYmdEom As String = Dt2.ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)             '末日を取得

            cm.Length = 0
            cm.AppendLine("UPDATE WF34_TOKSK SET ")
            ' Copies each computed column from the stage 3 result onto the row with the same
            ' customer code, company and terminal; rows of other terminals are not touched.
            cm.AppendLine(" PreSimeYm9_SimeYmd1 = WF34_2.PreSimeYm9_SimeYmd1, ")
            cm.AppendLine(" ChuKetYm9 = WF34_2.ChuKetYm9, ")
            cm.AppendLine(" HonKetYm9 = WF34_2.HonKetYm9, ")
            cm.AppendLine(" PreSimeYm9 = WF34_2.PreSimeYm9, ")
            cm.AppendLine(" PreSimeYm9_with_ChuHonKet = WF34_2.PreSimeYm9_with_ChuHonKet, ")
            cm.AppendLine(" PreSimeYmd = WF34_2.PreSimeYmd, ")
            cm.AppendLine(" PreSimeYmd_with_ChuHonKet = WF34_2.PreSimeYmd_with_ChuHonKet ")
            cm.AppendLine("FROM ")
            cm.AppendLine(" WF34_TOKSK AS WF34 ")
            cm.AppendLine(" INNER JOIN ( ")
            cm.AppendLine("---------------------------------------------------------3")
            cm.AppendLine("  --- 【第3段階】")
            cm.AppendLine("  --- 採用する前回締日(末日DD表記)を取得")
            cm.AppendLine("  SELECT ")
            cm.AppendLine("   WF34.SEQSK_CD, ")
            cm.AppendLine("   WF34.PreSimeYm9_SimeYmd1, ")
            cm.AppendLine("   WF34.ChuKetYm9, ")
            cm.AppendLine("   WF34.HonKetYm9, ")
            cm.AppendLine("   WF34.PreSimeYm9, ")
            cm.AppendLine("   WF34.PreSimeYm9_with_ChuHonKet, ")
            ' Stage 3: a day part of '99' is replaced by a real month-end date. That is
            ' KonSimeYmdEom when the year and month match the current closing month, and
            ' BefKonSimeYmdEom in every other case; all other values pass through unchanged.
            cm.AppendLine("   (CASE RIGHT(WF34.PreSimeYm9, 2) ")
            cm.AppendLine("     WHEN '99' THEN ")
            cm.AppendLine("      (CASE LEFT(WF34.PreSimeYm9, 6) ")
            cm.AppendLine("        WHEN '" & Left(KonSimeYmdEom, 6) & "' THEN ")
            cm.AppendLine("         '" & KonSimeYmdEom & "' ")
            cm.AppendLine("        ELSE ")
            cm.AppendLine("         '" & BefKonSimeYmdEom & "' ")
            cm.AppendLine("       END) ")
            cm.AppendLine("     ELSE ")
            cm.AppendLine("      WF34.PreSimeYm9 ")
            cm.AppendLine("    END) AS PreSimeYmd, ")
            cm.AppendLine("   (CASE RIGHT(WF34.PreSimeYm9_with_ChuHonKet, 2) ")
            cm.AppendLine("     WHEN '99' THEN ")
            cm.AppendLine("      (CASE LEFT(WF34.PreSimeYm9_with_ChuHonKet, 6) ")
            cm.AppendLine("        WHEN '" & Left(KonSimeYmdEom, 6) & "' THEN ")
            cm.AppendLine("         '" & KonSimeYmdEom & "' ")
            cm.AppendLine("        ELSE ")
            cm.AppendLine("         '" & BefKonSimeYmdEom & "' ")
            cm.AppendLine("       END) ")
            cm.AppendLine("     ELSE ")
            cm.AppendLine("      WF34.PreSimeYm9_with_ChuHonKet ")
            cm.AppendLine("    END) AS PreSimeYmd_with_ChuHonKet ")
            cm.AppendLine("  FROM ")
            cm.AppendLine("   (")
            cm.AppendLine(vbTab & "----------------------------------------------------------2")
            cm.AppendLine("          --- 【第2段階】")
            cm.AppendLine("          --- 採用する前回締日(末日99表記)を取得")
            cm.AppendLine("          SELECT ")
            cm.AppendLine("           WF34_a.SEQSK_CD, ")
            cm.AppendLine("           WF34_a.PreSimeYm9_SimeYmd1, ")
            cm.AppendLine("           WF34_a.ChuKetYm9, ")
            cm.AppendLine("           WF34_a.HonKetYm9, ")
            cm.AppendLine("           WF34_a.PreSimeYm9_SimeYmd1 AS PreSimeYm9, ")
            cm.AppendLine("           (CASE ")
            ' Stage 2 picks the latest candidate as yyyyMMdd text. A settlement date wins only
            ' when it is strictly later than the regular candidate, with annual winning over
            ' mid-term on a tie. A blank settlement of eight spaces sorts below any digit, so it
            ' never wins. Example: regular …0320 and annual …0331 give …0331.
            cm.AppendLine("             WHEN (WF34_a.HonKetYm9 > WF34_a.PreSimeYm9_SimeYmd1) AND (WF34_a.HonKetYm9 >= WF34_a.ChuKetYm9) THEN ")
            cm.AppendLine("            WF34_a.HonKetYm9 ")
            cm.AppendLine("             WHEN (WF34_a.ChuKetYm9 > WF34_a.PreSimeYm9_SimeYmd1) AND (WF34_a.ChuKetYm9 >= WF34_a.HonKetYm9) THEN ")
            cm.AppendLine("            WF34_a.ChuKetYm9 ")
            cm.AppendLine("             ELSE ")
            cm.AppendLine("            WF34_a.PreSimeYm9_SimeYmd1 ")
            cm.AppendLine("            END) AS PreSimeYm9_with_ChuHonKet ")
            cm.AppendLine("          FROM ")
            cm.AppendLine("           (")
            cm.AppendLine(vbTab & vbTab & "   ----------------------------------------------------------1")
            cm.AppendLine("                  --- 【第1段階】")
            cm.AppendLine("                  --- 締日1、中間決算、本決算のそれぞれに対応する前回締日(末日99表記)を取得")
            cm.AppendLine("                  SELECT ")
            cm.AppendLine("                   WF34.SEQSK_CD, ")
            cm.AppendLine("                   (CASE ")
            ' Stage 1: a customer closing day earlier than the current closing day falls in the
            ' current month, otherwise in the previous month. Example: current day '20' with
            ' SimeDD '15' gives the current month plus '15', while SimeDD '25' gives the previous
            ' month plus '25'.
            cm.AppendLine("                     WHEN WF34.SimeDD < '" & Right(KonSimeYmdDD, 2) & "' THEN ")
            cm.AppendLine("                     '" & Left(KonSimeYmdEom, 6) & "' + WF34.SimeDD ")
            cm.AppendLine("                     ELSE ")
            cm.AppendLine("                     '" & Left(BefKonSimeYmdEom, 6) & "' + WF34.SimeDD ")
            cm.AppendLine("                    END) AS PreSimeYm9_SimeYmd1, ")
            cm.AppendLine("                   (CASE ")
            ' A blank settlement month-day yields eight spaces. One earlier than the current
            ' closing month-day takes the current year, and any other takes the previous year, so
            ' CHUKET_MD '0930' against a current '0320' gets the previous year.
            cm.AppendLine("                     WHEN RTRIM(WF34.CHUKET_MD) = '' THEN ")
            cm.AppendLine("                     SPACE(8) ")
            cm.AppendLine("                     WHEN WF34.CHUKET_MD < '" & Right(KonSimeYmdDD, 4) & "' THEN ")
            cm.AppendLine("                     '" & Left(KonSimeYmdEom, 4) & "' + WF34.CHUKET_MD ")
            cm.AppendLine("                    ELSE ")
            cm.AppendLine("                     '" & (CInt(Left(KonSimeYmdEom, 4)) - 1) & "' + WF34.CHUKET_MD ")
            cm.AppendLine("                    END) AS ChuKetYm9, ")
            cm.AppendLine("                   (CASE ")
            cm.AppendLine("                     WHEN RTRIM(WF34.HONKET_MD) = '' THEN ")
            cm.AppendLine("                    SPACE(8) ")
            cm.AppendLine("                     WHEN WF34.HONKET_MD < '" & Right(KonSimeYmdDD, 4) & "' THEN ")
            cm.AppendLine("                    '" & Left(KonSimeYmdEom, 4) & "' + WF34.HONKET_MD ")
            cm.AppendLine("                     ELSE ")
            cm.AppendLine("                    '" & CInt(Left(KonSimeYmdEom, 4)) - 1 & "' + WF34.HONKET_MD ")
            cm.AppendLine("                    END) AS HonKetYm9 ")
            cm.AppendLine("                  FROM ")
            cm.AppendLine("                   WF34_TOKSK AS WF34 ")
            cm.AppendLine("                  WHERE ")
            ' Only rows of this company and terminal feed the stages.
            cm.AppendLine("                   WF34.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' AND ")
            cm.AppendLine("                   WF34.TANID = '" & Replace(FK01.gstrTanmatu, "'", "''") & "'")
            cm.AppendLine(vbTab & vbTab & "   ----------------------------------------------------------1")
            cm.AppendLine("           ) AS WF34_a ")
            cm.AppendLine(vbTab & "----------------------------------------------------------2")
            cm.AppendLine("   ) AS WF34 ")
            cm.AppendLine("---------------------------------------------------------3")
            cm.AppendLine(" ) AS WF34_2 ON ")
            cm.AppendLine(" WF34.SEQSK_CD = WF34_2.SEQSK_CD AND ")
            cm.AppendLine(" WF34.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "' AND ")
            cm.AppendLine(" WF34.TANID = '" & Replace(FK01.gstrTanmatu, "'", "''") & "'")


            '更新します
            Com01ErrWk = FK01.gcnnMain.RunSql(cm.ToString, iAffectedCnt)

            Select Case Com01ErrWk
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他端末もしくは自端末で処理中のため、更新処理ができませんでした。(自動継続処理ワーク)"
                    Exit Function
                ' An update that touches zero rows still counts as success.
                Case Com01Def.Com01Err.Normal
                Case Else
                    PO_ErrMsg = "自動継続処理ワークの更新に失敗しました。"
                    Exit Function
            End Select

            Update_WF34_TOKSK = 0

        Catch ex As Exception
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
            Exit Function
        Finally

        End Try

    End Function

#End Region

End Module
