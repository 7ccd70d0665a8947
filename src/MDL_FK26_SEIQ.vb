' Builds the data for a billing ledger and billing-balance list used by several screens, driven by
' the conditions in gusrFK26_Joken. FK26_GetData_Seqsk clears and refills a per-terminal work
' table picked from the screen ID. It then runs five aggregate queries against that work table
' into the module DataSet m_ds and merges them on SEQSK_CD. From the merged rows it derives
' previous, carried-over and current balances, filters the rows and publishes them in
' gdtFK26_Seqsk. FK26_GetData_Meisai takes one billing code, reloads four detail tables into the
' same m_ds and interleaves them into gdtFK26_Meisai. Both entry points return 0 on success and
' -255 with PO_ErrMsg set on failure.
Imports System.Text
Imports MiteRio.FK01

Module MDL_FK26_SEIQ

    '========================================================================================
    'モジュール名　：MDL_FK26_SEIQ
    'ファイル名　　：MDL_FK26_SEIQ.vb
    '処理概要　　　：請求元帳,請求残高一覧発行（共用）
    '========================================================================================

    Public Structure Fk26Joken
        ''' <summary>
        ''' Search conditions and print options for one run. The query builders read them through
        ''' the module copy gusrFK26_Joken, so that copy must be filled before either entry point is
        ''' called. PgId selects the work table, and an empty string field leaves its filter out of
        ''' the WHERE clause.
        ''' </summary>
        Public PgId As String                       '画面ID
        Public SimeType As FKDef.genmSimeType      '締処理区分
        ''' <summary>
        ''' Closing date; it always passes through Com06_DDto99 before use. It is compared as text
        ''' with SEIQ_YMD, SIME_YMD and SEIQ_KAKUTEI_YMD, and it is sliced for a day and a month-day
        ''' when the work table is filled.
        ''' </summary>
        Public SimeYmd As String                    '締日
        ''' <summary>
        ''' Issue status filter on M32.SEIQ_FL: Yet adds SEIQ_FL = 0, Already adds SEIQ_FL = 1, All
        ''' adds no condition.
        ''' </summary>
        Public HakkoKbn As enmFk26HakkoKbn          '請求書区分
        Public Sort As enmFk26Sort                  'ソート順区分
        ''' <summary>
        ''' When True, the work-table insert adds an inner join to LU10_SEIQ, so only billing codes
        ''' with a row there for this company are kept.
        ''' </summary>
        Public onlyPreSime As Boolean               '前締更新前請求のみ発行フラグ
        Public WRRenkeiOnly As Boolean              'WR連携のみ発行フラグ
        ''' <summary>
        ''' When True, KONZAN is URI_KIN alone instead of KURIKOSI plus URI_KIN.
        ''' </summary>
        Public gokeiUriOnly As Boolean              '合計を売上のみとする
        ''' <summary>
        ''' When False, customers whose M32.SEK_PRN_FL is 0 are left out.
        ''' </summary>
        Public FuyoFukumu As Boolean                '不要請求データを含む
        ''' <summary>
        ''' Passed through Com06_ForSql before it is placed in a string literal.
        ''' </summary>
        Public NyukinGrpKbn As String               '入金グループ区分
        ''' <summary>
        ''' Inclusive string bounds on M32.TOKSK_CD; either may be empty to leave that side open.
        ''' </summary>
        Public SeqskCdFr As String                  '請求CDFR
        Public SeqskCdTo As String                  '請求CDTO
        Public TokskBnrCd As String                 '得意先版区分
        Public TanCd As String                      '担当者コード
        Public TokskKbn1 As String                  '得意先区分１
        Public TokskKbn2 As String                  '得意先区分２
        Public TokskKbn3 As String                  '得意先区分３
        Public TokskKbn4 As String                  '得意先区分４
        Public TokskKbn5 As String                  '得意先区分５
        ''' <summary>
        ''' Kakutei keeps customers whose SEIQ_KAKUTEI_YMD is on or after the closing date,
        ''' Mikakutei keeps those before it, and All adds no condition.
        ''' </summary>
        Public SeqKakutei As enmSeqKakutei          '請求金額確定
        Public JigyouCd As String                   '事業所コード
        ''' <summary>
        ''' Chooses which zero-amount billing codes FK26_GetData_Seqsk drops after the balances are
        ''' computed.
        ''' </summary>
        Public Jogai As enmFk26Jogai                '除外条件

        ''' <summary>
        ''' Resets every field to a value that adds no filter: empty strings, False flags, All or
        ''' None enum values, the Tuki closing type and sorting by billing code.
        ''' </summary>
        Public Sub Initialize()
            Me.PgId = ""
            Me.SimeType = FKDef.genmSimeType.Tuki
            Me.SimeYmd = ""
            Me.HakkoKbn = enmFk26HakkoKbn.All
            Me.Sort = enmFk26Sort.SeqskCd
            Me.onlyPreSime = False
            Me.WRRenkeiOnly = False
            Me.gokeiUriOnly = False
            Me.FuyoFukumu = False
            Me.NyukinGrpKbn = ""
            Me.SeqskCdFr = ""
            Me.SeqskCdTo = ""
            Me.TokskBnrCd = ""
            Me.TanCd = ""
            Me.TokskKbn1 = ""
            Me.TokskKbn2 = ""
            Me.TokskKbn3 = ""
            Me.TokskKbn4 = ""
            Me.TokskKbn5 = ""
            Me.SeqKakutei = enmSeqKakutei.All
            Me.JigyouCd = ""
            Me.Jogai = enmFk26Jogai.None
        End Sub
    End Structure

    ''' <summary>
    ''' Maps to a condition on M32.SEIQ_FL in SubMakeSQL_InsertWk; All adds nothing.
    ''' </summary>
    Enum enmFk26HakkoKbn As Integer
        All = 0
        Yet = 1
        Already = 2
    End Enum

    ''' <summary>
    ''' Row order of gdtFK26_Seqsk: either by billing code, or by SEQSK_KM with billing code as the
    ''' tie-breaker.
    ''' </summary>
    Enum enmFk26Sort As Integer
        SeqskCd = 0
        SeqskKm = 1
    End Enum

    Enum enmSeqKakutei As Integer
        All = 0
        Kakutei = 1
        Mikakutei = 2
    End Enum

    ''' <summary>
    ''' Each value is tested against the computed KONZAN and the merged URI_KIN and NYU_KIN. A row
    ''' is removed only when every amount named by the chosen value is exactly zero.
    ''' </summary>
    Enum enmFk26Jogai As Integer
        None = 0
        Seq_Zero = 1                '合計がゼロの場合除外する
        Uri_Zero = 2                '売上がゼロの場合除外する
        Uri_Seq_Zero = 3            '売上がゼロかつ合計がゼロの場合除外する
        Uri_Nyk_Seq_Zero = 4        '売上、合計、入金がゼロの場合除外する
    End Enum

    Enum enmDataKbn As Integer
        Uriage
        Nyukin
        SeiqZei
    End Enum

    'ユーザー定数
    Public Const C_JYU_LINE_NO = 999
    ''' <summary>
    ''' GetData_JyuUriage uses C_JYU_NO in place of a blank JYU_NO and C_JYU_LINE_NO in place of a
    ''' missing order line. Its outer WHERE uses C_JYU_LINE_NO again to find rows that had no order
    ''' line.
    ''' </summary>
    Public Const C_JYU_NO = "9999999999"

    ''' <summary>
    ''' Results for the caller: the per-billing-code summary and the detail lines. A successful call
    ''' replaces the table with a new one rather than adding to the old one.
    ''' </summary>
    Public gdtFK26_Seqsk As DataTable
    Public gdtFK26_Meisai As DataTable
    ''' <summary>
    ''' Conditions read by every query builder below; the caller sets them before calling the entry
    ''' points.
    ''' </summary>
    Public gusrFK26_Joken As Fk26Joken

    'モジュール変数
    Private m_ds As New DataSet()
    ''' <summary>
    ''' Set at the start of FK26_GetData_Seqsk and concatenated into every SubMakeSQL_ query string,
    ''' so those builders rely on that method having chosen it first.
    ''' </summary>
    Private m_wkTblNm As String   '一時テーブル名(一括発行用)

    ''' <summary>
    ''' The steps must run in this order, because each aggregate query joins the work table that the
    ''' insert fills. Returns 0 when the summary is built, and also when no billing code matches; in
    ''' that case gdtFK26_Seqsk is an empty table with no columns. Returns -255 with PO_ErrMsg set
    ''' when a database call reports failure or an exception occurs.
    ''' </summary>
    Public Function FK26_GetData_Seqsk(ByRef PO_ErrMsg As String) As Integer

        'ローカル変数
        Dim RtnInt As Integer             'メソッドの戻り値
        Dim Sql As String                 'SQL編集領域

        Dim iLngRtn As Integer

        Try
            ' Starts at failure; only the two success paths overwrite it before EXITPROC.
            RtnInt = -255
            PO_ErrMsg = ""

            Sql = ""


            'テーブル破棄
            If m_ds IsNot Nothing Then
                ' A new DataSet drops every table from the previous run, including the detail
                ' tables added by FK26_GetData_Meisai, so names such as Zenkai can be filled again
                ' without clashing.
                m_ds.Dispose()
                m_ds = Nothing
            End If


            m_ds = New DataSet
            m_ds.Tables.Clear()


            '一括発行用のワークテーブル設定
            Select Case gusrFK26_Joken.PgId
                ' Each listed screen ID has its own work table.
                Case "LU11"
                    m_wkTblNm = "WLU11_SEIQ_ITIRAN"
                Case "LU14"
                    m_wkTblNm = "WLU14_SEIQ_SUII"
                Case "DL18"
                    m_wkTblNm = "WDL18_SEIQ"
                Case "C30"
                    m_wkTblNm = "WC30_DATA_DEL_SEIQ"
            End Select

            'テーブルのクリア
            iLngRtn = 0
            ' Deletes only the rows for this terminal and company, so several terminals can share
            ' one work table. Every later query filters by the same TANID and KAISYA_CD.
            If FK01.gcnnMain.RunSql("DELETE FROM " & m_wkTblNm & " " & _
                                    "WHERE " & _
                                    "TANID = '" & FK01.gstrTanmatu & "' AND " & _
                                    "KAISYA_CD = '" & FK01.gstrKaiCd & "' ", _
                                    iLngRtn) < 0 Then
                PO_ErrMsg = "ワークのクリアに失敗しました"
                GoTo EXITPROC
            End If

            '------------------------------------------------------------
            'データセット取得
            '------------------------------------------------------------

            iLngRtn = 0
            ' Inserts one row per matching billing code, holding the previous closing date and the
            ' balance as of that closing.
            Sql = SubMakeSQL_InsertWk()
            If FK01.gcnnMain.RunSql(Sql, iLngRtn) < 0 Then
                PO_ErrMsg = "ワークの更新に失敗しました"
                GoTo EXITPROC
            End If


            '対象データ無しの場合、抜ける
            If iLngRtn = 0 Then
                gdtFK26_Seqsk = New DataTable()
                RtnInt = 0
                GoTo EXITPROC
            End If
            '------------------------------------------------------------

            '前残
            Sql = SubMakeSQL_SeiqRui_Zenkai()
            ' Each ExecuteAdapter call loads one result into m_ds under the given name, and the
            ' merge below reads the results by these names. A negative return aborts with the
            ' step's message.
            If FK01.gcnnMain.ExecuteAdapter(Sql, m_ds, "Zenkai") < 0 Then
                PO_ErrMsg = "前残の取得に失敗しました"
                GoTo EXITPROC
            End If

            '今回入金額
            Sql = SubMakeSQL_SeiqRui_Nyukin()
            If FK01.gcnnMain.ExecuteAdapter(Sql, m_ds, "Nyukin") < 0 Then
                PO_ErrMsg = "今回入金額の取得に失敗しました"
                GoTo EXITPROC
            End If

            '入金調整額
            Sql = SubMakeSQL_SeiqRui_Nyukin_Tyosei()
            If FK01.gcnnMain.ExecuteAdapter(Sql, m_ds, "Tyosei") < 0 Then
                PO_ErrMsg = "入金調整額の取得に失敗しました"
                GoTo EXITPROC
            End If

            '今回売上額
            Sql = SubMakeSQL_SeiqRui_Uri()
            If FK01.gcnnMain.ExecuteAdapter(Sql, m_ds, "Uri") < 0 Then
                PO_ErrMsg = "今回売上額の取得に失敗しました"
                GoTo EXITPROC
            End If

            '売上伝票枚数
            Sql = SubMakeSQL_SeiqRui_UriMaisu()
            If FK01.gcnnMain.ExecuteAdapter(Sql, m_ds, "UriMaisu") < 0 Then
                PO_ErrMsg = "売上伝票枚数の取得に失敗しました"
                GoTo EXITPROC
            End If


            'テーブル結合
            m_ds.Tables("Zenkai").CaseSensitive = True
            Dim primaryKeys(0) As DataColumn
            With m_ds.Tables("Zenkai")
                ' With SEQSK_CD as the primary key, each Merge matches incoming rows to existing
                ' ones by code and adds the new amount columns to Zenkai. A code missing from a
                ' source result gets DBNull in that column.
                primaryKeys(0) = .Columns("SEQSK_CD")
                .PrimaryKey = primaryKeys

                .Merge(m_ds.Tables("Nyukin"))   'キー:SEQSK_CD
                .Merge(m_ds.Tables("Tyosei"))   'キー:SEQSK_CD
                .Merge(m_ds.Tables("Uri"))      'キー:SEQSK_CD
                .Merge(m_ds.Tables("UriMaisu")) 'キー:SEQSK_CD

                Dim wk As Integer
                ' Turns those DBNulls into 0, because CDec in the balance and summing code below
                ' would throw on DBNull.
                For wk = 0 To (.Rows.Count - 1)
                    If IsDBNull(.Rows(wk)("NYU_KIN")) Then
                        .Rows(wk)("NYU_KIN") = 0
                    End If
                    If IsDBNull(.Rows(wk)("NYU_TYOSEI")) Then
                        .Rows(wk)("NYU_TYOSEI") = 0
                    End If
                    If IsDBNull(.Rows(wk)("URI_KIN")) Then
                        .Rows(wk)("URI_KIN") = 0
                    End If
                    If IsDBNull(.Rows(wk)("IKKATUZEI")) Then
                        .Rows(wk)("IKKATUZEI") = 0
                    End If
                    If IsDBNull(.Rows(wk)("URI_MAISU")) Then
                        .Rows(wk)("URI_MAISU") = 0
                    End If
                Next wk
            End With

            ' Only the LU14 screen gets a SIME_YMD column, which is filled with the requested
            ' closing date in the loop below.
            If (gusrFK26_Joken.PgId = "LU14") Then
                m_ds.Tables("Zenkai").Columns.Add("SIME_YMD", GetType(String))
            End If
            ' Columns for the derived balances; they are filled row by row before the rows are
            ' copied out.
            m_ds.Tables("Zenkai").Columns.Add("ZENZAN", GetType(Decimal))
            m_ds.Tables("Zenkai").Columns.Add("KURIKOSI", GetType(Decimal))
            m_ds.Tables("Zenkai").Columns.Add("KONZAN", GetType(Decimal))

            'プロパティのデータテーブルをクローン
            gdtFK26_Seqsk = m_ds.Tables("Zenkai").Clone()
            gdtFK26_Seqsk.TableName = "Seqsk"

            Dim adtRows() As DataRow = Nothing
            ' A Select with an empty filter returns every row, in the order of the chosen sort.
            If gusrFK26_Joken.Sort = enmFk26Sort.SeqskCd Then
                adtRows = m_ds.Tables("Zenkai").Select("", "SEQSK_CD ASC ")
            Else
                adtRows = m_ds.Tables("Zenkai").Select("", "SEQSK_KM ASC, SEQSK_CD ASC ")
            End If

            Dim i As Integer
            ' Worked example: ST_SEZN_KIN 10000, ZENKAI 5000, NYU_KIN 3000 and URI_KIN 2000 give
            ' ZENZAN 15000 and KURIKOSI 15000 - 3000 = 12000. KONZAN is then 12000 + 2000 = 14000,
            ' or just 2000 when gokeiUriOnly is set. NYU_KIN is subtracted as it comes from its
            ' query, which negates the summed amounts.
            For i = 0 To (adtRows.Length - 1)
                If (gusrFK26_Joken.PgId = "LU14") Then
                    adtRows(i)("SIME_YMD") = gusrFK26_Joken.SimeYmd
                End If
                '前回残
                adtRows(i)("ZENZAN") = CDec(adtRows(i)("ST_SEZN_KIN")) + CDec(adtRows(i)("ZENKAI"))
                '繰越額
                adtRows(i)("KURIKOSI") = CDec(adtRows(i)("ST_SEZN_KIN")) + CDec(adtRows(i)("ZENKAI")) - CDec(adtRows(i)("NYU_KIN"))
                '今回残（今回売上ののみ）
                If gusrFK26_Joken.gokeiUriOnly = True Then
                    adtRows(i)("KONZAN") = CDec(adtRows(i)("URI_KIN"))
                Else
                    '今回残
                    adtRows(i)("KONZAN") = CDec(adtRows(i)("KURIKOSI")) + CDec(adtRows(i)("URI_KIN"))
                End If

                'データ取込
                gdtFK26_Seqsk.ImportRow(adtRows(i))
            Next i


            'データセット取得後の判断処理
            '継続かどうかの判断処理
            If gusrFK26_Joken.Jogai <> enmFk26Jogai.None Then
                ' Walks backwards so that RemoveAt does not shift rows still to be visited.
                ' Example with Uri_Seq_Zero: a row with URI_KIN 0 and KONZAN 500 stays, while a
                ' row with both at 0 is removed.
                For i = (gdtFK26_Seqsk.Rows.Count - 1) To 0 Step -1
                    Dim dr As DataRow = gdtFK26_Seqsk.Rows(i)

                    Select Case gusrFK26_Joken.Jogai
                        Case enmFk26Jogai.Uri_Nyk_Seq_Zero
                            If CDec(dr("URI_KIN")) = CDec(0) AndAlso _
                            CDec(dr("NYU_KIN")) = CDec(0) AndAlso _
                            CDec(dr("KONZAN")) = CDec(0) Then
                                gdtFK26_Seqsk.Rows.RemoveAt(i)
                            End If
                        Case enmFk26Jogai.Uri_Seq_Zero
                            If CDec(dr("URI_KIN")) = CDec(0) AndAlso CDec(dr("KONZAN")) = CDec(0) Then
                                gdtFK26_Seqsk.Rows.RemoveAt(i)
                            End If
                        Case enmFk26Jogai.Uri_Zero
                            If CDec(dr("URI_KIN")) = CDec(0) Then
                                gdtFK26_Seqsk.Rows.RemoveAt(i)
                            End If
                        Case enmFk26Jogai.Seq_Zero
                            If CDec(dr("KONZAN")) = CDec(0) Then
                                gdtFK26_Seqsk.Rows.RemoveAt(i)
                            End If
                    End Select
                Next i
            End If

            '請求書作成しない請求書は除く
            For idx As Integer = gdtFK26_Seqsk.Rows.Count - 1 To 0 Step -1
                ' SIYO_KBN comes from M32_TOKSK through the Zenkai query; a value of 0 removes the
                ' row whatever Jogai says.
                If CInt(CDec(gdtFK26_Seqsk.Rows(idx)("SIYO_KBN"))) = 0 Then
                    gdtFK26_Seqsk.Rows.RemoveAt(idx)
                End If
            Next idx

            '複数の請求書をマージする
            For i = (gdtFK26_Seqsk.Rows.Count - 1) To 1 Step -1
                Dim dr As DataRow = gdtFK26_Seqsk.Rows(i)
                Dim drPre As DataRow = gdtFK26_Seqsk.Rows(i - 1)
                If CStr(dr("SEQSK_CD")) = CStr(drPre("SEQSK_CD")) Then
                    drPre("NYU_KIN") = CDec(drPre("NYU_KIN")) + CDec(dr("NYU_KIN"))
                    drPre("NYU_TYOSEI") = CDec(drPre("NYU_TYOSEI")) + CDec(dr("NYU_TYOSEI"))
                    drPre("URI_KIN") = CDec(drPre("URI_KIN")) + CDec(dr("URI_KIN"))
                    drPre("IKKATUZEI") = CDec(drPre("IKKATUZEI")) + CDec(dr("IKKATUZEI"))
                    drPre("URI_MAISU") = CDec(drPre("URI_MAISU")) + CDec(dr("URI_MAISU"))
                    drPre("ZENZAN") = CDec(drPre("ZENZAN")) + CDec(dr("ZENZAN"))
                    drPre("KURIKOSI") = CDec(drPre("KURIKOSI")) + CDec(dr("KURIKOSI"))
                    drPre("KONZAN") = CDec(drPre("KONZAN")) + CDec(dr("KONZAN"))

                    gdtFK26_Seqsk.Rows.RemoveAt(i)
                End If
            Next i

            ' Reached only when every step above has succeeded.
            RtnInt = 0

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the current method, so the message ends with this
            ' module's type and this function's name.
            Dim stack As New StackTrace()
            Dim frame As StackFrame = stack.GetFrame(0)
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf + _
                      frame.GetMethod().ReflectedType.ToString() + vbCrLf + _
                      frame.GetMethod().Name
        End Try
EXITPROC:
        ' Failure jumps, normal completion and the exception path all return from here; after an
        ' exception RtnInt is still -255.
        FK26_GetData_Seqsk = RtnInt

    End Function

    ''' <summary>
    ''' SQLを作成する　請求元帳
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>請求元帳</remarks>
    Public Function SubMakeSQL_InsertWk() As String
        'ローカル変数
        Dim Sql As New StringBuilder()       'SQL編集領域
        Dim strTmp As String = ""
        ' The code treats the text from index 6 of the converted closing date as the day number,
        ' and the text from index 4 as the month-day. The value therefore needs at least seven
        ' characters, and a non-numeric day makes CInt throw into the caller's Try.
        Dim day As Integer = CInt(Com06_DDto99(gusrFK26_Joken.SimeYmd).Substring(6))
        Dim md As String = Com06_DDto99(gusrFK26_Joken.SimeYmd).Substring(4)

        Sql.Length = 0
        ' The result is an INSERT ... SELECT that writes this terminal's and company's ID into
        ' every row. Where M63_SEQSK_ZAN has no row for a code, the previous closing date becomes
        ' eight spaces and the balance becomes 0.
        Sql.AppendLine("INSERT INTO " & m_wkTblNm)
        Sql.AppendLine(" (TANID, KAISYA_CD, SEQSK_CD, ST_SEZN_YMD, ST_SEZN_KIN) ")
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" '" & FK01.gstrTanmatu & "', '" & FK01.gstrKaiCd & "', ")
        Sql.AppendLine(" Z1.SEQSK_CD,  ")
        Sql.AppendLine(" ISNULL(M63.ST_SEZN_YMD, SPACE(8)) AS ST_SEZN_YMD, ")       '前締日
        Sql.AppendLine(" ISNULL(M63.ST_SEZN_KIN, 0) AS ST_SEZN_KIN ")               '前回残
        Sql.AppendLine("FROM ")
        Sql.AppendLine(" (")
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" Z2.SEQSK_CD, ")
        Sql.AppendLine(" SUM(Z2.DENPYO_CNT) AS DENPYO_CNT ")
        Sql.AppendLine("FROM ")
        Sql.AppendLine(" (")

        ' First branch: customers billed under their own code, with GENKAKE_FL 1 and SIME_TYPE 0,
        ' whose closing day equals the requested day or whose CHUKET_MD or HONKET_MD equals the
        ' month-day. They get a count of 0, so they are included even when they have no billing
        ' records.
        Sql.AppendLine(" (")
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" M32.SEQSK_CD, ")
        Sql.AppendLine(" 0 AS DENPYO_CNT ")
        Sql.AppendLine("FROM ")
        Sql.AppendLine(" M32_TOKSK AS M32 ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" M32.SEQSK_CD = M32.TOKSK_CD AND ")                             '請求先コード
        Sql.AppendLine(" M32.GENKAKE_FL = " & CStr(1) & " AND ")                        '現掛け区分
        Sql.AppendLine(" M32.SIME_TYPE = " & CStr(0) & " AND ")                         '締処理区分
        Sql.AppendLine(" ((M32.SIME_YMD1 = " & CStr(day) & ") ")                        '締日
        Sql.AppendLine(" OR (M32.CHUKET_MD = '" & md & "')")                             '中決め月日
        Sql.AppendLine(" OR (M32.HONKET_MD = '" & md & "')) AND ")                      '本決め月日
        Sql.AppendLine(" M32.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine(" )")
        Sql.AppendLine(" UNION ALL ")

        ' Second branch: billing records posted (KEIJO_FL 1) on exactly the closing date for
        ' customers with SIME_TYPE 0, counted per billing code.
        Sql.AppendLine(" (")
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" R12.SEQSK_CD, ")
        Sql.AppendLine(" COUNT(R12.DATA_NO) AS DENPYO_CNT ")
        Sql.AppendLine("FROM ")
        Sql.AppendLine(" R12_SEIQ AS R12 ")
        Sql.AppendLine(" INNER JOIN M32_TOKSK AS M32 ON ")
        Sql.AppendLine("  (R12.SEQSK_CD = M32.TOKSK_CD AND M32.KAISYA_CD = '" & (FK01.gstrKaiCd) & "') ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" R12.KEIJO_FL = " & CStr(1) & " AND ")                           '計上フラグ
        Sql.AppendLine(" R12.SEIQ_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")  '請求日
        Sql.AppendLine(" M32.SIME_TYPE = " & CStr(0) & " AND ")                          '締処理区分
        Sql.AppendLine(" R12.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine("GROUP BY ")
        Sql.AppendLine(" R12.KAISYA_CD, R12.SEQSK_CD ")
        Sql.AppendLine(" )")

        ' Grouping the UNION ALL by SEQSK_CD leaves each billing code once, even when it is found
        ' by both branches.
        Sql.AppendLine(" ) AS Z2 ")
        Sql.AppendLine("GROUP BY ")
        Sql.AppendLine(" Z2.SEQSK_CD ")
        Sql.AppendLine(" ) AS Z1 ")
        Sql.AppendLine(" INNER JOIN M32_TOKSK AS M32 ON ")
        Sql.AppendLine("  (M32.TOKSK_CD = Z1.SEQSK_CD AND M32.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        ' The LEFT JOIN keeps codes that have no balance row, so the ISNULL defaults in the select
        ' list apply to them.
        Sql.AppendLine(" LEFT JOIN M63_SEQSK_ZAN AS M63 ON ")
        Sql.AppendLine("  (M63.SEQSK_CD = Z1.SEQSK_CD AND M63.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        If gusrFK26_Joken.onlyPreSime = True Then
            Sql.AppendLine(" INNER JOIN LU10_SEIQ AS LU10 ON ")
            Sql.AppendLine("  (LU10.SEQSK_CD = M32.TOKSK_CD AND LU10.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        End If
        Sql.AppendLine(" LEFT JOIN M20_JIGYOUSYO AS M20 ON ")
        Sql.AppendLine("  (M20.JIGYOU_CD = M32.JIGYOU_CD AND M20.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")

        ' Conditions are collected separately, each prefixed by ReturnAnd, so the first one has no
        ' leading AND. Example: HakkoKbn Yet with FuyoFukumu False gives "M32.SEIQ_FL = 0"
        ' followed by " AND M32.SEK_PRN_FL <> 0".
        Dim WHERESQL2 As New StringBuilder()
        With gusrFK26_Joken
            WHERESQL2.Length = 0
            '請求書発行区分
            Select Case .HakkoKbn
                Case enmFk26HakkoKbn.Yet
                    WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.SEIQ_FL = 0 ")
                Case enmFk26HakkoKbn.Already
                    WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.SEIQ_FL = 1 ")
            End Select

            '不要請求書を含む
            If .FuyoFukumu = False Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.SEK_PRN_FL <> 0 ")
            End If

            '入金グループ区分
            If .NyukinGrpKbn <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.NYUKIN_GRP_KBN = '" & Com06_ForSql(.NyukinGrpKbn, False) & "' ")
            End If

            'WR連携データのみ
            If .WRRenkeiOnly = True Then
                ' Two conditions: WR_USER_NAME must be neither empty nor '9'.
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.WR_USER_NAME <> '' ")
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.WR_USER_NAME <> '9' ")
            End If


            '請求先コードFROM
            If .SeqskCdFr <> "" Then
                ' Single quotes are doubled so the typed value stays inside its SQL string
                ' literal.
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_CD >= '" & .SeqskCdFr.Replace("'", "''") & "' ")
            End If
            '請求先コードTO
            If .SeqskCdTo <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_CD <= '" & .SeqskCdTo.Replace("'", "''") & "' ")
            End If
            '得意先区分
            If .TokskBnrCd <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_BNR_CD = '" & .TokskBnrCd.Replace("'", "''") & "' ")
            End If
            '担当者区分
            If .TanCd <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.EIG_TNT_CD = '" & .TanCd.Replace("'", "''") & "' ")
            End If
            '得意先区分
            If .TokskKbn1 <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_KBN1 = '" & .TokskKbn1.Replace("'", "''") & "' ")
            End If
            If .TokskKbn2 <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_KBN2 = '" & .TokskKbn2.Replace("'", "''") & "' ")
            End If
            If .TokskKbn3 <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_KBN3 = '" & .TokskKbn3.Replace("'", "''") & "' ")
            End If
            If .TokskKbn4 <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_KBN4 = '" & .TokskKbn4.Replace("'", "''") & "' ")
            End If
            If .TokskKbn5 <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.TOKSK_KBN5 = '" & .TokskKbn5.Replace("'", "''") & "' ")
            End If
            '事業所区分
            If .JigyouCd <> "" Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.JIGYOU_CD = '" & .JigyouCd.Replace("'", "''") & "' ")
            End If
            '請求金額が確定した請求先のみ発行する
            If .SeqKakutei = enmSeqKakutei.Kakutei Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.SEIQ_KAKUTEI_YMD >= '" & Com06_DDto99(.SimeYmd) & "' ")
            ElseIf .SeqKakutei = enmSeqKakutei.Mikakutei Then
                WHERESQL2.AppendLine(ReturnAnd(WHERESQL2.ToString) & " M32.SEIQ_KAKUTEI_YMD < '" & Com06_DDto99(.SimeYmd) & "' ")
            End If

        End With
        ' The WHERE keyword is written only when at least one condition was added.
        If WHERESQL2.Length <> 0 Then
            Sql.AppendLine("WHERE " & WHERESQL2.ToString)
        End If
        Sql.AppendLine("ORDER BY ")
        Sql.AppendLine(" Z1.SEQSK_CD ")

        SubMakeSQL_InsertWk = Sql.ToString()

    End Function

    ''' <summary>
    ''' Returns " AND " when PI_Str has text and an empty string when it is empty. Callers pass
    ''' StringBuilder text, which is never Nothing.
    ''' </summary>
    Public Function ReturnAnd(ByVal PI_Str As String) As String
        If PI_Str.Length() = 0 Then
            ReturnAnd = ""
        Else
            ReturnAnd = " AND "
        End If

    End Function

    ''' <summary>
    ''' Base query for the summary, one row per work-table entry. It carries the customer names and
    ''' codes from M32_TOKSK, and the person, office and class names, which are empty when no match
    ''' is found. It also carries the previous closing date and balance from the work table, plus
    ''' ZENKAI from the A1 subquery.
    ''' </summary>
    Public Function SubMakeSQL_SeiqRui_Zenkai() As String
        'ローカル変数
        Dim Sql As New StringBuilder()       'SQL編集領域
        Dim strTmp As String = ""

        Sql.Length = 0
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" WK2.SEQSK_CD, ")                                        '請求先コード
        Sql.AppendLine(" SQ.TOKSK_KM AS SEQSK_KM, ")                             '請求先カナ
        Sql.AppendLine(" SQ.TOKSK_RM AS TOKSK_RM, ")                             '得意先略称
        Sql.AppendLine(" IsNull(A1.ZENKAI, 0) AS ZENKAI, ")                      '前回残
        Sql.AppendLine(" WK2.ST_SEZN_YMD, ")                                     '前締日
        Sql.AppendLine(" WK2.ST_SEZN_KIN, ")                                     '前締残
        Sql.AppendLine(" SQ.TOKSK_NM1 AS SEQSK_NM1, ")                           '請求先名
        Sql.AppendLine(" SQ.TOKSK_NM2 AS SEQSK_NM2, ")                           '請求先名2
        Sql.AppendLine(" SQ.SEIQ_SIM_YMD, ")                                     '請求開始年月日
        Sql.AppendLine(" SQ.SEIQ_FL, ")                                          '請求フラグ
        Sql.AppendLine(" SQ.NYUKIN_GRP_KBN, ")                                   '入金グループ区分
        Sql.AppendLine(" SQ.EIG_TNT_CD, ")                                       '営業担当者コード
        Sql.AppendLine(" SQ.TOKSK_BNR_CD, ")                                     '得意先区分コード
        Sql.AppendLine(" SQ.TAX_PROC_FL, ")                                      '消費税処理方式区分
        Sql.AppendLine(" SQ.SIYO_KBN, ")                                         '使用区分
        Sql.AppendLine(" SQ.WR_USER_NAME, ")                                     'WRユーザー名
        ' Style 121 turns SIME_TIME into text holding date, time and milliseconds.
        Sql.AppendLine(" CONVERT(VARCHAR, SQ.SIME_TIME, 121) AS SIME_TIME, ")    '締時刻
        Sql.AppendLine(" IsNull(M29.TAN_NM, '') AS TAN_NM, ")                    '担当者名
        Sql.AppendLine(" IsNull(M20.JIGYOU_RM, '') AS JIGYOU_RM, ")              '事業所略称
        Sql.AppendLine(" IsNull(M31.TOKSK_BNR_NM, '') AS TOKSK_BNR_NM ")         ' 得意先版名称
        Sql.AppendLine("FROM ")
        Sql.AppendLine(m_wkTblNm & " AS WK2 ")
        Sql.AppendLine(" INNER JOIN M32_TOKSK AS SQ ON ")
        Sql.AppendLine("  (SQ.TOKSK_CD = WK2.SEQSK_CD AND SQ.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN M63_SEQSK_ZAN AS M63 ON ")
        Sql.AppendLine("  (M63.SEQSK_CD = WK2.SEQSK_CD AND M63.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN M29_TANTO AS M29 ON ")
        Sql.AppendLine("  (M29.TAN_CD = SQ.EIG_TNT_CD AND M29.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN M20_JIGYOUSYO AS M20 ON ")
        Sql.AppendLine("  (M20.JIGYOU_CD = SQ.JIGYOU_CD AND M20.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN M31_TOKSK_BNR AS M31 ON ")
        Sql.AppendLine("  (M31.TOKSK_BNR_CD = SQ.TOKSK_BNR_CD AND M31.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")

        '前締更新前請求のみを算出
        Sql.AppendLine(" LEFT JOIN (")
        ' A1 sums ZEIOFF plus IKKATUZEI over posted records whose slip type has GENKAKE_FL 1. The
        ' IsNull wraps the whole addition, so a record with either column NULL contributes 0, and
        ' a code with no such records gets ZENKAI 0 in the outer select.
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" WK.SEQSK_CD, ")
        Sql.AppendLine(" SUM(IsNull(RUI.ZEIOFF + RUI.IKKATUZEI, 0)) AS ZENKAI  ")     '当月迄残　（当月迄売上額　＋　消費税）
        Sql.AppendLine("FROM ")
        Sql.AppendLine(m_wkTblNm & " AS WK ")
        Sql.AppendLine(" LEFT JOIN R12_SEIQ AS RUI ON ")
        Sql.AppendLine("  (RUI.SEQSK_CD = WK.SEQSK_CD AND RUI.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON ")
        Sql.AppendLine("  (DN.DENKU_CD = RUI.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" RUI.KEIJO_FL = " & CStr(1) & " AND ")                      '計上フラグ
        ' Both bounds are strict, so records dated on the previous closing date or on the current
        ' one are not part of ZENKAI. The records on the current date are summed by the payment,
        ' adjustment and sales queries.
        Sql.AppendLine(" RUI.SEIQ_YMD > WK.ST_SEZN_YMD AND ")
        Sql.AppendLine(" RUI.SEIQ_YMD < '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ") '請求日
        Sql.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ")                     '現掛け区分
        Sql.AppendLine(" WK.TANID = '" & FK01.gstrTanmatu & "' AND WK.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine("GROUP BY WK.SEQSK_CD ")
        Sql.AppendLine(") AS A1 ON ")
        Sql.AppendLine("  (A1.SEQSK_CD  = WK2.SEQSK_CD) ")

        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" WK2.TANID = '" & FK01.gstrTanmatu & "' AND WK2.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")

        SubMakeSQL_SeiqRui_Zenkai = Sql.ToString()

    End Function

    ''' <summary>
    ''' Sums ZEIOFF plus ZEI of posted records dated exactly on the closing date, with DEN_BNR_CD
    ''' '6' and a slip type having GENKAKE_FL 1. It negates the total, so NYU_KIN is positive when
    ''' those records carry negative amounts. Codes with no such records return no row and get 0
    ''' after the merge.
    ''' </summary>
    Public Function SubMakeSQL_SeiqRui_Nyukin() As String
        'ローカル変数
        Dim Sql As New StringBuilder()       'SQL編集領域
        Dim strTmp As String = ""

        Sql.Length = 0
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" WK.SEQSK_CD,  ")                                                                       '請求先コード
        Sql.AppendLine(" (SUM(IsNull(RUI.ZEIOFF + RUI.ZEI, 0)) * -1) AS NYU_KIN  ")                             '入金額
        Sql.AppendLine("FROM ")
        Sql.AppendLine(m_wkTblNm & " AS WK ")
        Sql.AppendLine(" LEFT JOIN R12_SEIQ AS RUI ON ")
        Sql.AppendLine("  (RUI.SEQSK_CD = WK.SEQSK_CD AND RUI.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON ")
        Sql.AppendLine("  (DN.DENKU_CD = RUI.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" RUI.KEIJO_FL = " & CStr(1) & " AND ")                        '計上フラグ
        ' When no balance row existed, ST_SEZN_YMD holds eight spaces. These sort below digit
        ' strings, so this test then passes for any date.
        Sql.AppendLine(" RUI.SEIQ_YMD > WK.ST_SEZN_YMD AND ")
        Sql.AppendLine(" RUI.SEIQ_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")      '請求日
        Sql.AppendLine(" RUI.DEN_BNR_CD = '6' AND ")                                                '伝票版区分
        Sql.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ")                       '現掛け区分
        Sql.AppendLine(" WK.TANID = '" & FK01.gstrTanmatu & "' AND WK.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine("GROUP BY WK.SEQSK_CD ")

        SubMakeSQL_SeiqRui_Nyukin = Sql.ToString()

    End Function

    ''' <summary>
    ''' Same shape as the payment query, but it matches the listed DENKU_CD values and has no
    ''' C06_DENKU join. The negated sum becomes NYU_TYOSEI.
    ''' </summary>
    Public Function SubMakeSQL_SeiqRui_Nyukin_Tyosei() As String
        'ローカル変数
        Dim Sql As New StringBuilder()       'SQL編集領域
        Dim strTmp As String = ""

        Sql.Length = 0
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" WK.SEQSK_CD,  ")                                                                       '請求先コード
        Sql.AppendLine(" (SUM(IsNull(RUI.ZEIOFF + RUI.ZEI, 0)) * -1) AS NYU_TYOSEI  ")                          '入金調整額
        Sql.AppendLine("FROM ")
        Sql.AppendLine(m_wkTblNm & " AS WK ")
        Sql.AppendLine(" LEFT JOIN R12_SEIQ AS RUI ON ")
        Sql.AppendLine("  (RUI.SEQSK_CD = WK.SEQSK_CD AND RUI.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" RUI.KEIJO_FL = " & CStr(1) & " AND ")                        '計上フラグ
        Sql.AppendLine(" RUI.SEIQ_YMD > WK.ST_SEZN_YMD AND ")
        Sql.AppendLine(" RUI.SEIQ_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")      '請求日
        Sql.AppendLine(" (RUI.DENKU_CD IN ( '617', '618', '61Y', '61Z')) AND ")                                    '伝票区分
        Sql.AppendLine(" WK.TANID = '" & FK01.gstrTanmatu & "' AND WK.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine("GROUP BY WK.SEQSK_CD ")

        SubMakeSQL_SeiqRui_Nyukin_Tyosei = Sql.ToString()

    End Function

    ''' <summary>
    ''' URI_KIN is the sum of ZEIOFF plus IKKATUZEI, and IKKATUZEI is also returned on its own. Both
    ''' cover posted records on the closing date whose slip type has GENKAKE_FL 1 and whose
    ''' DEN_BNR_CD is '5' or whose DENKU_CD is one of the two listed codes.
    ''' </summary>
    Public Function SubMakeSQL_SeiqRui_Uri() As String
        'ローカル変数
        Dim Sql As New StringBuilder()       'SQL編集領域
        Dim strTmp As String = ""

        Sql.Length = 0
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" WK.SEQSK_CD, ")                                                                        '請求先コード
        Sql.AppendLine(" SUM(IsNull(RUI.ZEIOFF + RUI.IKKATUZEI, 0)) AS URI_KIN, ")                              '今回売上額
        Sql.AppendLine(" SUM(IsNull(RUI.IKKATUZEI, 0)) AS IKKATUZEI ")                                          '一括税額
        Sql.AppendLine("FROM ")
        Sql.AppendLine(m_wkTblNm & " AS WK ")
        Sql.AppendLine(" LEFT JOIN R12_SEIQ AS RUI ON ")
        Sql.AppendLine("  (RUI.SEQSK_CD = WK.SEQSK_CD AND RUI.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine(" LEFT JOIN C06_DENKU AS DN ON ")
        Sql.AppendLine("  (DN.DENKU_CD = RUI.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" RUI.KEIJO_FL = " & CStr(1) & " AND ")                         '計上フラグ
        Sql.AppendLine(" RUI.SEIQ_YMD > WK.ST_SEZN_YMD AND ")
        Sql.AppendLine(" RUI.SEIQ_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")       '請求日
        Sql.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ")                        '現掛け区分
        Sql.AppendLine(" (RUI.DEN_BNR_CD = '5' OR ")                                                 '売上
        Sql.AppendLine("  RUI.DENKU_CD = '961' OR ")                                   '繰越　20180620
        Sql.AppendLine("  RUI.DENKU_CD = '991') AND ")                                 '内消　20180620
        Sql.AppendLine(" WK.TANID = '" & FK01.gstrTanmatu & "' AND WK.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine("GROUP BY WK.SEQSK_CD ")

        SubMakeSQL_SeiqRui_Uri = Sql.ToString()

    End Function

    ''' <summary>
    ''' Counts distinct slips: the inner query groups by billing code and DATA_NO, and the outer
    ''' query counts those groups. Example: five records spread over two DATA_NO values give
    ''' URI_MAISU 2. Unlike the sales query, no slip-type condition is applied.
    ''' </summary>
    Public Function SubMakeSQL_SeiqRui_UriMaisu() As String
        'ローカル変数
        Dim Sql As New StringBuilder()       'SQL編集領域
        Dim strTmp As String = ""

        Sql.Length = 0
        Sql.AppendLine("SELECT A.SEQSK_CD, COUNT(*) AS URI_MAISU FROM ")
        Sql.AppendLine("(")
        Sql.AppendLine("SELECT ")
        Sql.AppendLine(" WK.SEQSK_CD, ")                                                                        '請求先コード
        Sql.AppendLine(" DATA_NO ")
        Sql.AppendLine("FROM ")
        Sql.AppendLine(m_wkTblNm & " AS WK ")
        Sql.AppendLine(" LEFT JOIN R12_SEIQ AS RUI ON ")
        Sql.AppendLine("  (RUI.SEQSK_CD = WK.SEQSK_CD AND RUI.KAISYA_CD = '" & FK01.gstrKaiCd & "') ")
        Sql.AppendLine("WHERE ")
        Sql.AppendLine(" RUI.KEIJO_FL = " & CStr(1) & " AND ")                         '計上フラグ
        Sql.AppendLine(" RUI.SEIQ_YMD > WK.ST_SEZN_YMD AND ")
        Sql.AppendLine(" RUI.SEIQ_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")       '請求日
        Sql.AppendLine(" (RUI.DEN_BNR_CD = '5') AND ")                                               '売上
        Sql.AppendLine(" WK.TANID = '" & FK01.gstrTanmatu & "' AND WK.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
        Sql.AppendLine("GROUP BY WK.SEQSK_CD, RUI.DATA_NO ")
        Sql.AppendLine(") AS A ")
        Sql.AppendLine("GROUP BY SEQSK_CD ")

        SubMakeSQL_SeiqRui_UriMaisu = Sql.ToString()

    End Function

    '========================================================================================
    '機能      :明細データテーブル作成
    '
    '返り値    :return = 0 ： 正常処理
    '           :return <> 0 ： 異常終了　（エラーコードが返る）
    '
    '機能説明  :元帳データのテーブルをm_dsに追加する
    '
    '備考      :なし
    '========================================================================================
    Public Function FK26_GetData_Meisai(ByVal PI_SeqskCd As String, _
                                  ByRef PO_ErrMsg As String) As Integer


        'ローカル変数
        Dim RtnInt As Integer             'メソッドの戻り値


        ' The billing code is trimmed, and the four detail tables for it are loaded into m_ds.
        ' gdtFK26_Meisai then holds payment lines first, then sale lines in the order set by
        ' JyuSort. Closing-time tax lines go either after each site or once at the end. Returns 0
        ' on success, or -255 with the failing loader's message in PO_ErrMsg.
        Try
            RtnInt = -255
            PO_ErrMsg = ""

            PI_SeqskCd = PI_SeqskCd.Trim

            '受注データの取得
            If GetData_JyuUriage(PI_SeqskCd, PO_ErrMsg) < 0 Then
                GoTo EXITPROC
            End If

            '売上データの取得
            If GetData_UriMeisai(PI_SeqskCd, PO_ErrMsg) < 0 Then
                GoTo EXITPROC
            End If

            '入金データの取得
            If GetData_NykMeisai(PI_SeqskCd, PO_ErrMsg) < 0 Then
                GoTo EXITPROC
            End If

            '請求時消費税データの取得
            If GetData_SeiqZei(PI_SeqskCd, PO_ErrMsg) < 0 Then
                GoTo EXITPROC
            End If


            ' bPrnoFlg selects site-level tax placement. It is True only when the master record
            ' fetched by FK02_Search_Seqsk has TAX_PROC_FL 0 and TAX_GENBA_BETU set to chkOn.
            Dim bPrnoFlg As Boolean = False

            '得意先マスタから、得意先標準版による印刷のチェック
            FK02.FK02_Search_Seqsk(PI_SeqskCd, False, FK02.FK02Siyokbn.SiyoAll, "")
            '0:請求先基準 1:現場基準
            If FK02.gusrFK02_Seqsk.TAX_PROC_FL = 0 _
                AndAlso FK02.gusrFK02_Seqsk.TAX_GENBA_BETU = FKDef.genmTaxGenbaBetu.chkOn Then
                bPrnoFlg = True
            End If


            '受注ソート順の売上データごとに、データNoの同じ明細を行番号順に格納する
            Dim dtTmp As DataTable
            ' dtTmp is a row-by-row copy of JyuSort. It drives the loop below, so its order is the
            ' ORDER BY of GetData_JyuUriage.
            dtTmp = m_ds.Tables("JyuSort").Clone

            Dim i As Integer
            For i = 0 To (m_ds.Tables("JyuSort").Rows.Count - 1) Step 1
                dtTmp.ImportRow(m_ds.Tables("JyuSort").Rows(i))
            Next i

            Dim dtMeisai As DataTable
            ' dtMeisai takes the UriMeisai columns and starts with the payment rows. ImportRow
            ' matches columns by name, so only columns present in the UriMeisai layout are carried
            ' over.
            dtMeisai = m_ds.Tables("UriMeisai").Clone
            For i = 0 To (m_ds.Tables("NykMeisai").Rows.Count - 1) Step 1
                dtMeisai.ImportRow(m_ds.Tables("NykMeisai").Rows(i))
            Next i


            Dim adtRows() As DataRow = Nothing
            For i = 0 To (dtTmp.Rows.Count - 1)
                adtRows = Nothing

                ' A rental sale takes every line of its DATA_NO. Any other sale takes only the
                ' lines with the same JMEI_SEQ, so a slip with several order lines is spread
                ' across the sorted order rows. Lines are appended in LINE_NO order.
                If CInt(dtTmp.Rows(i)("RENTAL_FL")) = 1 Then
                    adtRows = m_ds.Tables("UriMeisai").Select("DATA_NO = " & CStr(CInt(dtTmp.Rows(i)("DATA_NO"))) & "", "LINE_NO ASC")
                Else
                    adtRows = m_ds.Tables("UriMeisai").Select("DATA_NO = " & CStr(CInt(dtTmp.Rows(i)("DATA_NO"))) & " AND JMEI_SEQ = " & CStr(CInt(dtTmp.Rows(i)("JMEI_SEQ"))) & "", "LINE_NO ASC")
                End If

                Dim j As Integer
                For j = 0 To (adtRows.Length - 1)
                    dtMeisai.ImportRow(adtRows(j))
                Next j


                If bPrnoFlg = True Then
                    ' At the last row, or when the next row's trimmed GENBA_CD differs, that
                    ' site's tax rows are appended. Example: sites A, A, B append A's tax rows
                    ' after the second A and B's after B. OrElse stops Rows(i + 1) from being read
                    ' past the end.
                    If i = dtTmp.Rows.Count - 1 OrElse CStr(dtTmp.Rows(i)("GENBA_CD")).Trim <> CStr(dtTmp.Rows(i + 1)("GENBA_CD")).Trim Then

                        Dim sqSkCd As String = CStr(dtTmp.Rows(i)("SEQSK_CD")).Trim
                        Dim genbaCd As String = CStr(dtTmp.Rows(i)("GENBA_CD")).Trim

                        Dim adtRowsZei() As DataRow = Nothing
                        adtRowsZei = m_ds.Tables("SeiqZei").Select("TOKSK_CD = '" & sqSkCd & "' AND GENBA_CD = '" & genbaCd & "'", "LINE_NO ASC")

                        Dim k As Integer
                        For k = 0 To (adtRowsZei.Length - 1)
                            dtMeisai.ImportRow(adtRowsZei(k))
                        Next k

                    End If
                End If

            Next i

            '現場基準でない場合の処理
            If bPrnoFlg = False Then
                ' Without site-level placement, the tax rows for the billing code from the first
                ' row of MDL_DL18_001.m_dtPrintOn are appended once, after all sale lines. If that
                ' table has no rows, the exception is caught and returned as the error message.
                Dim adtRowsZeiPrnOn() As DataRow = Nothing

                Dim sqSkCdPrnOn As String = ""
                sqSkCdPrnOn = CStr(MDL_DL18_001.m_dtPrintOn.Rows(0)("SEQSK_CD"))

                adtRowsZeiPrnOn = m_ds.Tables("SeiqZei").Select("TOKSK_CD = '" & sqSkCdPrnOn & "'", "LINE_NO ASC")

                Dim m As Integer
                For m = 0 To (adtRowsZeiPrnOn.Length - 1)
                    dtMeisai.ImportRow(adtRowsZeiPrnOn(m))
                Next m

            End If


            ' Copies every dtMeisai row into a new table named Meisai with the same columns.
            gdtFK26_Meisai = dtMeisai.Clone
            gdtFK26_Meisai.TableName = "Meisai"

            Dim adtMeisai() As DataRow = dtMeisai.Select("")
            For i = 0 To (adtMeisai.Length - 1)
                gdtFK26_Meisai.ImportRow(adtMeisai(i))
            Next i


            RtnInt = 0

        Catch ex As Exception
            Dim stack As New StackTrace()
            Dim frame As StackFrame = stack.GetFrame(0)
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf + _
                      frame.GetMethod().ReflectedType.ToString() + vbCrLf + _
                      frame.GetMethod().Name
        End Try
EXITPROC:
        FK26_GetData_Meisai = RtnInt

    End Function

    ''' <summary>
    ''' Loads JyuSort: one row per distinct combination of sale header and order-line sequence for
    ''' the billing code on the closing date. Its order decides the order of sale lines in the
    ''' detail list.
    ''' </summary>
    Private Function GetData_JyuUriage(ByVal PI_SeqskCd As String, _
                                       ByRef PO_ErrMsg As String) As Integer

        'ローカル変数
        Dim strSQL As New StringBuilder
        Dim RtnInt As Integer             'メソッドの戻り値

        Try
            RtnInt = -255
            PO_ErrMsg = ""

            strSQL.Length = 0
            strSQL.AppendLine("SELECT ")
            strSQL.AppendLine(" S.* ")
            strSQL.AppendLine("FROM ")
            strSQL.AppendLine(" ( ")

            'H.JYU_NOの全ヌル回避 20180620
            strSQL.AppendLine("SELECT DISTINCT ")
            strSQL.AppendLine(" H.SEQSK_CD, ")
            strSQL.AppendLine(" H.TOKSK_CD, ")
            strSQL.AppendLine(" (H.TOKSK_NM1 + H.TOKSK_NM2) TOKSK_NM1_2, ")
            strSQL.AppendLine(" H.GENBA_CD, ")
            strSQL.AppendLine(" H.START_YMD AS START_YMD, ")
            strSQL.AppendLine(" H.DEN_YMD, ")
            ' SORT_YMD uses START_YMD when it is set, otherwise DEN_YMD.
            strSQL.AppendLine(" (CASE WHEN H.START_YMD <>'' THEN H.START_YMD ELSE H.DEN_YMD END) AS SORT_YMD, ")
            strSQL.AppendLine(" H.DEN_NO, ")
            strSQL.AppendLine(" H.DATA_NO, ")
            strSQL.AppendLine(" H.JDATA_NO, ")
            strSQL.AppendLine(" H.RENTAL_FL, ")
            strSQL.AppendLine(" H.IMPORT_FL, ")
            ' Blank order numbers become C_JYU_NO and missing order lines become C_JYU_LINE_NO, so
            ' every row has a fixed value to sort on instead of a blank or NULL.
            strSQL.AppendLine(" (CASE WHEN H.JYU_NO = '' THEN '" & C_JYU_NO & "' ELSE H.JYU_NO END) AS JYU_NO,")
            strSQL.AppendLine(" B.JMEI_SEQ, ")
            strSQL.AppendLine(" ISNULL(JB.LINE_NO, " & CStr(C_JYU_LINE_NO) & ") AS JYU_LINE_NO, ")
            ' KESSAN_AKADEN is 1 when the header is not rental but the line is. Because it sorts
            ' descending, such rows come first within a site.
            strSQL.AppendLine(" (CASE WHEN (H.RENTAL_FL=0 AND B.RENTAL_FL=1) THEN 1 ELSE 0 END) AS KESSAN_AKADEN ")
            strSQL.AppendLine("FROM ")

            strSQL.AppendLine(" D11_URI_HD AS H ")
            strSQL.AppendLine(" LEFT JOIN D12_URI_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN D07_JYU_BD AS JB ON JB.JDATA_NO = H.JDATA_NO AND JB.JMEI_SEQ = B.JMEI_SEQ AND JB.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN D06_JYU_HD AS JH ON JH.JDATA_NO = JB.JDATA_NO AND JH.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")


            strSQL.AppendLine("WHERE ")
            strSQL.AppendLine(" H.SEQSK_CD = '" & PI_SeqskCd.Replace("'", "''") & "' AND  ")


            strSQL.AppendLine(" H.KEIJO_FL = " & CStr(1) & " AND ")
            strSQL.AppendLine(" H.SIME_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")

            ' Leaves out headers that have a KESSAN_SETL_YMD, and lines with DENKU_CD '991' or
            ' '961'. The '991' lines are loaded separately by GetData_SeiqZei.
            strSQL.AppendLine(" H.KESSAN_SETL_YMD = '' AND ")
            strSQL.AppendLine(" B.DENKU_CD <> '991' AND ")
            strSQL.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ") '現掛け区分
            strSQL.AppendLine(" H.SIME_TYPE = " & CStr(0) & " AND ")

            strSQL.AppendLine(" B.DENKU_CD <> '961' AND ") '売上伝票からは繰越を省く

            strSQL.AppendLine(" H.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")


            strSQL.AppendLine(") AS S ")

            strSQL.AppendLine(" WHERE ")
            ' Drops rental rows that matched no order line and have IMPORT_FL 0.
            strSQL.AppendLine(" NOT (S.RENTAL_FL = 1 AND S.JYU_LINE_NO = " & CStr(C_JYU_LINE_NO) & " AND IMPORT_FL = 0) ")

            strSQL.AppendLine(" ORDER BY ")
            strSQL.AppendLine(" S.SEQSK_CD ASC, S.TOKSK_CD ASC, S.GENBA_CD ASC, S.KESSAN_AKADEN DESC, S.SORT_YMD ASC, S.JYU_NO ASC, S.JYU_LINE_NO ASC ,S.DEN_NO ASC ")

            ' Remove throws when the table does not exist yet. The empty Catch lets the first call
            ' go on, and later calls replace the previous table.
            Try
                m_ds.Tables.Remove("JyuSort")
            Catch ex As Exception

            End Try

            If gcnnMain.ExecuteAdapter(strSQL.ToString, m_ds, "JyuSort") < 0 Then
                PO_ErrMsg = "売上データ(受注ソート用)の読み込みに失敗しました"
                GoTo EXITPROC
            End If

            RtnInt = 0

        Catch ex As Exception
            Dim stack As New StackTrace()
            Dim frame As StackFrame = stack.GetFrame(0)
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf + _
                      frame.GetMethod().ReflectedType.ToString() + vbCrLf + _
                      frame.GetMethod().Name
        End Try
EXITPROC:
        GetData_JyuUriage = RtnInt


    End Function

    ''' <summary>
    ''' Loads UriMeisai: the sale lines on the closing date, with slip-type, tax-class, product-type
    ''' and print-name lookups that fall back to empty values. DEN_BNR_CD is the constant '5',
    ''' compared with '6' for payment lines and '9' for tax lines in the merged table.
    ''' </summary>
    Private Function GetData_UriMeisai(ByVal PI_SeqskCd As String, _
                                               ByRef PO_ErrMsg As String) As Integer

        'ローカル変数
        Dim strSQL As New StringBuilder
        Dim RtnInt As Integer             'メソッドの戻り値

        Try
            RtnInt = -255
            PO_ErrMsg = ""

            strSQL.Length = 0
            strSQL.AppendLine("SELECT ")
            strSQL.AppendLine(" '5' AS DEN_BNR_CD, ")
            strSQL.AppendLine(" (CASE WHEN H.START_YMD <>'' THEN H.START_YMD ELSE H.DEN_YMD END) AS SORT_YMD, ")

            strSQL.AppendLine(" H.DEN_YMD, ")
            strSQL.AppendLine(" H.DEN_NO, ")
            strSQL.AppendLine(" H.DATA_NO, ")
            strSQL.AppendLine(" H.JDATA_NO, ")
            strSQL.AppendLine(" H.TAX_PROC_FL, ")
            strSQL.AppendLine(" B.JMEI_SEQ, ")
            strSQL.AppendLine(" H.TOKSK_CD, ")
            strSQL.AppendLine(" (H.TOKSK_NM1 + H.TOKSK_NM2) TOKSK_NM1_2, ")
            strSQL.AppendLine(" H.GENBA_CD, ")
            strSQL.AppendLine(" H.GENBA_NM1, ")
            strSQL.AppendLine(" H.GENBA_NM2, ")
            strSQL.AppendLine(" (CASE WHEN (H.RENTAL_FL=0 AND B.RENTAL_FL=1) THEN 1 ELSE 0 END) AS KESSAN_AKADEN, ")
            strSQL.AppendLine(" H.HENK_YMD, ")
            strSQL.AppendLine(" B.SYUKKA_DATA_NO, ")
            strSQL.AppendLine(" B.MEI_SEQ, ")
            strSQL.AppendLine(" B.KEIZOKU_FL,")
            strSQL.AppendLine(" B.GYO_SYU_FL, ")

            strSQL.AppendLine(" B.JYU_NO, ")
            strSQL.AppendLine(" B.JDATA_NO, ")
            strSQL.AppendLine(" B.DENKU_CD, ")
            strSQL.AppendLine(" B.LINE_NO, ")
            strSQL.AppendLine(" B.HIN_CD, ")
            strSQL.AppendLine(" B.HIN_NM1, ")
            strSQL.AppendLine(" B.KIKAKU, ")
            strSQL.AppendLine(" B.SUR, ")
            strSQL.AppendLine(" B.TANI_NM, ")
            strSQL.AppendLine(" B.TANKA, ")
            strSQL.AppendLine(" B.KIN, ")
            strSQL.AppendLine(" B.ZEIOFF, ")
            strSQL.AppendLine(" B.IKKATUZEI, ")
            strSQL.AppendLine(" B.BIKOU, ")
            strSQL.AppendLine(" B.TUKISU, ")
            strSQL.AppendLine(" B.NISSU, ")
            strSQL.AppendLine(" B.OFF_YMD, ")
            strSQL.AppendLine(" B.KIKAN_FROM, ")
            strSQL.AppendLine(" B.KIKAN_TO, ")

            strSQL.AppendLine(" IsNull(B.ZEIRIT, 0) AS ZEIRIT, ")


            strSQL.AppendLine(" IsNull(DN.DENKU_RM, '') AS DENKU_RM, ")
            strSQL.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")
            strSQL.AppendLine(" IsNull(HNS.HIN_SYU_RM, '') AS HIN_SYU_RM, ")
            strSQL.AppendLine(" IsNull(HNS.HIN_SYU_BNR, '') AS HIN_SYU_BNR, ")
            strSQL.AppendLine(" IsNull(HN.HOSYO_TYPE_FL, '') AS HOSYO_TYPE_FL, ")


            strSQL.AppendLine(" IsNull(INS.OUTHIN_CD, '') AS OUTHIN_CD, ")
            strSQL.AppendLine(" IsNull(INS.HIN_NM, '') AS OUTHIN_NM1 ")
            strSQL.AppendLine("FROM ")
            strSQL.AppendLine(" D11_URI_HD AS H ")
            strSQL.AppendLine(" INNER JOIN D12_URI_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            ' The tax-class join accepts ZEIBUN 1 or 2 here and in the payment query, but only 1
            ' in the tax-line query.
            strSQL.AppendLine(" LEFT JOIN M01_KAZEI_HD AS ZE ON ZE.KAZEI = B.KAZEI_CD AND ( ZE.ZEIBUN = " & CStr(1) & _
                                                                                      " OR ZE.ZEIBUN = " & CStr(2) & ") ")
            strSQL.AppendLine(" LEFT JOIN M29_TANTO AS TN ON TN.TAN_CD = H.TAN_CD AND TN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN M09_TOKSK_HIN_INSATU AS INS ON INS.TOKSK_CD = H.TOKSK_CD AND INS.HIN_CD = B.HIN_CD AND INS.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN M62_HIN_SYU AS HNS ON HNS.HIN_SYU_CD = B.HIN_SYU_CD AND HNS.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN M52_HIN AS HN ON HN.HIN_CD = B.HIN_CD AND HN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine("WHERE ")
            strSQL.AppendLine(" H.KEIJO_FL = " & CStr(1) & " AND ")
            strSQL.AppendLine(" H.SIME_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            strSQL.AppendLine(" H.KESSAN_SETL_YMD = '' AND ")
            strSQL.AppendLine(" B.DENKU_CD <> '991' AND ")
            strSQL.AppendLine(" H.SIME_TYPE = " & CStr(0) & " AND ")
            strSQL.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ") '現掛け区分
            strSQL.AppendLine(" H.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")

            strSQL.AppendLine(" ORDER BY ")
            ' Ordered by site, slip date, slip number, DATA_NO and line. The detail builder
            ' re-selects rows by DATA_NO and LINE_NO, so this order only sets the order of Select
            ' results that tie.
            strSQL.AppendLine(" H.GENBA_CD ASC, H.DEN_YMD ASC, H.DEN_NO ASC, H.DATA_NO ASC, B.LINE_NO, B.GYO_SYU_FL ASC ")

            Try
                m_ds.Tables.Remove("UriMeisai")
            Catch ex As Exception

            End Try


            'レンタルの売上は、売上IDがデータセットに複数の売上番号を持っている場合があるため、売上番号で判断、削除
            If gcnnMain.ExecuteAdapter(strSQL.ToString, m_ds, "UriMeisai") < 0 Then
                PO_ErrMsg = "売上明細データの読み込みに失敗しました"
                GoTo EXITPROC
            End If

            Dim DelRows() As DataRow = Nothing
            Dim idx_Del As Integer = 0
            ' Candidates are lines with HIN_SYU_BNR 101 or 102, a blank HENK_YMD and KEIZOKU_FL 0.
            ' For a candidate whose SYUKKA_DATA_NO also appears on a line with HENK_YMD set, each
            ' such dated line with MEI_SEQ 1 is removed. Example: SYUKKA_DATA_NO 7 has a blank
            ' line, a dated MEI_SEQ 1 line and a dated MEI_SEQ 2 line; only the dated MEI_SEQ 1
            ' line goes.
            DelRows = m_ds.Tables("UriMeisai").Select("(HIN_SYU_BNR = " & CStr(101) & " OR HIN_SYU_BNR = " & CStr(102) & ") AND HENK_YMD ='' AND KEIZOKU_FL = 0", "")
            Dim lWkSyukkaNo As Integer
            For idx_Del = 0 To (DelRows.Length - 1) Step 1
                lWkSyukkaNo = CInt(DelRows(idx_Del)("SYUKKA_DATA_NO"))
                If m_ds.Tables("UriMeisai").Select(" HENK_YMD <> '' AND SYUKKA_DATA_NO = " & CStr(lWkSyukkaNo)).Length > 0 Then
                    ' Runs backwards so RemoveAt keeps the remaining indexes valid. The empty Then
                    ' branch means a row is removed only when all three tests match.
                    For idx As Integer = m_ds.Tables("UriMeisai").Rows.Count - 1 To 0 Step -1
                        Dim dr As DataRow = m_ds.Tables("UriMeisai").Rows(idx)
                        If Not CInt(dr("SYUKKA_DATA_NO")) = lWkSyukkaNo OrElse _
                                   CStr(dr("HENK_YMD")).Trim = "" OrElse _
                                   CInt(dr("MEI_SEQ")) <> 1 Then
                        Else
                            m_ds.Tables("UriMeisai").Rows.RemoveAt(idx)
                        End If
                    Next idx
                End If
            Next idx_Del

            RtnInt = 0

        Catch ex As Exception
            Dim stack As New StackTrace()
            Dim frame As StackFrame = stack.GetFrame(0)
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf + _
                      frame.GetMethod().ReflectedType.ToString() + vbCrLf + _
                      frame.GetMethod().Name
        End Try
EXITPROC:
        GetData_UriMeisai = RtnInt


    End Function


    ''' <summary>
    ''' Loads SeiqZei: the DENKU_CD '991' lines on the closing date, in the layout of UriMeisai. It
    ''' uses constant DEN_BNR_CD '9' and a fixed site name, with zero or empty product-type and
    ''' print-name columns, so these rows fill the same columns when imported into the detail table.
    ''' The detail builder picks them out by TOKSK_CD and GENBA_CD.
    ''' </summary>
    Private Function GetData_SeiqZei(ByVal PI_SeqskCd As String, _
                                       ByRef PO_ErrMsg As String) As Integer

        'ローカル変数
        Dim strSQL As New StringBuilder
        Dim RtnInt As Integer             'メソッドの戻り値

        Try
            RtnInt = -255
            PO_ErrMsg = ""

            strSQL.Length = 0
            strSQL.AppendLine("SELECT ")
            strSQL.AppendLine(" '9' AS DEN_BNR_CD, ")
            strSQL.AppendLine(" (CASE WHEN H.START_YMD <>'' THEN H.START_YMD ELSE H.DEN_YMD END) AS SORT_YMD, ")
            strSQL.AppendLine(" H.DEN_YMD, ")
            strSQL.AppendLine(" H.DEN_NO, ")
            strSQL.AppendLine(" H.DATA_NO, ")
            strSQL.AppendLine(" H.JDATA_NO, ")
            strSQL.AppendLine(" H.TAX_PROC_FL, ")
            strSQL.AppendLine(" B.JMEI_SEQ, ")
            strSQL.AppendLine(" H.TOKSK_CD, ")
            strSQL.AppendLine(" H.GENBA_CD, ")
            strSQL.AppendLine(" '請求時消費税' AS GENBA_NM1, ")
            strSQL.AppendLine(" '' AS GENBA_NM2, ")
            strSQL.AppendLine(" (CASE WHEN (H.RENTAL_FL=0 AND B.RENTAL_FL=1) THEN 1 ELSE 0 END) AS KESSAN_AKADEN, ")
            strSQL.AppendLine(" B.GYO_SYU_FL, ")

            strSQL.AppendLine(" B.JYU_NO, ")
            strSQL.AppendLine(" B.JDATA_NO, ")
            strSQL.AppendLine(" B.DENKU_CD, ")
            strSQL.AppendLine(" B.LINE_NO, ")
            strSQL.AppendLine(" B.HIN_CD, ")
            strSQL.AppendLine(" B.HIN_NM1, ")
            strSQL.AppendLine(" B.KIKAKU, ")
            strSQL.AppendLine(" B.SUR, ")
            strSQL.AppendLine(" B.TANI_NM, ")
            strSQL.AppendLine(" B.TANKA, ")
            strSQL.AppendLine(" B.KIN, ")
            strSQL.AppendLine(" B.ZEIOFF, ")
            strSQL.AppendLine(" B.IKKATUZEI, ")
            strSQL.AppendLine(" B.BIKOU, ")
            strSQL.AppendLine(" B.TUKISU, ")
            strSQL.AppendLine(" B.NISSU, ")
            strSQL.AppendLine(" B.OFF_YMD, ")
            strSQL.AppendLine(" B.KIKAN_FROM, ")
            strSQL.AppendLine(" B.KIKAN_TO, ")

            strSQL.AppendLine(" IsNull(B.ZEIRIT, 0) AS ZEIRIT, ")

            strSQL.AppendLine(" IsNull(DN.DENKU_RM, '') AS DENKU_RM, ")
            strSQL.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")
            strSQL.AppendLine(" '' AS HIN_SYU_RM, ")
            strSQL.AppendLine(" 0 AS HIN_SYU_BNR, ")
            strSQL.AppendLine(" 0 AS HOSYO_TYPE_FL, ")

            strSQL.AppendLine(" '' AS OUTHIN_CD, ")
            strSQL.AppendLine(" '' AS OUTHIN_NM1 ")

            strSQL.AppendLine("FROM ")
            strSQL.AppendLine(" D11_URI_HD AS H ")
            strSQL.AppendLine(" INNER JOIN D12_URI_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            ' Only ZEIBUN 1 tax classes supply KAZEI_RM here; others leave it empty.
            strSQL.AppendLine(" LEFT JOIN M01_KAZEI_HD AS ZE ON ZE.KAZEI = B.KAZEI_CD AND ZE.ZEIBUN = " & CStr(1) & " ")

            strSQL.AppendLine(" LEFT JOIN M29_TANTO AS TN ON TN.TAN_CD = H.TAN_CD AND TN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine("WHERE ")
            strSQL.AppendLine(" B.DENKU_CD = '991' AND ")
            strSQL.AppendLine(" H.KEIJO_FL = " & CStr(1) & " AND ")
            strSQL.AppendLine(" H.SIME_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            strSQL.AppendLine(" H.KESSAN_SETL_YMD = '' AND ")
            strSQL.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ") '現掛け区分
            strSQL.AppendLine(" H.SIME_TYPE = " & CStr(0) & " AND ")
            strSQL.AppendLine(" H.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" ORDER BY ")
            strSQL.AppendLine(" H.GENBA_CD ASC, H.DEN_YMD ASC, H.DEN_NO ASC, H.DATA_NO ASC, B.LINE_NO, B.GYO_SYU_FL ASC ")


            Try
                m_ds.Tables.Remove("SeiqZei")
            Catch ex As Exception

            End Try

            If gcnnMain.ExecuteAdapter(strSQL.ToString, m_ds, "SeiqZei") < 0 Then
                PO_ErrMsg = "請求時消費税データの読み込みに失敗しました"
                GoTo EXITPROC
            End If

            RtnInt = 0

        Catch ex As Exception
            Dim stack As New StackTrace()
            Dim frame As StackFrame = stack.GetFrame(0)
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf + _
                      frame.GetMethod().ReflectedType.ToString() + vbCrLf + _
                      frame.GetMethod().Name
        End Try
EXITPROC:
        GetData_SeiqZei = RtnInt


    End Function

    ''' <summary>
    ''' Loads NykMeisai: the payment lines for the billing code on the closing date. Each
    ''' sale-specific column gets a constant so the rows fit the sale-line layout: DEN_BNR_CD '6',
    ''' TAX_PROC_FL 9, a fixed site name, and zero quantity, price and tax amounts. SORT_YMD is
    ''' simply the slip date.
    ''' </summary>
    Private Function GetData_NykMeisai(ByVal PI_SeqskCd As String, _
                                              ByRef PO_ErrMsg As String) As Integer

        'ローカル変数
        Dim strSQL As New StringBuilder
        Dim RtnInt As Integer             'メソッドの戻り値

        Try
            RtnInt = -255
            PO_ErrMsg = ""

            strSQL.Length = 0
            strSQL.AppendLine("SELECT ")
            strSQL.AppendLine(" '6' AS DEN_BNR_CD, ")
            strSQL.AppendLine(" H.DEN_YMD AS SORT_YMD, ")
            strSQL.AppendLine(" H.DEN_YMD, ")
            strSQL.AppendLine(" H.DEN_NO, ")
            strSQL.AppendLine(" H.DATA_NO, ")
            strSQL.AppendLine(" 0 AS JDATA_NO, ")
            strSQL.AppendLine(CStr(9) & " as TAX_PROC_FL, ")
            strSQL.AppendLine(" 0 AS JMEI_SEQ, ")
            strSQL.AppendLine(" H.SEQSK_CD, ")
            strSQL.AppendLine(" H.TOKSK_CD, ")
            strSQL.AppendLine(" '' AS GENBA_CD, ")
            strSQL.AppendLine(" '入金' AS GENBA_NM1, ")  '現場名1（適用欄11バイト目から32バイトに設定）
            strSQL.AppendLine(" '' AS GENBA_NM2, ")
            strSQL.AppendLine(" 0 AS KESSAN_AKADEN, ")
            strSQL.AppendLine(" '' AS JYU_NO, ")

            strSQL.AppendLine(" B.DENKU_CD, ")
            strSQL.AppendLine(" B.LINE_NO, ")
            strSQL.AppendLine(" '' AS HIN_CD, ")
            ' HIN_NM1 joins the slip-type name and the account name with a space; either part is
            ' empty when its lookup finds nothing.
            strSQL.AppendLine(" IsNull(DN.DENKU_RM, '') + ' ' + IsNull(KZ.KOZA_NM, '') AS HIN_NM1, ")  '品名1（口座名を追加）入金CSV取込み対応 2018.07.23
            strSQL.AppendLine(" '' AS KIKAKU, ")
            strSQL.AppendLine(" '' AS HIN_SYU_RM, ")
            strSQL.AppendLine(" 0 AS SUR, ")
            strSQL.AppendLine(" '' AS TANI_NM, ")
            strSQL.AppendLine(" 0 AS TANKA, ")
            strSQL.AppendLine(" B.KIN, ")
            strSQL.AppendLine(" 0 AS ZEIOFF, ")
            strSQL.AppendLine(" 0 AS IKKATUZEI, ")
            strSQL.AppendLine(" B.BIKOU, ")
            strSQL.AppendLine(" '' AS KIKAN_FROM, ")
            strSQL.AppendLine(" '' AS KIKAN_TO, ")


            strSQL.AppendLine(" IsNull(B.ZEIRIT, 0) AS ZEIRIT, ")

            strSQL.AppendLine(" IsNull(DN.DENKU_RM, '') AS DENKU_RM, ")
            strSQL.AppendLine(" IsNull(ZE.KAZEI_RM, '') AS KAZEI_RM, ")
            strSQL.AppendLine(" '' AS OUTHIN_CD, ")
            strSQL.AppendLine(" '' AS OUTHIN_NM1 ")
            strSQL.AppendLine("FROM ")
            strSQL.AppendLine(" D71_NYUKN_HD AS H ")
            strSQL.AppendLine(" INNER JOIN D72_NYUKN_BD AS B ON B.DATA_NO = H.DATA_NO AND B.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            ' The inner join to M32_TOKSK drops payments whose billing code has no customer row
            ' for this company.
            strSQL.AppendLine(" INNER JOIN M32_TOKSK AS TK ON TK.TOKSK_CD = H.SEQSK_CD AND TK.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN C06_DENKU AS DN ON DN.DENKU_CD = B.DENKU_CD AND DN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN M01_KAZEI_HD AS ZE ON ZE.KAZEI = B.KAZEI_CD AND ( ZE.ZEIBUN = " & CStr(1) & _
                                                                                      " OR ZE.ZEIBUN = " & CStr(2) & ") ")
            strSQL.AppendLine(" LEFT JOIN M24_KOZA AS KZ ON KZ.KOZA_CD = B.KOZA_CD AND KZ.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" LEFT JOIN M29_TANTO AS TN ON TN.TAN_CD = H.TAN_CD AND TN.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")

            strSQL.AppendLine("WHERE ")
            strSQL.AppendLine(" H.SEQSK_CD = '" & PI_SeqskCd.Replace("'", "''") & "' AND  ")
            strSQL.AppendLine(" H.SIME_YMD = '" & Com06_DDto99(gusrFK26_Joken.SimeYmd) & "' AND ")
            strSQL.AppendLine(" DN.GENKAKE_FL = " & CStr(1) & " AND ") '現掛け区分
            strSQL.AppendLine(" H.SIME_TYPE = " & CStr(0) & " AND ")
            strSQL.AppendLine(" H.KAISYA_CD = '" & FK01.gstrKaiCd & "' ")
            strSQL.AppendLine(" ORDER BY ")
            ' Slip date, slip number, DATA_NO and line order; these rows go into the detail table
            ' ahead of all sale lines.
            strSQL.AppendLine(" H.DEN_YMD ASC, H.DEN_NO ASC, H.DATA_NO ASC, B.LINE_NO ASC ")


            ' Discards the NykMeisai table from an earlier call, ignoring the error raised when
            ' there is none yet.
            Try
                m_ds.Tables.Remove("NykMeisai")
            Catch ex As Exception

            End Try

            If gcnnMain.ExecuteAdapter(strSQL.ToString, m_ds, "NykMeisai") < 0 Then
                PO_ErrMsg = "入金明細データの読み込みに失敗しました"
                GoTo EXITPROC
            End If

            RtnInt = 0

        Catch ex As Exception
            Dim stack As New StackTrace()
            Dim frame As StackFrame = stack.GetFrame(0)
            PO_ErrMsg = ex.Message + vbCrLf + vbCrLf + _
                      frame.GetMethod().ReflectedType.ToString() + vbCrLf + _
                      frame.GetMethod().Name
        End Try
EXITPROC:
        GetData_NykMeisai = RtnInt

    End Function

End Module
