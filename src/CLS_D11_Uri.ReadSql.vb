Partial Public Class CLS_D11_Uri
    ''' <summary>
    ''' Builds the whole read query for sales headers (D11) from the filter fields in m_Joken and
    ''' returns it as text without running it. One StringBuilder is used in turn for three strings.
    ''' First the header filters are collected into SQL_Hd_Jkn. Next the filters that need the
    ''' customer master M32 go into SQL_Where_Hd. Last come SELECT, FROM, WHERE and ORDER BY. When
    ''' PI_GetHdOnly is True, the D12 detail columns, every join that hangs off D12 and the detail
    ''' sort keys are all left out, so only header-level columns are read.
    ''' </summary>
    Private Function MakeSqlRead(Optional PI_GetHdOnly As Boolean = False) As String
        Dim Buf As New System.Text.StringBuilder
        Dim SQL_Hd_Jkn As String
        Dim SQL_Where_Hd As String

        ' Setting Length to zero empties the builder without making a new one; the same reset is
        ' done after each section is captured, so no text leaks from one section into the next.
        Buf.Length = 0

#Region "条件設定"
        ' Every optional predicate in this block ends in " AND " so any mix of them can be
        ' chained. The chain is closed by the company-code predicate, which is always appended and
        ' has no trailing AND. Each field has a value that means "no filter": zero, an empty
        ' string or -1. Because of this, a field cannot ask for its own "no filter" value:
        ' DataNo_Fr = 0 never produces DATA_NO >= 0.
        With m_Joken


            '伝票番号 From
            If .DataNo_Fr <> 0 Then
                ' Numeric bounds are concatenated without quotes. Only a nonzero value adds a
                ' predicate, so setting one end of a range gives an open-ended bound.
                Buf.AppendLine(" D11.DATA_NO >= " & .DataNo_Fr & " AND ")
            End If

            '伝票番号 To
            If .DataNo_To <> 0 Then
                Buf.AppendLine(" D11.DATA_NO <= " & .DataNo_To & " AND ")
            End If

            '伝票NO From
            If .DenNo_Fr <> "" Then
                ' IsNumeric chooses between a numeric and a text comparison. "123" becomes DEN_NO
                ' >= 123 with no quotes, while "A12" is quoted after any apostrophes are doubled.
                ' CInt rounds a fraction such as "12.5" to 12, and it throws OverflowException for
                ' digits outside the Int32 range.
                If IsNumeric(.DenNo_Fr) Then
                    Buf.AppendLine(" D11.DEN_NO >= " & CInt(.DenNo_Fr) & " AND ")
                Else
                    Buf.AppendLine(" D11.DEN_NO >= '" & SqlLiteralText(.DenNo_Fr) & "' AND ")
                End If
            End If

            '伝票NO To
            If .DenNo_To <> "" Then
                ' The upper bound makes the same numeric-or-text choice on its own, so the two
                ' ends of the range can end up in different forms.
                If IsNumeric(.DenNo_To) Then
                    Buf.AppendLine(" D11.DEN_NO <= " & CInt(.DenNo_To) & " AND ")
                Else
                    Buf.AppendLine(" D11.DEN_NO <= '" & SqlLiteralText(.DenNo_To) & "' AND ")
                End If
            End If

            '現掛
            If .GenkakeFl <> 0 Then
                ' Here 0 means "not set", unlike the flag fields further down, which use -1.
                ' GENKAKE_FL = 0 therefore cannot be asked for through this field.
                Buf.AppendLine(" D11.GENKAKE_FL = " & CStr(.GenkakeFl) & " AND ")
            End If

            '受注NO(From)
            If .JDataNo_Fr <> 0 Then
                Buf.AppendLine(" D11.JDATA_NO >= " & .JDataNo_Fr & " AND ")
            End If

            '受注NO(To)
            If .JDataNo_To <> 0 Then
                Buf.AppendLine(" D11.JDATA_NO <= " & .JDataNo_To & " AND ")
            End If

            '受注明細SEQ(From)
            If .JMeiSeq_Fr <> 0 Then
                Buf.AppendLine(" D11.JMEI_SEQ >= " & .JMeiSeq_Fr & " AND ")
            End If

            '受注明細SEQ(To)
            If .JMeiSeq_To <> 0 Then
                Buf.AppendLine(" D11.JMEI_SEQ <= " & .JMeiSeq_To & " AND ")
            End If

            '受注伝票NO(From)
            If .JyuNo_Fr <> "" Then
                ' The value is trimmed and then left-padded with spaces to 9 characters, so text
                ' comparison orders like numbers of the same width. For example, "45" becomes
                ' seven spaces then 45, which sorts below "      123" because a space sorts before
                ' '1'. PadLeft never shortens a value, so input longer than 9 characters is
                ' compared unchanged.
                Buf.AppendLine(" D11.JYU_NO >= '" & SqlLiteralText(.JyuNo_Fr.Trim.PadLeft(9)) & "' AND ")
            End If

            '受注伝票NO(To)
            If .JyuNo_To <> "" Then
                ' 2015.07.02 空白以外が設定された時の対応 ↓
                Buf.AppendLine(" RTRIM(D11.JYU_NO) <> '' AND ")
                ' A padded upper bound such as "      123" is greater than an all-space JYU_NO.
                ' The blank-excluding predicate appended just above is therefore what stops rows
                ' with no order number from falling inside every To range.
                Buf.AppendLine(" D11.JYU_NO <= '" & SqlLiteralText(.JyuNo_To.Trim.PadLeft(9)) & "' AND ")
                ' ↑
            End If

            '出荷データNO
            If .SyukkaDataNo <> 0 Then
                ' Exact match on the shipment data number; 0 adds nothing.
                Buf.AppendLine(" D11.SYUKKA_DATA_NO = " & .SyukkaDataNo & " AND ")
            End If

            '返品処理日(ブランク指定)
            If .HenkYmdIsNasi = True Then
                ' The "blank" flag wins: when HenkYmdIsNasi is True, any HenkYmd value is ignored.
                ' RTRIM lets a value made only of spaces count as blank.
                Buf.AppendLine(" RTRIM(D11.HENK_YMD) = '' AND ")

                '返品処理日
            Else
                ' The value is trimmed only for the emptiness test; the compared literal is the
                ' untrimmed HenkYmd, so stray spaces take part in the match.
                If .HenkYmd.Trim <> "" Then
                    Buf.AppendLine(" D11.HENK_YMD = '" & SqlLiteralText(.HenkYmd) & "' AND ")
                End If
            End If

            '返品データNO
            If .HenkDataNo <> 0 Then
                ' Exact match on the return data number; 0 adds nothing.
                Buf.AppendLine(" D11.HENK_DATA_NO = " & .HenkDataNo & " AND ")
            End If

            '請求書コード(配列対応：専用引数クラスで文字列編集済)
            If .SeqskCd <> "" Then
                ' A comma marks a list that arrives already written as SQL literals, so it goes
                ' into IN (...) as given and is not passed through SqlLiteralText. A single code
                ' is quoted and escaped here instead. Traced: 'A01','A02' gives SEQSK_CD IN
                ' ('A01','A02'), and A01 gives SEQSK_CD = 'A01'.
                If .SeqskCd.IndexOf(",") >= 0 Then
                    Buf.AppendLine(" D11.SEQSK_CD IN (" & .SeqskCd & ") AND ")
                Else
                    Buf.AppendLine(" D11.SEQSK_CD = '" & SqlLiteralText(.SeqskCd) & "' AND ")
                End If
            End If

            '取引先コード(From)
            If .TokskCd_Fr <> "" Then
                ' A list in the From field drops the range meaning and becomes an IN filter. If To
                ' is also a list, both IN predicates are ANDed, so a row must be in both lists.
                If .TokskCd_Fr.IndexOf(",") >= 0 Then
                    Buf.AppendLine(" D11.TOKSK_CD IN (" & .TokskCd_Fr & ") AND ")
                Else
                    Buf.AppendLine(" D11.TOKSK_CD >= '" & SqlLiteralText(.TokskCd_Fr) & "' AND ")
                End If
            End If

            '取引先コード(To)
            If .TokskCd_To <> "" Then
                ' Same list-or-bound rule for the upper end. A list in To together with a single
                ' code in From gives an IN list plus a >= bound.
                If .TokskCd_To.IndexOf(",") >= 0 Then
                    Buf.AppendLine(" D11.TOKSK_CD IN (" & .TokskCd_To & ") AND ")
                Else
                    Buf.AppendLine(" D11.TOKSK_CD <= '" & SqlLiteralText(.TokskCd_To) & "' AND ")
                End If
            End If

            '現場コード(From To 属性入力項目で未入力を区別するため、現場コードIsNasi判定を優先) 
            If .GenbaCd_IsNasi = True Then
                ' When GenbaCd_IsNasi is set, GenbaCd_Fr and GenbaCd_To are ignored completely,
                ' even if they hold values, and only rows with a blank site code remain.
                Buf.AppendLine(" RTRIM(D11.GENBA_CD) = '' AND ")
            Else
                '現場コード(From)
                If .GenbaCd_Fr <> "" Then
                    ' Same list-or-range handling as the customer code, applied to GENBA_CD.
                    If .GenbaCd_Fr.IndexOf(",") >= 0 Then
                        Buf.AppendLine(" D11.GENBA_CD IN (" & .GenbaCd_Fr & ") AND ")
                    Else
                        Buf.AppendLine(" D11.GENBA_CD >= '" & SqlLiteralText(.GenbaCd_Fr) & "' AND ")
                    End If
                End If

                '現場コード(To)
                If .GenbaCd_To <> "" Then
                    If .GenbaCd_To.IndexOf(",") >= 0 Then
                        Buf.AppendLine(" D11.GENBA_CD IN (" & .GenbaCd_To & ") AND ")
                    Else
                        Buf.AppendLine(" D11.GENBA_CD <= '" & SqlLiteralText(.GenbaCd_To) & "' AND ")
                    End If
                End If
            End If

            '現場名_曖昧
            If Trim(.GenbaNm_Like) <> "" Then
                ' The trimmed text is escaped and wrapped in % on both sides, so it matches
                ' anywhere in either name column. The OR is in parentheses so it stays one term
                ' inside the AND chain. Only apostrophes are escaped, so a % or _ in the input
                ' still acts as a LIKE wildcard.
                Buf.AppendLine(" (D11.GENBA_NM1 LIKE '%" & SqlLiteralText(Trim(.GenbaNm_Like)) & "%' OR D11.GENBA_NM2 LIKE '%" & SqlLiteralText(Trim(.GenbaNm_Like)) & "%') AND ")
            End If

            ' 2013.12.19 ▼ 一括消費税仮対応
            '一括消費税を除外するか
            If .Ikkatuzei_Jogai = True Then
                ' CStr turns the fixed number into text, so the exclusion is a quoted text
                ' comparison against DEN_NO and does not depend on the numeric-or-text choice made
                ' for the DenNo bounds.
                Buf.AppendLine(" D11.DEN_NO <> '" & CStr(999999999) & "' AND ")
            End If
            ' 2013.12.19 ▲ 一括消費税仮対応

            ' 2018.11.27 決算が入ったものは除く　ADD START　計上漏れ防止、社内問題No.2326 2018.11.30 
            '決算が入った以外を対象にするフラグ
            If .Kessan_Jogai = True Then
                ' A False flag adds nothing; it does not select the opposite set. Only a True flag
                ' narrows the rows to those with an empty settlement date.
                Buf.AppendLine(" D11.KESSAN_SETL_YMD = '' AND ")
            End If
            ' 2018.11.27 決算が入ったものは除く　ADD  END

            '締め区分
            If .SimeType <> -1 Then
                ' From here on several fields use -1 as "not set", so 0 is a real filter value:
                ' SimeType = 0 produces SIME_TYPE = 0.
                Buf.AppendLine(" D11.SIME_TYPE = " & .SimeType & " AND ")
            End If

            '担当者コード
            If .TanCd <> "" Then
                ' Exact text match after escaping; an empty string adds nothing.
                Buf.AppendLine(" D11.TAN_CD = '" & SqlLiteralText(.TanCd) & "' AND ")
            End If

            '事業所コード
            If .JigyouCd <> "" Then
                Buf.AppendLine(" D11.JIGYOU_CD = '" & SqlLiteralText(.JigyouCd) & "' AND ")
            End If

            '伝票日付(From)
            If .DenYmd_Fr <> "" Then
                ' The invoice-date bounds are quoted as given, with only apostrophes doubled. They
                ' must already be in the form that the D11.DEN_YMD column values take, since
                ' nothing here reformats them.
                Buf.AppendLine(" D11.DEN_YMD >= '" & SqlLiteralText(.DenYmd_Fr) & "' AND ")
            End If

            '伝票日付(To)
            If .DenYmd_To <> "" Then
                Buf.AppendLine(" D11.DEN_YMD <= '" & SqlLiteralText(.DenYmd_To) & "' AND ")
            End If

            '締日付(From)
            If .SimeYmdInit_Fr <> "" Then
                ' All four SIME_YMD_INIT filters and both SIME_YMD bounds pass their input through
                ' Com06.Com06_DDto99 before quoting. Their literals are therefore produced the
                ' same way, unlike DEN_YMD and TRK_YMD, which are used as given.
                Buf.AppendLine(" D11.SIME_YMD_INIT >= '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmdInit_Fr)) & "' AND ")
            End If

            '締日付(To)
            If .SimeYmdInit_To <> "" Then
                Buf.AppendLine(" D11.SIME_YMD_INIT <= '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmdInit_To)) & "' AND ")
            End If

            '締日付(Ato)
            If .SimeYmdInit_Ato <> "" Then
                ' The From, Ato and Jogai conditions can all be set together. They are simply
                ' ANDed, so with From and Ato on the same date the stricter > test decides.
                Buf.AppendLine(" D11.SIME_YMD_INIT > '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmdInit_Ato)) & "' AND ")      'Cutしてあるから大なり
            End If

            '締日付(Jogai)
            If .SimeYmdInit_Jogai <> "" Then
                Buf.AppendLine(" D11.SIME_YMD_INIT <> '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmdInit_Jogai)) & "' AND ")      'Cutしてあるから不等号
            End If


            '確定締日付(From)
            If .SimeYmd_Fr <> "" Then
                ' The same conversion is applied to the confirmed cutoff date SIME_YMD, a column
                ' separate from SIME_YMD_INIT.
                Buf.AppendLine(" D11.SIME_YMD >= '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmd_Fr)) & "' AND ")
            End If

            '確定締日付(To)
            If .SimeYmd_To <> "" Then
                Buf.AppendLine(" D11.SIME_YMD <= '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmd_To)) & "' AND ")
            End If

            '計上済-
            If .KeijoFl <> -1 Then
                ' KeijoFl, KeizokuFl, RentalFl, TokskKessanFl and ImportFl all use -1 for "any".
                ' CStr writes the value without quotes, so KeijoFl = 1 gives KEIJO_FL = 1.
                Buf.AppendLine(" D11.KEIJO_FL = " & CStr(.KeijoFl) & " AND ")
            End If

            '仮締済
            If .KeizokuFl <> -1 Then
                Buf.AppendLine(" D11.KEIZOKU_FL = " & CStr(.KeizokuFl) & " AND ")
            End If

            'レンタル-
            If .RentalFl <> -1 Then
                Buf.AppendLine(" D11.RENTAL_FL = " & CStr(.RentalFl) & " AND ")
            End If

            '取引先個別決算-
            If .TokskKessanFl <> -1 Then
                Buf.AppendLine(" D11.TOKSK_KESSAN_FL = " & CStr(.TokskKessanFl) & " AND ")
            End If

            '輸入
            If .ImportFl <> -1 Then
                Buf.AppendLine(" D11.IMPORT_FL = " & CStr(.ImportFl) & " AND ")
            End If

            '登録日From
            If .Trk_Ymd_Fr <> "" Then
                ' The registration-date bounds are used as given after escaping, with no time part
                ' added, unlike the change-date bounds below.
                Buf.AppendLine(" D11.TRK_YMD >= '" & SqlLiteralText(.Trk_Ymd_Fr) & "' AND ")
            End If

            '登録日To
            If .Trk_Ymd_To <> "" Then
                Buf.AppendLine(" D11.TRK_YMD <= '" & SqlLiteralText(.Trk_Ymd_To) & "' AND ")
            End If

            '更新日From
            If .Chg_Ymd_Fr <> "" Then
                ' Com06.Com06_DayFmt formats the day, and fixed times are added: 00:00:00 on the
                ' From bound and 23:59:59 on the To bound. So From = To = one day covers that
                ' whole day of CHG_YMD timestamps.
                Buf.AppendLine(" D11.CHG_YMD >= '" & SqlLiteralText(Com06.Com06_DayFmt(.Chg_Ymd_Fr)) & " 00:00:00' AND ")
            End If

            '更新日To
            If .Chg_Ymd_To <> "" Then
                Buf.AppendLine(" D11.CHG_YMD <= '" & SqlLiteralText(Com06.Com06_DayFmt(.Chg_Ymd_To)) & " 23:59:59' AND ")
            End If

            '入力者
            If .Inpman <> "" Then
                ' Exact match on the input-person code.
                Buf.AppendLine(" D11.INPMAN = '" & SqlLiteralText(.Inpman) & "' AND ")
            End If

            '会社コードは常に絞り込む
            Buf.AppendLine(" D11.KAISYA_CD = '" & gstrKaiCd & "' ")


            'ーーーーーーーーーーーーーーーーーーーーーここまでJoinの内側の条件
            SQL_Hd_Jkn = Buf.ToString
            ' SQL_Hd_Jkn is captured after the company predicate, so it is a complete boolean
            ' expression even when no optional filter was set. It is used twice: inside the EXISTS
            ' subquery of the shipment aggregate and at the end of the outer WHERE.
            Buf.Length = 0
            'ーーーーーーーーーーーーーーーーーーーーーー


            'ーーーーーーーーーーーーーーーーーーーーーーSQL_Where_Hd
            '請求済Jogai
            If .TokskSeiq_Jogai = True Then
                ' The row is kept if the customer's SEIQ_FL is 0, or if SEIQ_FL is not 1 and
                ' SEIQ_SIM_YMD_INIT is earlier than the converted SimeYmdInit_Fr. Traced: SEIQ_FL
                ' = 1 fails both tests and the row is dropped. SEIQ_FL = 2 with an earlier date is
                ' kept. A header with no M32 row gets NULLs from the LEFT JOIN, neither test is
                ' true, and it is dropped.
                Buf.AppendLine("( M32.SEIQ_FL = " & CStr(0) & " OR ")
                Buf.AppendLine("( M32.SEIQ_FL <> " & CStr(1) & " AND ")
                Buf.AppendLine(" M32.SEIQ_SIM_YMD_INIT < '" & SqlLiteralText(Com06.Com06_DDto99(.SimeYmdInit_Fr)) & "' )) AND ")
            End If

            '請求済のDataNoはJoinの内側では拾えないために別途条件設定
            '請求書確定Jogai
            If .SeiqKakuteiZumi_Jogai = True Then
                ' These predicates name M32, which is joined only in the outer query and not in
                ' the EXISTS subquery. That is why they are held in SQL_Where_Hd and kept out of
                ' SQL_Hd_Jkn. The row is kept only when its SIME_YMD is later than the customer's
                ' SEIQ_KAKUTEI_YMD.
                Buf.AppendLine(" D11.SIME_YMD > M32.SEIQ_KAKUTEI_YMD AND ")
            End If
            ' Each piece ends in AND, so SQL_Where_Hd can be empty or sit directly in front of
            ' SQL_Hd_Jkn.
            SQL_Where_Hd = Buf.ToString
            Buf.Length = 0
        End With
#End Region 'Joken

#Region "SELECT FROM"
        ' The header columns always come first. The comma after the last one, CNTER, is valid
        ' because the D06, M32, M29 and M20 columns after the detail block are always appended,
        ' and the last of them, INPMAN_RM, has no comma.
        Buf.AppendLine("SELECT ")

        '売上Hd
        Buf.AppendLine(" D11.KAISYA_CD, ")
        Buf.AppendLine(" D11.DATA_NO, ")
        Buf.AppendLine(" D11.DEN_NO, ")
        Buf.AppendLine(" D11.JDATA_NO, ")
        Buf.AppendLine(" D11.JYU_NO, ")
        Buf.AppendLine(" D11.JMEI_SEQ, ")
        Buf.AppendLine(" D11.SYUKKA_DATA_NO, ")
        Buf.AppendLine(" D11.SETL_YMD, ")
        Buf.AppendLine(" D11.MON_SIMYMD, ")
        Buf.AppendLine(" D11.DEN_YMD, ")
        Buf.AppendLine(" D11.SIME_YMD, ")
        Buf.AppendLine(" D11.SIME_YMD_INIT, ")
        Buf.AppendLine(" D11.KEIJO_FL, ")
        Buf.AppendLine(" D11.SEQSK_CD, ")
        Buf.AppendLine(" D11.TOKSK_CD, ")
        Buf.AppendLine(" D11.TOKSK_NM1, ")
        Buf.AppendLine(" D11.TOKSK_NM2, ")
        Buf.AppendLine(" D11.GENBA_CD, ")
        Buf.AppendLine(" D11.GENBA_NM1, ")
        Buf.AppendLine(" D11.GENBA_NM2, ")
        Buf.AppendLine(" D11.TELNO, ")
        Buf.AppendLine(" D11.GOTANTOU, ")
        Buf.AppendLine(" D11.GENKAKE_FL, ")
        Buf.AppendLine(" D11.SIME_TYPE, ")
        Buf.AppendLine(" D11.TAX_PROC_FL, ")
        Buf.AppendLine(" D11.START_YMD, ")
        Buf.AppendLine(" D11.HAIT_YMD, ")
        Buf.AppendLine(" D11.HAIT_TIME, ")
        Buf.AppendLine(" D11.HENK_YMD, ")
        Buf.AppendLine(" D11.HENK_DATA_NO, ")
        Buf.AppendLine(" D11.KEIZOKU_FL, ")
        Buf.AppendLine(" D11.RENTAL_FL, ")
        Buf.AppendLine(" D11.TOKSK_TNO, ")
        Buf.AppendLine(" D11.TAN_CD, ")
        Buf.AppendLine(" D11.BUKA_CD, ")
        Buf.AppendLine(" D11.JIGYOU_CD, ")
        Buf.AppendLine(" D11.KENMEI, ")
        Buf.AppendLine(" D11.TEKI_CD, ")
        Buf.AppendLine(" D11.TEKI_NM, ")
        Buf.AppendLine(" D11.MEMO, ")
        Buf.AppendLine(" D11.CHECK_FL, ")
        Buf.AppendLine(" D11.DEN_FL, ")
        Buf.AppendLine(" D11.OKURI_FL, ")
        Buf.AppendLine(" D11.RABEL_FL, ")
        Buf.AppendLine(" D11.TOKSK_KESSAN_FL, ")
        Buf.AppendLine(" D11.KESSAN_SETL_YMD, ")
        Buf.AppendLine(" D11.TENSO_FL, ")
        Buf.AppendLine(" D11.SEIQ_FL, ")
        Buf.AppendLine(" D11.IMPORT_FL, ")
        Buf.AppendLine(" D11.TOTAL_KIN, ")
        Buf.AppendLine(" D11.TRK_YMD, ")
        Buf.AppendLine(" D11.MNT_YMD, ")
        Buf.AppendLine(" D11.CHG_YMD, ")
        Buf.AppendLine(" D11.INPMAN, ")
        Buf.AppendLine(" D11.CNTER, ")

        'HDのみの取得の場合はここまで
        If PI_GetHdOnly = False Then

            '売上Bd
            Buf.AppendLine(" D12.MEI_SEQ, ")
            Buf.AppendLine(" D12.LINE_NO, ")
            Buf.AppendLine(" D12.GYO_SYU_FL, ")
            Buf.AppendLine(" D12.DENKU_CD, ")
            ' D12 columns whose names also exist in D11 get a Bd_ prefix. This keeps the result
            ' free of duplicate names and lets readers tell the header value from the detail
            ' value.
            Buf.AppendLine(" D12.JDATA_NO AS Bd_JDATA_NO, ")
            Buf.AppendLine(" D12.JYU_NO AS Bd_JYU_NO, ")
            Buf.AppendLine(" D12.JMEI_SEQ AS Bd_JMEI_SEQ, ")
            Buf.AppendLine(" D12.SYUKKA_DATA_NO AS Bd_SYUKKA_DATA_NO, ")
            Buf.AppendLine(" D12.HENK_YMD AS Bd_HENK_YMD, ")
            Buf.AppendLine(" D12.HENK_DATA_NO AS Bd_HENK_DATA_NO, ")
            Buf.AppendLine(" D12.KEIZOKU_FL AS Bd_KEIZOKU_FL, ")
            Buf.AppendLine(" D12.RENTAL_FL AS Bd_RENTAL_FL, ")
            Buf.AppendLine(" D12.RENT_MEIS_TYPE, ")
            Buf.AppendLine(" D12.TUKITANKA_KOTEI_FL, ")
            Buf.AppendLine(" D12.SOUKO_CD, ")
            Buf.AppendLine(" D12.HIN_CD, ")
            Buf.AppendLine(" D12.HIN_NM1, ")
            '2015/04/06 標準機能改修 add
            Buf.AppendLine(" D12.KIKAKU, ")
            Buf.AppendLine(" D12.HIN_SYU_CD, ")
            Buf.AppendLine(" D12.KAZEI_CD, ")
            Buf.AppendLine(" D12.ZEIRIT, ")
            Buf.AppendLine(" D12.SUR, ")
            Buf.AppendLine(" D12.TANI_NM, ")
            Buf.AppendLine(" D12.TUKISU, ")
            Buf.AppendLine(" D12.NISSU, ")
            Buf.AppendLine(" D12.OFF_YMD, ")
            Buf.AppendLine(" D12.NISSU_HOSYO_NASI, ")
            Buf.AppendLine(" D12.TANKA, ")
            Buf.AppendLine(" D12.KIN, ")
            Buf.AppendLine(" D12.ZEIOFF, ")
            Buf.AppendLine(" D12.ZEI, ")
            Buf.AppendLine(" D12.IKKATUZEI, ")
            Buf.AppendLine(" D12.GENTANKA, ")
            Buf.AppendLine(" D12.GENKA, ")
            Buf.AppendLine(" D12.GEN_ZEIOFF, ")
            Buf.AppendLine(" D12.GEN_ZEI, ")
            Buf.AppendLine(" D12.HAIT_KBN, ")
            Buf.AppendLine(" D12.KIKAN_FROM, ")
            Buf.AppendLine(" D12.KIKAN_TO, ")
            Buf.AppendLine(" D12.BIKOU, ")
            Buf.AppendLine(" D12.SIRSK_CD, ")
            Buf.AppendLine(" D12.SIR_DATA_NO, ")
            Buf.AppendLine(" D12.SET_OYAKO_FL, ")
            Buf.AppendLine(" D12.CHECK_MK, ")
            Buf.AppendLine(" D12.TRK_YMD AS Bd_TRK_YMD, ")
            Buf.AppendLine(" D12.MNT_YMD AS Bd_MNT_YMD, ")
            Buf.AppendLine(" D12.CHG_YMD AS Bd_CHG_YMD, ")
            Buf.AppendLine(" D12.INPMAN AS Bd_INPMAN, ")
            Buf.AppendLine(" D12.CNTER AS Bd_CNTER, ")

            '電区R.M
            Buf.AppendLine(" ISNULL(C06.DENKU_RM, '') AS DENKU_RM, ")
            '倉庫R.M
            Buf.AppendLine(" ISNULL(M50.SOUKO_RM, '') AS SOUKO_RM, ")
            '品名種類R.M
            Buf.AppendLine(" ISNULL(M62.HIN_SYU_RM, '') AS HIN_SYU_RM, ")
            '品名種類.分類L2
            Buf.AppendLine(" ISNULL(M62.HIN_SYU_BNR, " & CStr(0) & ") AS HIN_SYU_BNR, ")
            '課税R.M 
            Buf.AppendLine(" ISNULL(M01.KAZEI_RM, '') AS KAZEI_RM, ")
            '仕入先R.M(再委託先名)
            Buf.AppendLine(" ISNULL(M42.SIRSK_RM, '') AS SIRSK_RM, ")

            '手配情報
            Buf.AppendLine(" ISNULL(D06_2.START_YMD, '') AS Bd_JyuStartYmd, ")
            ' ISNULL gives defaults when a LEFT JOIN finds no row: '' for text, 0 for numbers, and
            ' -1 for the CNTER columns. So "no order header found" reads as -1 rather than 0.
            Buf.AppendLine(" ISNULL(D06_2.CNTER, " & CStr(-1) & ") AS Bd_CNTER_Jyu, ")
            ' D07 values come from the order detail matched on order number, order detail seq and
            ' line kind. A sales line with no matching order line gets the defaults here.
            Buf.AppendLine(" ISNULL(D07.LINE_NO, " & CStr(0) & ") AS Bd_JLINE_NO, ")
            Buf.AppendLine(" ISNULL(D07.HIN_SYU_CD, '') AS JyuHinSyuCd, ")
            Buf.AppendLine(" ISNULL(D07.SUR, " & CStr(0) & ") AS JyuSur, ")
            Buf.AppendLine(" ISNULL(D07.TANKA, " & CStr(0) & ") AS JyuTanka, ")
            Buf.AppendLine(" ISNULL(D07.TANKA_HIWARI, " & CStr(0) & ") AS JyuTankaHiwari, ")
            Buf.AppendLine(" ISNULL(D07.KIRIKAE_NISSU, " & CStr(0) & ") AS JyuKirikaeNissu, ")
            Buf.AppendLine(" ISNULL(D07.KIN, " & CStr(0) & ") AS JyuKin, ")
            Buf.AppendLine(" ISNULL(D07.GENTANKA, " & CStr(0) & ") AS JyuGentanka, ")
            Buf.AppendLine(" ISNULL(D07.GENKA, " & CStr(0) & ") AS JyuGenka, ")
            Buf.AppendLine(" ISNULL(D07.HENK_KBN, '') AS JyuHenkKbn, ")
            Buf.AppendLine(" ISNULL(D07.TUKISU, " & CStr(0) & ") AS JyuTukisu, ")
            Buf.AppendLine(" ISNULL(D07.NISSU, " & CStr(0) & ") AS JyuNissu, ")
            Buf.AppendLine(" ISNULL(D07.HOSYO_NISSU, " & CStr(0) & ") AS JyuHosyoNissu, ")
            Buf.AppendLine(" ISNULL(D07.BIKOU, '') AS JyuBikou, ")
            '計上フラグ
            Buf.AppendLine(" ISNULL(D07.SYUKKA_FL, " & CStr(0) & ") AS SYUKKA_FL, ")

            '出荷件数　合計
            Buf.AppendLine(" ISNULL(D08_G.SyukkaCnt, " & CStr(0) & ") AS SyukkaCnt, ")
            '出荷数量　合計
            Buf.AppendLine(" ISNULL(D08_G.SyukkaSur, " & CStr(0) & ") AS SyukkaSur, ")
            '出荷金額　合計
            Buf.AppendLine(" ISNULL(D08_G.SyukkaKin, " & CStr(0) & ") AS SyukkaKin, ")
            'OFF日付(出荷)
            Buf.AppendLine(" ISNULL(D08_G.OffYmd, '') AS Syukka_OFF_YMD, ")
            ' The odometer readings come from the D08_G aggregate as the largest value found among
            ' that order line's shipments.
            Buf.AppendLine(" ISNULL(D08_G.ODOMETER_START, " & CStr(0) & ") AS ODOMETER_START, ")
            Buf.AppendLine(" ISNULL(D08_G.ODOMETER_END, " & CStr(0) & ") AS ODOMETER_END, ")

            '事業所R.M まだとれない
            '関連品名マスタ
            Buf.AppendLine(" ISNULL(M52.JIGYOU_CD, '') AS Hin_JIGYOU_CD, ")
            ' Item-master (M52) attributes are looked up by the detail's item code, with '' or 0
            ' when the item is not found.
            Buf.AppendLine(" ISNULL(M52.KAZEI_URICD, '') AS Hin_KAZEI_URICD, ")
            Buf.AppendLine(" ISNULL(M52.KAZEI_SIRCD, '') AS Hin_KAZEI_SIRCD, ")
            Buf.AppendLine(" ISNULL(M52.KAZEI_URICD_HOSYO, '') AS Hin_KAZEI_URICD_HOSYO, ")
            Buf.AppendLine(" ISNULL(M52.HOSYO_TYPE_FL, " & CStr(0) & ") AS Hin_HOSYO_TYPE_FL, ")
            Buf.AppendLine(" ISNULL(M52.HOSYO_RITU, " & CStr(0) & ") AS Hin_HOSYO_RITU, ")
            Buf.AppendLine(" ISNULL(M52.HGEN_TNK_NUKI, " & CStr(0) & ") AS Hin_HGEN_TNK_NUKI, ")
            Buf.AppendLine(" ISNULL(M52.HGEN_TNK_NUKI_RENT, " & CStr(0) & ") AS Hin_HGEN_TNK_NUKI_RENT, ")
            Buf.AppendLine(" ISNULL(M52.HGEN_TNK_NUKI_HI, " & CStr(0) & ") AS Hin_HGEN_TNK_NUKI_HI, ")
            Buf.AppendLine(" ISNULL(M52.HGEN_TNK_NUKI_TUKI, " & CStr(0) & ") AS Hin_HGEN_TNK_NUKI_TUKI, ")
            Buf.AppendLine(" ISNULL(M52.HGEN_TNK_NUKI_KIHON, " & CStr(0) & ") AS Hin_HGEN_TNK_NUKI_KIHON, ")
            Buf.AppendLine(" ISNULL(M52.HGEN_TNK_NUKI_HOSYO, " & CStr(0) & ") AS Hin_HGEN_TNK_NUKI_HOSYO, ")
            Buf.AppendLine(" ISNULL(M52.HURI_TNK_NUKI_KIHON, " & CStr(0) & ") AS Hin_HURI_TNK_NUKI_KIHON, ")
            Buf.AppendLine(" ISNULL(M52.MESSON_TNK_NUKI, " & CStr(0) & ") AS Hin_MESSON_TNK_NUKI, ")
            Buf.AppendLine(" ISNULL(M52.TANI_JUR, " & CStr(0) & ") AS Hin_TANI_JUR, ")
            Buf.AppendLine(" ISNULL(M52.ZAIKO_YOUHI, " & CStr(0) & ") AS Hin_ZAIKO_YOUHI, ")
            Buf.AppendLine(" ISNULL(M52.TANPIN_FL, " & CStr(0) & ") AS Hin_TANPIN_FL, ")
            Buf.AppendLine(" ISNULL(M52.GENKA_HOU, " & CStr(0) & ") AS Hin_GENKA_HOU, ")

        End If

        '請求
        Buf.AppendLine(" ISNULL(D06.START_YMD, '') AS JyuStartYmd, ")
        ' D06 is joined through the header's JDATA_NO, while D06_2 above is joined through each
        ' detail's JDATA_NO. Full mode therefore carries both the header-level and the line-level
        ' order header values; HdOnly mode carries only the header-level one.
        Buf.AppendLine(" ISNULL(D06.HAIT_YMD, '') AS JyuHaitYmd, ")
        Buf.AppendLine(" ISNULL(D06.HOSYO_FROM_FL, '') AS JyuHosyoFromFl, ")
        Buf.AppendLine(" ISNULL(D06.CNTER, " & CStr(-1) & ") AS CNTER_Jyu, ")

        '取引先マスタ
        Buf.AppendLine(" ISNULL(M32.TOKSK_RM, '') AS M32_TOKSK_RM, ")
        ' Customer-master columns from M32, which is also the table referred to by the conditions
        ' in SQL_Where_Hd.
        Buf.AppendLine(" ISNULL(M32.EIG_TNT_CD, '') AS M32_TAN_CD, ")
        Buf.AppendLine(" ISNULL(M32.KNG_HSU_FL, " & CStr(0) & ") AS M32_KNG_HSU_FL, ")
        Buf.AppendLine(" ISNULL(M32.TAX_HSU_FL, " & CStr(0) & ") AS M32_TAX_HSU_FL, ")
        Buf.AppendLine(" ISNULL(M32.KAISYU_CD_TUDO, '') AS M32_KAISYU_CD_TUDO, ")
        Buf.AppendLine(" ISNULL(M32.HOSYO_SEIQ_FL, '') AS M32_HOSYO_SEIQ_FL, ")
        Buf.AppendLine(" ISNULL(M32.CNTER, " & CStr(-1) & ") AS M32_CNTER, ")
        'ーーーーーーーーーーーーーーーーーーーーーーーーー
        '担当者名
        Buf.AppendLine(" ISNULL(M29.TAN_RM, '') AS TAN_RM, ")
        '事業所名
        Buf.AppendLine(" ISNULL(M20.JIGYOU_RM, '') AS JIGYOU_RM, ")
        '入力者
        Buf.AppendLine(" ISNULL(M29_INP.TAN_RM, '') AS INPMAN_RM ")

        ' D11 drives the query. In full mode D12 is INNER JOINed, so headers with no detail line
        ' are left out. In HdOnly mode D12 is not joined and such headers remain.
        Buf.AppendLine("FROM ")
        Buf.AppendLine(" D11_URI_HD AS D11 ")

        '売上Bd
        If PI_GetHdOnly = False Then

            ' Every joined table is limited to gstrKaiCd in its own ON clause, so rows of other
            ' companies cannot attach to a header.
            Buf.AppendLine(" INNER JOIN D12_URI_BD AS D12 ON ")
            Buf.AppendLine("  (D11.DATA_NO = D12.DATA_NO AND ")
            Buf.AppendLine("   D12.KAISYA_CD = '" & gstrKaiCd & "') ")

            '電区
            Buf.AppendLine(" LEFT JOIN C06_DENKU AS C06 ON ")
            Buf.AppendLine("  (D12.DENKU_CD = C06.DENKU_CD AND ")
            Buf.AppendLine("   C06.KAISYA_CD = '" & gstrKaiCd & "') ")

            '倉庫マスタ
            Buf.AppendLine(" LEFT JOIN M50_SOUKO AS M50 ON ")
            Buf.AppendLine("  (D12.SOUKO_CD = M50.SOUKO_CD AND ")
            Buf.AppendLine("   M50.KAISYA_CD = '" & gstrKaiCd & "') ")

            '品名種類マスタ
            Buf.AppendLine(" LEFT JOIN M62_HIN_SYU AS M62 ON ")
            Buf.AppendLine("  (D12.HIN_SYU_CD = M62.HIN_SYU_CD AND ")
            Buf.AppendLine("   M62.KAISYA_CD = '" & gstrKaiCd & "') ")

            '課税マスタ
            Buf.AppendLine(" LEFT JOIN M01_KAZEI_HD AS M01 ON ")
            ' The tax master is matched on the tax code alone, with no company condition, unlike
            ' the other lookups.
            Buf.AppendLine("  (D12.KAZEI_CD = M01.KAZEI) ")
            '仕入先マスタ
            Buf.AppendLine(" LEFT JOIN M42_SIRSK AS M42 ON ")
            Buf.AppendLine("  (D12.SIRSK_CD = M42.SIRSK_CD AND ")
            Buf.AppendLine("   M42.KAISYA_CD = '" & gstrKaiCd & "') ")

            '受注HD
            Buf.AppendLine(" LEFT JOIN D06_JYU_HD AS D06_2 ON ")
            ' D06_2 links each detail line to the order header named by that line's own order
            ' number.
            Buf.AppendLine("  (D12.JDATA_NO = D06_2.JDATA_NO AND ")
            Buf.AppendLine("   D06_2.KAISYA_CD = '" & gstrKaiCd & "') ")

            '受注BD
            Buf.AppendLine(" LEFT JOIN D07_JYU_BD AS D07 ON ")
            ' The match also needs GYO_SYU_FL to agree, so only an order line of the same line
            ' kind attaches.
            Buf.AppendLine("  (D12.JDATA_NO = D07.JDATA_NO AND ")
            Buf.AppendLine("   D12.JMEI_SEQ = D07.JMEI_SEQ AND ")
            Buf.AppendLine("   D12.GYO_SYU_FL = D07.GYO_SYU_FL AND ")
            Buf.AppendLine("   D07.KAISYA_CD = '" & gstrKaiCd & "') ")

            '出荷履歴(件数)　集計
            Buf.AppendLine(" LEFT JOIN ")
            ' The derived table D08_G sums shipment history per company, order number and order
            ' detail seq. It reports GYO_SYU_FL as the constant 0, so the ON clause below attaches
            ' it only to detail lines whose GYO_SYU_FL is 0; other lines get the ISNULL defaults.
            Buf.AppendLine("  (")
            Buf.AppendLine()
            Buf.AppendLine("--- 受注出荷履歴_集計 ")
            Buf.AppendLine("SELECT ")
            Buf.AppendLine(" D08.KAISYA_CD, D08.JDATA_NO, D08.JMEI_SEQ, " & CStr(0) & " AS GYO_SYU_FL, ")
            Buf.AppendLine(" MAX(D08.ODOMETER_START) AS ODOMETER_START, ")
            Buf.AppendLine(" MAX(D08.ODOMETER_END) AS ODOMETER_END, ")
            ' Traced: an order line with three shipments whose URI_SUR values are 2, 3 and 5 gives
            ' SyukkaCnt 3 and SyukkaSur 10. COUNT skips NULL shipment numbers.
            Buf.AppendLine(" COUNT(D08.SYUKKA_DATA_NO) AS SyukkaCnt, ")
            Buf.AppendLine(" MAX(D08.OFF_YMD) AS OffYmd, ")
            Buf.AppendLine(" SUM(D08.URI_SUR) AS SyukkaSur, ")
            Buf.AppendLine(" SUM(D08.URI_KIN) AS SyukkaKin ")
            ' EXISTS keeps only shipments whose order line appears on a line-kind-0 sales detail
            ' of a header that passes SQL_Hd_Jkn. The D11 and D12 aliases belong to this subquery,
            ' and the D11 predicates in SQL_Hd_Jkn apply to its own D11.
            Buf.AppendLine("FROM D08_JYU_SYUKKA AS D08 WHERE EXISTS (SELECT * FROM ")
            Buf.AppendLine(" D11_URI_HD AS D11 ")
            Buf.AppendLine(" INNER JOIN D12_URI_BD AS D12 ON ")
            Buf.AppendLine("  (D11.DATA_NO = D12.DATA_NO AND ")
            Buf.AppendLine("   D12.GYO_SYU_FL = " & CStr(0) & " AND ")
            Buf.AppendLine("   D12.KAISYA_CD = '" & gstrKaiCd & "')")
            Buf.AppendLine(" WHERE ")
            Buf.AppendLine("  (D12.JDATA_NO = D08.JDATA_NO AND ")
            Buf.AppendLine("   D12.JMEI_SEQ = D08.JMEI_SEQ AND ")
            Buf.AppendLine("   D08.KAISYA_CD = '" & gstrKaiCd & "') AND ")
            ' The appended ")" closes the EXISTS subquery that was opened after WHERE.
            Buf.AppendLine(SQL_Hd_Jkn & ")")
            Buf.AppendLine("GROUP BY ")
            Buf.AppendLine(" D08.KAISYA_CD, D08.JDATA_NO, D08.JMEI_SEQ ")
            Buf.AppendLine()
            ' The aggregate attaches by order number, order detail seq and line kind, mirroring
            ' the D07 join.
            Buf.AppendLine("  ) AS D08_G ON ")
            Buf.AppendLine("  (D12.JDATA_NO = D08_G.JDATA_NO AND ")
            Buf.AppendLine("   D12.JMEI_SEQ = D08_G.JMEI_SEQ AND ")
            Buf.AppendLine("   D12.GYO_SYU_FL = D08_G.GYO_SYU_FL AND ")
            Buf.AppendLine("   D08_G.KAISYA_CD = '" & gstrKaiCd & "')")

            '関連品名マスタ
            Buf.AppendLine(" LEFT JOIN M52_HIN AS M52 ON ")
            ' M52 is joined on the detail's item code for the Hin_ columns above.
            Buf.AppendLine("  (D12.HIN_CD = M52.HIN_CD AND ")
            Buf.AppendLine("   M52.KAISYA_CD = '" & gstrKaiCd & "') ")

        End If


        '出荷履歴 ※結合を明細単位に変更、売上HDのHDBeginと合わせて上記と二重計上 2015.06.15
        Buf.AppendLine(" LEFT JOIN D08_JYU_SYUKKA AS D08 ON ")
        ' This is the per-header shipment join, made through the header's SYUKKA_DATA_NO. It is
        ' separate from the per-line aggregate in D08_G.
        Buf.AppendLine("  (D11.SYUKKA_DATA_NO = D08.SYUKKA_DATA_NO AND ")
        Buf.AppendLine("   D08.KAISYA_CD = '" & gstrKaiCd & "') ")

        '請求
        Buf.AppendLine(" LEFT JOIN D06_JYU_HD AS D06 ON ")
        ' The header's own order number picks the D06 row behind JyuStartYmd, JyuHaitYmd,
        ' JyuHosyoFromFl and CNTER_Jyu.
        Buf.AppendLine("   D06.JDATA_NO = D11.JDATA_NO AND ")
        Buf.AppendLine("   D06.KAISYA_CD = '" & gstrKaiCd & "' ")

        '取引先マスタ
        Buf.AppendLine(" LEFT JOIN M32_TOKSK AS M32 ON ")
        ' M32 is joined here in the outer query only, which is why the M32-based filters could not
        ' go into SQL_Hd_Jkn.
        Buf.AppendLine("   M32.TOKSK_CD = D11.TOKSK_CD AND ")
        Buf.AppendLine("   M32.KAISYA_CD = '" & gstrKaiCd & "' ")

        '現場マスタ
        Buf.AppendLine(" LEFT JOIN M33_GENBA AS M33 ON ")
        Buf.AppendLine("   M33.TOKSK_CD = D11.TOKSK_CD AND ")
        Buf.AppendLine("   M33.GENBA_CD = D11.GENBA_CD AND ")
        Buf.AppendLine("   M33.KAISYA_CD = '" & gstrKaiCd & "' ")

        '担当者マスタ（担当者名、入力者名）
        Buf.AppendLine(" LEFT JOIN M29_TANTO AS M29 ON ")
        ' M29 is joined twice under different aliases: here by the person in charge, giving
        ' TAN_RM, and below as M29_INP by the input person, giving INPMAN_RM.
        Buf.AppendLine("   M29.TAN_CD = D11.TAN_CD AND ")
        Buf.AppendLine("   M29.KAISYA_CD = '" & gstrKaiCd & "' ")

        '事業所マスタ
        Buf.AppendLine(" LEFT JOIN M20_JIGYOUSYO AS M20 ON ")
        Buf.AppendLine("   M20.JIGYOU_CD = D11.JIGYOU_CD AND ")
        Buf.AppendLine("   M20.KAISYA_CD = '" & gstrKaiCd & "' ")

        '担当者マスタ入力者
        Buf.AppendLine(" LEFT JOIN M29_TANTO AS M29_INP ON ")
        ' Second M29 join, matched on D11.INPMAN instead of TAN_CD.
        Buf.AppendLine("   M29_INP.TAN_CD = D11.INPMAN AND ")
        Buf.AppendLine("   M29_INP.KAISYA_CD = '" & gstrKaiCd & "' ")

        '----------------------------------------------------------
        Buf.AppendLine("WHERE ")
        ' SQL_Where_Hd comes first because each of its pieces ends in AND, and SQL_Hd_Jkn ends
        ' with the company predicate. With no M32 flags the clause reads WHERE, then the header
        ' filters, then D11.KAISYA_CD = the company.
        Buf.AppendLine(SQL_Where_Hd)
        Buf.AppendLine(SQL_Hd_Jkn)

#End Region

#Region "ORDER BY"
        Buf.AppendLine("ORDER BY ")
        With m_Joken
            ' Default order is DATA_NO. In full mode the detail keys LINE_NO, MEI_SEQ and
            ' GYO_SYU_FL are added so each header's lines stay together in line order. A non-empty
            ' OrderBy replaces the whole clause, detail keys included, and is written as given. It
            ' must use aliases valid in this query, and D12 columns can appear there only when
            ' PI_GetHdOnly is False.
            If .OrderBy = "" Then
                Buf.AppendLine(" D11.DATA_NO ASC ")
                If PI_GetHdOnly = False Then
                    Buf.AppendLine(" , D12.LINE_NO ASC, D12.MEI_SEQ ASC, D12.GYO_SYU_FL ASC ")
                End If
            Else
                Buf.AppendLine(" " & .OrderBy & " ")
            End If
        End With
#End Region

        ' The returned text still holds the line breaks from AppendLine, including the "---"
        ' comment line inside the subquery. It ends at the line break after the ORDER BY keys.
        Return Buf.ToString

    End Function

    ''' <summary>
    ''' Doubles each apostrophe so a value can sit inside a single-quoted SQL literal: ab'c becomes
    ''' ab''c. Nothing returns "", so callers that concatenate it get an empty literal ''. No other
    ''' characters are changed. The function uses no instance state and is therefore Shared.
    ''' </summary>
    Private Shared Function SqlLiteralText(ByVal PI_Value As String) As String
        If PI_Value Is Nothing Then
            Return ""
        End If
        Return PI_Value.Replace("'", "''")
    End Function

End Class
