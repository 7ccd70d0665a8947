' These routines keep three summary tables in step with one sales document or one shipment:
' R11_URINYUKN, R12_SEIQ and R31_SOUKO_HIN. Each method builds a single SQL statement as text,
' runs it through m_Com01.RunSql and turns the result code into a message in PO_ErrMsg. The two
' delete methods remove only the tax rows for a data number, chosen by the same lump-sum or
' per-line tax filter. The three insert methods copy header and body rows into the summary tables
' with INSERT ... SELECT, applying the sign columns of C06_DENKU. They read the shared values
' FK01.gstrTanmatuName, FK01.gstrInpMan and FK01.gstrKaiCd, and each returns FK01.ERR_SUCCESS or
' -255.
Option Explicit On

Imports System.Text

Partial Public Class CLS_D11_Uri

#Region " D050_URINYUKN: 得意先売上入金累計 "

    ''' <summary>
    ''' D050_URINYUKN 削除
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_DataNo">データNo</param>
    ''' <param name="PI_IsIkkatuZei">一括税FLAG</param>
    ''' <param name="PO_ErrMsg">メッセージ[OUT]</param>
    ''' <returns>0 以外：エラー</returns>
    ''' <remarks>データNoをキーに売上入金累計を削除する</remarks>
    Private Function Delete_R11_URINYUKN(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByVal PI_IsIkkatuZei As Boolean, ByRef PO_ErrMsg As String) As Integer

        ' Stays -255 unless the Success branch is reached, so every Exit Try and every caught
        ' exception returns -255 to the caller.
        Dim rtn As Integer = -255
        Dim reccnt As Integer

        Try
            ' Cleared first so that a successful call always hands back an empty message.
            PO_ErrMsg = ""

            Dim strSQL As String = ""
            strSQL &= "DELETE FROM R11_URINYUKN "
            strSQL &= "WHERE "
            ' PI_DataNo is an Integer, so it is written into the SQL as a bare numeric literal
            ' without quotes.
            strSQL &= " DATA_NO = " & PI_DataNo & " AND "

            ' ↓ 20120517 明細単位で一括税・定数税の区分がある分については条件を追加
            If PI_IsIkkatuZei = True Then

                ' In lump-sum tax mode only rows with classification '9' and slip code '991' for
                ' this data number are deleted; the data number's other rows stay in the table.
                strSQL &= " DEN_BNR_CD = '9' AND "      ' 伝票分類(9:一括税)
                strSQL &= " DENKU_CD = '991' AND "      ' 伝票区分(請求伝票一括税(991))

            Else

                ' Otherwise rows are deleted when the classification is '5' or the slip code is
                ' '961' or '971'. The code list is needed because a row with slip code '961' can
                ' carry classification '9', which the '5' test alone would not catch.
                strSQL &= " ((DEN_BNR_CD = '5') OR "    ' 伝票分類(5:消費税)
                strSQL &= "  (DENKU_CD IN ('961', '971'))) AND "    ' 伝票区分(売上・消費税(961)、仮受消費税(971))

            End If
            ' ↑ 20120517 明細単位で一括税・定数税の区分がある分については条件を追加

            strSQL &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            ' Only LockErr gets its own message here; any result other than Success or LockErr is
            ' reported as a general update failure.
            Dim ret As Com01Def.Com01Err = m_Com01.RunSql(strSQL, reccnt)
            Select Case ret
                Case Com01Def.Com01Err.LockErr  ' 排他エラー
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    PO_ErrMsg &= vbCrLf & "(得意先売上入金累計　売上データNo[" & PI_DataNo & "])"
                    ' Exit Try skips the ERR_SUCCESS assignment, leaving rtn at -255.
                    Exit Try
                Case Com01Def.Com01Err.Success  ' 成功
                Case Else
                    PO_ErrMsg = "得意先売上入金累計の更新に失敗しました。"
                    PO_ErrMsg &= vbCrLf & "(得意先売上入金累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            rtn = FK01.ERR_SUCCESS

        Catch ex As Exception

            ' Frame 0 of a trace taken here is this method itself, so the message names this class
            ' and this function next to the exception text.
            Dim st As New System.Diagnostics.StackTrace(0)
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & sf.GetMethod().ReflectedType.ToString & vbNewLine & sf.GetMethod().Name

        Finally

        End Try

        Return rtn

    End Function

#End Region

#Region " R012_SEIQ "

    ''' <summary>
    ''' R012_SEIQ 追加
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_DataNo">データNo</param>
    ''' <param name="PI_MntYmd">今日日付</param>
    ''' <param name="PO_ErrMsg">メッセージ[OUT]</param>
    ''' <returns>0 以外：エラー</returns>
    ''' <remarks>データNoをキーに請求累計を抽出し、データを作成する</remarks>
    Private Function Insert_R12_SEIQ(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByVal PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer

        Dim rtn As Integer = -255
        Dim reccnt As Integer
        Dim ret As Com01Def.Com01Err
        Dim sb As New StringBuilder

        Try
            PO_ErrMsg = ""

            '----------------------------------------
            ' R012_SEIQ 追加
            '----------------------------------------
            sb.Length = 0
            ' Builds one billing row for each distinct combination of slip code, tax category and
            ' tax rate in the body of one sales document, with the header fields copied onto every
            ' row.
            sb.AppendLine("INSERT INTO R12_SEIQ (")
            sb.AppendLine(" KAISYA_CD, ")
            sb.AppendLine(" SEQSK_CD, ")
            sb.AppendLine(" TOKSK_CD, ")
            sb.AppendLine(" GENBA_CD, ")
            sb.AppendLine(" SEIQ_YMD, ")
            sb.AppendLine(" JIGYOU_CD, ")
            sb.AppendLine(" DEN_BNR_CD, ")
            sb.AppendLine(" DATA_NO, ")
            sb.AppendLine(" DENKU_CD, ")
            sb.AppendLine(" KAZEI_CD, ")
            sb.AppendLine(" ZEIRIT, ")
            sb.AppendLine(" ZEIOFF, ")
            sb.AppendLine(" ZEI, ")
            sb.AppendLine(" IKKATUZEI, ")
            sb.AppendLine(" KEIJO_FL, ")
            sb.AppendLine(" MNT_PG_ID, ")
            sb.AppendLine(" MNT_PC_NM, ")
            sb.AppendLine(" TRK_YMD, ")
            sb.AppendLine(" MNT_YMD, ")
            sb.AppendLine(" INPMAN ")
            sb.AppendLine(") ")
            sb.AppendLine("SELECT ")
            sb.AppendLine(" UH.KAISYA_CD, ")
            sb.AppendLine(" UH.SEQSK_CD, ")
            sb.AppendLine(" UH.TOKSK_CD, ")
            sb.AppendLine(" UH.GENBA_CD, ")
            ' The header closing date becomes the billing date of the row.
            sb.AppendLine(" UH.SIME_YMD AS SEIQ_YMD, ")
            sb.AppendLine(" UH.JIGYOU_CD, ")
            ' The classification is the first character of the slip code, so slip code '991' gives
            ' '9'. The delete methods filter on this derived value.
            sb.AppendLine(" LEFT(UB.DENKU_CD, 1) AS DEN_BNR_CD, ")
            sb.AppendLine(" UH.DATA_NO, ")
            sb.AppendLine(" UB.DENKU_CD, ")
            sb.AppendLine(" UB.KAZEI_CD, ")
            sb.AppendLine(" UB.ZEIRIT, ")
            ' Body amounts are summed per group and then multiplied by the slip code's sign. For
            ' example, body lines with ZEIOFF 1000 and 500 under a code whose URIK_FUGO is -1 give
            ' one row with ZEIOFF -1500; ZEI and IKKATUZEI are handled the same way.
            sb.AppendLine(" (SUM(UB.ZEIOFF) * DK.URIK_FUGO) AS ZEIOFF, ")
            sb.AppendLine(" (SUM(UB.ZEI) * DK.URIK_FUGO) AS ZEI, ")
            sb.AppendLine(" (SUM(UB.IKKATUZEI) * DK.URIK_FUGO) AS IKKATUZEI, ")
            sb.AppendLine(" UH.KEIJO_FL, ")
            ' A fixed literal is written as the maintaining program ID on every row this class
            ' inserts.
            sb.AppendLine(" 'DL18', ")
            ' Terminal name and operator come from shared FK01 values, not from parameters, so
            ' they must be set before the call.
            sb.AppendLine(" '" & Replace(FK01.gstrTanmatuName, "'", "''") & "', ")
            ' PI_MntYmd fills both the registration and the maintenance date, so a freshly
            ' inserted row carries the same value in both.
            sb.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS TRK_YMD, ")
            sb.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS MNT_YMD, ")
            sb.AppendLine(" '" & Replace(FK01.gstrInpMan, "'", "''") & "' AS INPMAN ")
            sb.AppendLine("FROM ")
            sb.AppendLine(" D11_URI_HD AS UH ")
            ' The body join and the slip-code join each restrict the company to PI_KaisyaCd, the
            ' same company the WHERE clause requires of the header.
            sb.AppendLine(" INNER JOIN D12_URI_BD AS UB ON ")
            sb.AppendLine("  (UH.DATA_NO = UB.DATA_NO AND ")
            sb.AppendLine("   UB.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "') ")
            sb.AppendLine(" INNER JOIN C06_DENKU AS DK ON ")
            sb.AppendLine("  (UB.DENKU_CD = DK.DENKU_CD AND ")
            sb.AppendLine("   DK.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "') ")
            sb.AppendLine("WHERE ")
            ' Slip codes with URIK_FUGO 0 are left out entirely, so their body lines add nothing
            ' to any billing row.
            sb.AppendLine(" DK.URIK_FUGO <> 0 AND ")
            sb.AppendLine(" UH.DATA_NO = " & PI_DataNo & " AND ")
            sb.AppendLine(" UH.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")
            ' The header columns are fixed by the single DATA_NO, so in practice the groups split
            ' only on slip code, tax category, tax rate and sign.
            sb.AppendLine("GROUP BY ")
            sb.AppendLine(" UH.KAISYA_CD, ")
            sb.AppendLine(" UH.SEQSK_CD, ")
            sb.AppendLine(" UH.TOKSK_CD, ")
            sb.AppendLine(" UH.GENBA_CD, ")
            sb.AppendLine(" UH.SIME_YMD, ")
            sb.AppendLine(" UH.JIGYOU_CD, ")
            sb.AppendLine(" UH.DATA_NO, ")
            sb.AppendLine(" UB.DENKU_CD, ")
            sb.AppendLine(" UB.KAZEI_CD, ")
            sb.AppendLine(" UB.ZEIRIT, ")
            ' SIME_TYPE is grouped but not selected; with one header per data number it does not
            ' split groups.
            sb.AppendLine(" UH.SIME_TYPE, ")
            sb.AppendLine(" DK.URIK_FUGO, ")
            sb.AppendLine(" UH.KEIJO_FL ")

            ' SQL実行
            ret = m_Com01.RunSql(sb.ToString, reccnt)
            ' A primary key clash gets its own message. If no body line qualifies, the SELECT
            ' returns nothing and no row is inserted.
            Select Case ret
                Case Com01Def.Com01Err.PrKeyErr  ' プライマリーキーエラー
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf & "(得意先請求累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr  ' 排他エラー
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf & "(得意先請求累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success  ' 成功
                Case Else
                    PO_ErrMsg = "得意先請求累計の追加に失敗しました。" & vbCrLf & "(得意先請求累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            ' Reached only when RunSql returned Success.
            rtn = FK01.ERR_SUCCESS

        Catch ex As Exception

            Dim st As New System.Diagnostics.StackTrace(0)
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & sf.GetMethod().ReflectedType.ToString & vbNewLine & sf.GetMethod().Name

        Finally

        End Try

        Return rtn

    End Function

    ''' <summary>
    ''' R012_SEIQ 削除
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_DataNo">データNo</param>
    ''' <param name="PI_IsIkkatuZei">一括税FLAG</param>
    ''' <param name="PO_ErrMsg">メッセージ[OUT]</param>
    ''' <returns>0 以外：エラー</returns>
    ''' <remarks>データNoをキーに請求累計を削除する</remarks>
    Private Function Delete_R12_SEIQ(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByVal PI_IsIkkatuZei As Boolean, ByRef PO_ErrMsg As String) As Integer

        Dim rtn As Integer = -255
        Dim reccnt As Integer

        Try
            PO_ErrMsg = ""

            Dim strSQL As String = ""
            ' Uses the same tax-row filter as Delete_R11_URINYUKN, applied to the billing table.
            strSQL &= "DELETE FROM R12_SEIQ "
            strSQL &= "WHERE "
            strSQL &= " DATA_NO = " & PI_DataNo & " AND "

            ' ↓ 20120517 明細単位で一括税・定数税の区分がある分については条件を追加
            If PI_IsIkkatuZei = True Then

                ' Lump-sum mode removes only the rows that Insert_R12_SEIQ would derive from slip
                ' code '991'.
                strSQL &= " DEN_BNR_CD = '9' AND "      ' 伝票分類(9:一括税)
                strSQL &= " DENKU_CD = '991' AND "      ' 伝票区分(請求伝票一括税(991))

            Else

                ' Rows from codes '961' and '971' get classification '9' from LEFT(DENKU_CD, 1),
                ' so they are matched by code rather than by classification.
                strSQL &= " ((DEN_BNR_CD = '5') OR "    ' 伝票分類(5:消費税)
                strSQL &= "  (DENKU_CD IN ('961', '971'))) AND "    ' 伝票区分(売上・消費税(961)、仮受消費税(971))

            End If
            ' ↑ 20120517 明細単位で一括税・定数税の区分がある分については条件を追加

            strSQL &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            ' LockErr and every other non-Success result produce different messages, and both
            ' leave rtn at -255.
            Dim ret As Com01Def.Com01Err = m_Com01.RunSql(strSQL, reccnt)
            Select Case ret
                Case Com01Def.Com01Err.LockErr  ' 排他エラー
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    PO_ErrMsg &= vbCrLf & "(得意先請求累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success  ' 成功
                Case Else
                    PO_ErrMsg = "得意先請求累計の更新に失敗しました。"
                    PO_ErrMsg &= vbCrLf & "(得意先請求累計　売上データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            rtn = FK01.ERR_SUCCESS

        Catch ex As Exception

            Dim st As New System.Diagnostics.StackTrace(0)
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & sf.GetMethod().ReflectedType.ToString & vbNewLine & sf.GetMethod().Name

        Finally

        End Try

        Return rtn

    End Function

#End Region

#Region "R031_SOUKO_HIN"

#Region "販売"

    ''' <summary>
    ''' 倉庫商品累計（R031_SOUKO_HIN）INSERT
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_DataNo">データNo</param>
    ''' <param name="PI_MntYmd">今日日付</param>
    ''' <param name="PO_ErrMsg">メッセージ[OUT]</param>
    ''' <returns>0 以外：エラー</returns>
    ''' <remarks>データNoをキーに倉庫商品累計を追加する</remarks>
    Public Function Insert_R31_SOUKO_HIN_Hanbai(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByVal PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer

        Dim rtn As Integer = -255
        Dim reccnt As Integer
        Dim ret As Com01Def.Com01Err
        Dim sb As New StringBuilder

        Try
            PO_ErrMsg = ""

            '----------------------------------------
            ' R031_SOUKO_HIN 追加
            '----------------------------------------
            sb.Length = 0
            ' Inserts one stock row per qualifying body line of a non-rental sales document, keyed
            ' by the document's data number and line sequence.
            sb.AppendLine("INSERT INTO R31_SOUKO_HIN (")
            sb.AppendLine(" KAISYA_CD, ")
            sb.AppendLine(" SOUKO_CD, ")
            sb.AppendLine(" HIN_CD, ")
            sb.AppendLine(" DEN_YMD, ")
            sb.AppendLine(" INOUT_YMD, ")
            sb.AppendLine(" DEN_BNR_CD, ")
            sb.AppendLine(" DATA_NO, ")
            sb.AppendLine(" MEI_SEQ, ")
            sb.AppendLine(" KANRI_NO, ")
            sb.AppendLine(" DENKU_CD, ")
            sb.AppendLine(" HIN_SYU_BNR, ")
            sb.AppendLine(" SUR, ")
            sb.AppendLine(" ZEIOFF, ")
            sb.AppendLine(" SYUKKA_DATA_NO, ")
            sb.AppendLine(" MNT_PG_ID, ")
            sb.AppendLine(" MNT_PC_NM, ")
            sb.AppendLine(" TRK_YMD, ")
            sb.AppendLine(" MNT_YMD, ")
            sb.AppendLine(" INPMAN ")
            sb.AppendLine(") ")
            sb.AppendLine("SELECT ")
            sb.AppendLine(" D11.KAISYA_CD, ")
            sb.AppendLine(" D12.SOUKO_CD, ")
            sb.AppendLine(" D12.HIN_CD, ")
            sb.AppendLine(" D11.DEN_YMD, ")
            ' The in/out date is the delivery date unless that date is blank after trimming, in
            ' which case the slip date is used; a NULL delivery date does not match '' and is
            ' copied through.
            sb.AppendLine(" (CASE RTRIM(D11.HAIT_YMD) ")
            sb.AppendLine("   WHEN '' THEN D11.DEN_YMD ")
            sb.AppendLine("   ELSE D11.HAIT_YMD ")
            sb.AppendLine("  END) AS INOUT_YMD, ")
            ' The classification is the first character of the slip code, the same rule
            ' Insert_R12_SEIQ uses.
            sb.AppendLine(" LEFT(D12.DENKU_CD, 1) AS DEN_BNR_CD, ")
            sb.AppendLine(" D11.DATA_NO, ")
            sb.AppendLine(" D12.MEI_SEQ, ")
            ' The body's KIKAKU value is stored in the KANRI_NO column.
            sb.AppendLine(" D12.KIKAKU, ")
            sb.AppendLine(" D12.DENKU_CD, ")
            ' The item-kind lookup is a LEFT JOIN, so a body line with no matching M62 row still
            ' gets inserted, with HIN_SYU_BNR 0.
            sb.AppendLine(" ISNULL(M62.HIN_SYU_BNR, " & 0 & ") AS HIN_SYU_BNR, ")
            ' Quantity and cost both carry the product of the two sign columns. For example,
            ' quantity 3 with SUR_FUGO 1 and ZAIK_FUGO -1 is stored as -3.
            sb.AppendLine(" (D12.SUR * C06.SUR_FUGO * C06.ZAIK_FUGO) AS SUR, ")
            ' The cost comes from RECALC_GENKA in the derived table, not from the stored GENKA.
            sb.AppendLine(" (D12.RECALC_GENKA * C06.SUR_FUGO * C06.ZAIK_FUGO) AS ZEIOFF, ")
            sb.AppendLine(" D12.SYUKKA_DATA_NO, ")
            sb.AppendLine(" 'DL18', ")
            sb.AppendLine(" '" & Replace(FK01.gstrTanmatuName, "'", "''") & "', ")
            sb.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS TRK_YMD, ")
            sb.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS MNT_YMD, ")
            sb.AppendLine(" '" & Replace(FK01.gstrInpMan, "'", "''") & "' AS INPMAN ")
            sb.AppendLine("FROM ")
            sb.AppendLine(" D11_URI_HD AS D11 ")

            ' A derived table of this document's body lines, taken before the outer joins, adds
            ' the recalculated cost column.
            sb.AppendLine(" INNER JOIN ( ")
            sb.AppendLine("") ' ここから

            sb.AppendLine("/* ↓ 端数処理前の原価を再計算した売上ボディの結果セット ↓ */ ")
            sb.AppendLine("SELECT")
            ' ★ 20130610 端数処理区分が5:粗利額設定の場合、
            ' 売上ボディテーブルの原価の和から原価率を考慮した正しい原価額を再計算する
            sb.AppendLine(" D12.KAISYA_CD, D12.DATA_NO, D12.RENTAL_FL, D12.SYUKKA_DATA_NO, D12.SOUKO_CD, D12.HIN_CD, D12.DENKU_CD, D12.HIN_SYU_CD, ")
            sb.AppendLine(" D12.SUR, D12.ZEIRIT, ")
            sb.AppendLine(" D12.MEI_SEQ, D12.KIKAKU, ")
            ' When both quantity and unit cost are nonzero, the cost is rebuilt as quantity times
            ' unit cost: quantity 3 at unit cost 150 gives 450 whatever GENKA holds. If either is
            ' 0, the stored GENKA is kept.
            sb.AppendLine(" (CASE ")
            sb.AppendLine("   WHEN ((D12.SUR = 0) OR (D12.GENTANKA = 0)) THEN D12.GENKA ")
            sb.AppendLine("   ELSE (D12.SUR * D12.GENTANKA) ")
            sb.AppendLine("  END) AS RECALC_GENKA ")
            ' ★ 20130610
            sb.AppendLine("FROM ")
            sb.AppendLine(" D12_URI_BD AS D12 ")
            sb.AppendLine("WHERE ")
            ' The derived table is already limited to this data number and company, which keeps
            ' the outer join small.
            sb.AppendLine(" D12.DATA_NO = " & PI_DataNo & " AND ")
            sb.AppendLine(" D12.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")
            sb.AppendLine("/* ↑ 端数処理前の原価を再計算した売上ボディの結果セット ↑ */ ")

            sb.AppendLine("") ' ここまで
            sb.AppendLine(" ) AS D12 ON ")
            sb.AppendLine("  (D11.DATA_NO = D12.DATA_NO AND ")
            ' The join requires the body company to equal FK01.gstrKaiCd, while the derived table
            ' and the header filter use PI_KaisyaCd. Rows therefore appear only when the two
            ' values match.
            sb.AppendLine("   D12.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")

            sb.AppendLine(" INNER JOIN C06_DENKU AS C06 ON ")
            sb.AppendLine("  (D12.DENKU_CD = C06.DENKU_CD AND ")
            sb.AppendLine("   C06.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")
            sb.AppendLine(" INNER JOIN M52_HIN AS M52 ON ")
            sb.AppendLine("  (D12.HIN_CD = M52.HIN_CD AND ")
            sb.AppendLine("   M52.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")
            ' The master-table joins also use FK01.gstrKaiCd for the company.
            sb.AppendLine(" LEFT JOIN M62_HIN_SYU AS M62 ON ")
            sb.AppendLine("  (D12.HIN_SYU_CD = M62.HIN_SYU_CD AND ")
            sb.AppendLine("   M62.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")

            sb.AppendLine("WHERE ")
            sb.AppendLine(" D11.DATA_NO = " & PI_DataNo & " AND ")
            ' Only lines with RENTAL_FL 0 are taken here; rental movements are written by
            ' Insert_R31_SOUKO_HIN_Rental from shipment rows.
            sb.AppendLine(" D12.RENTAL_FL = 0 AND ")
            ' Lines with a blank or NULL warehouse or item code are skipped, because neither
            ' comparison is true for them.
            sb.AppendLine(" RTRIM(D12.SOUKO_CD) <> '' AND ")
            sb.AppendLine(" RTRIM(D12.HIN_CD) <> '' AND ")
            sb.AppendLine(" C06.SUR_FUGO <> 0 AND ")
            sb.AppendLine(" C06.ZAIK_FUGO <> 0 AND ")
            ' Only items whose M52 ZAIKO_YOUHI is 1 are taken. Lines whose item is missing from
            ' M52 drop out at the inner join.
            sb.AppendLine(" M52.ZAIKO_YOUHI = " & 1 & " AND ")
            sb.AppendLine(" D11.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            ' SQL実行
            ret = m_Com01.RunSql(sb.ToString, reccnt)
            ' The error text names the sales data number so the failing document can be found.
            Select Case ret
                Case Com01Def.Com01Err.PrKeyErr  ' プライマリーキーエラー
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf & "(倉庫商品累計(販売分)　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr  ' 排他エラー
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf & "(倉庫商品累計(販売分)　売上データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success  ' 成功
                Case Else
                    PO_ErrMsg = "倉庫商品累計の追加に失敗しました。" & vbCrLf & "(倉庫商品累計(販売分)　売上データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            rtn = FK01.ERR_SUCCESS

        Catch ex As Exception

            Dim st As New System.Diagnostics.StackTrace(0)
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & sf.GetMethod().ReflectedType.ToString & vbNewLine & sf.GetMethod().Name

        Finally

        End Try

        Return rtn

    End Function

#End Region

#Region "レンタル"

    ''' <summary>
    ''' 倉庫商品累計（R031_SOUKO_HIN）INSERT
    ''' </summary>
    ''' <param name="PI_KaisyaCd">会社コード</param>
    ''' <param name="PI_SyukkaDataNo">出荷データNo</param>
    ''' <param name="PI_MntYmd">今日日付</param>
    ''' <param name="PO_ErrMsg">メッセージ[OUT]</param>
    ''' <returns>0 以外：エラー</returns>
    ''' <remarks>出荷データNoをキーに倉庫商品累計を追加する</remarks>
    Public Function Insert_R31_SOUKO_HIN_Rental(ByVal PI_KaisyaCd As String, ByVal PI_SyukkaDataNo As Integer, ByVal PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer

        Dim rtn As Integer = -255
        Dim reccnt As Integer
        Dim ret As Com01Def.Com01Err
        Dim sb As New StringBuilder

        Try
            PO_ErrMsg = ""

            '----------------------------------------
            ' R031_SOUKO_HIN 追加
            '----------------------------------------
            sb.Length = 0
            ' Inserts stock rows for one shipment, reading D08_JYU_SYUKKA instead of the sales
            ' body.
            sb.AppendLine("INSERT INTO R31_SOUKO_HIN (")
            sb.AppendLine(" KAISYA_CD, ")
            sb.AppendLine(" SOUKO_CD, ")
            sb.AppendLine(" HIN_CD, ")
            sb.AppendLine(" DEN_YMD, ")
            sb.AppendLine(" INOUT_YMD, ")
            sb.AppendLine(" DEN_BNR_CD, ")
            sb.AppendLine(" DATA_NO, ")
            sb.AppendLine(" MEI_SEQ, ")
            sb.AppendLine(" KANRI_NO, ")
            sb.AppendLine(" DENKU_CD, ")
            sb.AppendLine(" HIN_SYU_BNR, ")
            sb.AppendLine(" SUR, ")
            sb.AppendLine(" ZEIOFF, ")
            sb.AppendLine(" SYUKKA_DATA_NO, ")
            sb.AppendLine(" MNT_PG_ID, ")
            sb.AppendLine(" MNT_PC_NM, ")
            sb.AppendLine(" TRK_YMD, ")
            sb.AppendLine(" MNT_YMD, ")
            sb.AppendLine(" INPMAN ")
            sb.AppendLine(") ")
            sb.AppendLine("SELECT ")
            sb.AppendLine(" D08.KAISYA_CD, ")
            sb.AppendLine(" D08.SOUKO_CD, ")
            sb.AppendLine(" D08.HIN_CD, ")
            ' The start date fills the slip date, and the delivery date is used as the in/out date
            ' with no blank fallback.
            sb.AppendLine(" D08.START_YMD AS DEN_YMD, ")
            sb.AppendLine(" D08.HAIT_YMD AS INOUT_YMD, ")
            sb.AppendLine(" LEFT(D08.DENKU_CD, 1) AS DEN_BNR_CD, ")
            ' The shipment number fills both DATA_NO and SYUKKA_DATA_NO, and the shipment line
            ' sequence becomes MEI_SEQ.
            sb.AppendLine(" D08.SYUKKA_DATA_NO AS DATA_NO, ")
            sb.AppendLine(" D08.JMEI_SEQ AS MEI_SEQ, ")
            sb.AppendLine(" D08.KIKAKU AS KANRI_NO, ")
            sb.AppendLine(" D08.DENKU_CD, ")
            sb.AppendLine(" ISNULL(M62.HIN_SYU_BNR, " & 0 & ") AS HIN_SYU_BNR, ")
            sb.AppendLine(" (D08.URI_SUR * C06.SUR_FUGO * C06.ZAIK_FUGO) AS SUR, ")
            ' No cost is recorded for rental movements, so ZEIOFF is always 0 on these rows.
            sb.AppendLine(" 0 AS ZEIOFF, ")
            sb.AppendLine(" D08.SYUKKA_DATA_NO AS SYUKKA_DATA_NO, ")
            sb.AppendLine(" 'DL18', ")
            sb.AppendLine(" '" & Replace(FK01.gstrTanmatuName, "'", "''") & "', ")
            sb.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS TRK_YMD, ")
            sb.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "' AS MNT_YMD, ")
            sb.AppendLine(" '" & Replace(FK01.gstrInpMan, "'", "''") & "' AS INPMAN ")
            sb.AppendLine("FROM ")
            ' The slip code, item and item-kind joins follow the same company rule as the sales
            ' version, using FK01.gstrKaiCd.
            sb.AppendLine(" D08_JYU_SYUKKA AS D08 ")
            sb.AppendLine(" INNER JOIN C06_DENKU AS C06 ON ")
            sb.AppendLine("  (D08.DENKU_CD = C06.DENKU_CD AND ")
            sb.AppendLine("   C06.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")
            sb.AppendLine(" INNER JOIN M52_HIN AS M52 ON ")
            sb.AppendLine("  (D08.HIN_CD = M52.HIN_CD AND ")
            sb.AppendLine("   M52.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")
            sb.AppendLine(" LEFT JOIN M62_HIN_SYU AS M62 ON ")
            sb.AppendLine("  (D08.HIN_SYU_CD = M62.HIN_SYU_CD AND ")
            sb.AppendLine("   M62.KAISYA_CD = '" & Replace(FK01.gstrKaiCd, "'", "''") & "') ")
            sb.AppendLine("WHERE ")
            ' The shipment number, the non-blank warehouse and item, the nonzero signs and
            ' ZAIKO_YOUHI 1 all decide which shipment lines are written. No rental flag is
            ' checked, because every row comes from the shipment table.
            sb.AppendLine(" D08.SYUKKA_DATA_NO = " & PI_SyukkaDataNo & " AND ")
            sb.AppendLine(" RTRIM(D08.SOUKO_CD) <> '' AND ")
            sb.AppendLine(" RTRIM(D08.HIN_CD) <> '' AND ")
            sb.AppendLine(" C06.SUR_FUGO <> 0 AND ")
            sb.AppendLine(" C06.ZAIK_FUGO <> 0 AND ")
            sb.AppendLine(" M52.ZAIKO_YOUHI = " & 1 & " AND ")
            sb.AppendLine(" D08.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            ' SQL実行
            ret = m_Com01.RunSql(sb.ToString, reccnt)
            ' Messages cite the shipment data number rather than a sales data number.
            Select Case ret
                Case Com01Def.Com01Err.PrKeyErr  ' プライマリーキーエラー
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf & "(倉庫商品累計(レンタル分)　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.LockErr  ' 排他エラー
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf & "(倉庫商品累計(レンタル分)　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success  ' 成功
                Case Else
                    PO_ErrMsg = "倉庫商品累計の追加に失敗しました。" & vbCrLf & "(倉庫商品累計(レンタル分)　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try
            End Select

            rtn = FK01.ERR_SUCCESS

        Catch ex As Exception

            Dim st As New System.Diagnostics.StackTrace(0)
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & sf.GetMethod().ReflectedType.ToString & vbNewLine & sf.GetMethod().Name

        Finally

        End Try

        Return rtn

    End Function

#End Region

#End Region

End Class
