' Keeps the warehouse-product ledger table R31_SOUKO_HIN and the collection-schedule table
' R13_KAISYU_YOTEI in step with return, sales and rental postings. Each method builds SQL text,
' runs it once per statement through m_Com01.RunSql, and turns the status into 0 on success or
' -255 with a message in PO_ErrMsg. The return inserts read the global company code, terminal name
' and operator from gstrKaiCd, gstrTanmatuName and gstrInpMan. Both return inserts write
' DEN_BNR_CD '8' rows keyed by the return data number, so Delete_R31_SOUKO_HIN_Henkyak removes the
' rows of both before the same return is posted again.
Option Explicit On

Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.CellType
Imports GrapeCity.Win.Editors


Partial Public Class CLS_D11_Uri

#Region "倉庫商品累計"

    ' 倉庫商品累計(返却分)の追加
    Public Function Insert_R31_SOUKO_HIN_Henkyak(ByRef PI_UriHenkyak As gtypUriHenkyak,
                                                 ByVal PI_MntYmd As String,
                                                 ByRef PO_ErrMsg As String) As Integer

        ' Failure sentinel: it becomes 0 only in the status-0 branch, so every early exit or
        ' exception returns -255.
        Dim RtnVal As Integer = -255
        Dim RtnSts As Com01Def.Com01Err
        Dim Strsql As New System.Text.StringBuilder

        Try

            ' Cleared first so a caller sees an empty message whenever the return value is 0.
            PO_ErrMsg = ""

            '----------------------------------------
            'SQL文の編集
            '----------------------------------------
            Strsql.Length = 0
            ' INSERT ... SELECT writes one ledger row for each shipment line of the given shipment
            ' that passes the filters below, so one call can insert several rows or none.
            Strsql.AppendLine("INSERT INTO R31_SOUKO_HIN (")
            Strsql.AppendLine(" KAISYA_CD, ")
            Strsql.AppendLine(" SOUKO_CD, ")
            Strsql.AppendLine(" HIN_CD, ")
            Strsql.AppendLine(" DEN_YMD, ")
            Strsql.AppendLine(" INOUT_YMD, ")
            Strsql.AppendLine(" DEN_BNR_CD, ")
            Strsql.AppendLine(" DATA_NO, ")
            Strsql.AppendLine(" MEI_SEQ, ")
            Strsql.AppendLine(" KANRI_NO, ")
            Strsql.AppendLine(" DENKU_CD, ")
            Strsql.AppendLine(" HIN_SYU_BNR, ")
            Strsql.AppendLine(" SUR, ")
            Strsql.AppendLine(" ZEIOFF, ")
            Strsql.AppendLine(" SYUKKA_DATA_NO, ")
            Strsql.AppendLine(" MNT_PG_ID, ")
            Strsql.AppendLine(" MNT_PC_NM, ")
            Strsql.AppendLine(" TRK_YMD, ")
            Strsql.AppendLine(" MNT_YMD, ")
            Strsql.AppendLine(" INPMAN ")
            Strsql.AppendLine(") ")
            Strsql.AppendLine("SELECT ")
            Strsql.AppendLine(" D08.KAISYA_CD, ")
            ' The warehouse comes from the return record, not from D08.SOUKO_CD, so the quantity
            ' is booked against the warehouse the goods came back to.
            Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.SOUKO_CD) & "' AS SOUKO_CD, ")
            Strsql.AppendLine(" D08.HIN_CD, ")
            Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.HENK_YMD) & "' AS DEN_YMD, ")
            Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.HENK_YMD) & "' AS INOUT_YMD, ")
            ' DEN_BNR_CD '8' together with DATA_NO = HENK_DATA_NO is exactly what
            ' Delete_R31_SOUKO_HIN_Henkyak matches on.
            Strsql.AppendLine(" '8' AS DEN_BNR_CD, ")
            Strsql.AppendLine(" " & PI_UriHenkyak.HENK_DATA_NO & " AS DATA_NO, ")
            Strsql.AppendLine(" D08.JMEI_SEQ AS MEI_SEQ, ")
            ' INSERT ... SELECT pairs columns by position, not by alias, so this KIKAKU value is
            ' stored in the KANRI_NO column; keep both lists in the same order when editing.
            Strsql.AppendLine(" ISNULL(D07.KIKAKU, '') AS KIKAKU, ")
            Strsql.AppendLine(" '810' AS DENKU_CD, ")
            ' With no matching M62 row the LEFT JOIN yields NULL and the value falls back to 0.
            Strsql.AppendLine(" ISNULL(M62.HIN_SYU_BNR, " & CStr(0) & ") AS HIN_SYU_BNR, ")
            ' Every matched line gets the return quantity, not its own shipped quantity, times the
            ' two sign factors of the '810' row: HENK_SUR 5 with SUR_FUGO 1 and ZAIK_FUGO -1
            ' stores -5.
            Strsql.AppendLine(" (" & PI_UriHenkyak.HENK_SUR & " * C06.SUR_FUGO * C06.ZAIK_FUGO) AS SUR, ")
            Strsql.AppendLine(" 0 AS ZEIOFF, ")
            Strsql.AppendLine(" " & PI_UriHenkyak.SYUKKA_DATA_NO & " AS SYUKKA_DATA_NO, ")
            ' Fixed program ID stamped into MNT_PG_ID for every row this file writes.
            Strsql.AppendLine(" 'DL18', ")
            Strsql.AppendLine(" '" & SqlText(gstrTanmatuName) & "', ")
            ' The registration date and the maintenance date both take PI_MntYmd.
            Strsql.AppendLine(" '" & SqlText(PI_MntYmd) & "' AS TRK_YMD, ")
            Strsql.AppendLine(" '" & SqlText(PI_MntYmd) & "' AS MNT_YMD, ")
            Strsql.AppendLine(" '" & SqlText(gstrInpMan) & "' AS INPMAN ")
            Strsql.AppendLine("FROM ")
            Strsql.AppendLine(" D08_JYU_SYUKKA AS D08 ")
            ' This join has no condition on D08, so every shipment line is paired with each '810'
            ' row for the company; if that row is missing, nothing is inserted.
            Strsql.AppendLine(" INNER JOIN C06_DENKU AS C06 ON ")
            Strsql.AppendLine("  (C06.DENKU_CD = '810' AND ")
            Strsql.AppendLine("   C06.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
            ' INNER JOIN drops shipment lines whose product has no master row for the global
            ' company.
            Strsql.AppendLine(" INNER JOIN M52_HIN AS M52 ON ")
            Strsql.AppendLine("  (D08.HIN_CD = M52.HIN_CD AND ")
            Strsql.AppendLine("   M52.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
            Strsql.AppendLine(" LEFT JOIN M62_HIN_SYU AS M62 ON ")
            Strsql.AppendLine("  (D08.HIN_SYU_CD = M62.HIN_SYU_CD AND ")
            Strsql.AppendLine("   M62.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
            ' Only the detail row with GYO_SYU_FL 0 is joined; lines without one are still
            ' inserted, with KIKAKU as an empty string.
            Strsql.AppendLine(" LEFT JOIN D07_JYU_BD AS D07 ON ")
            Strsql.AppendLine("  (D07.JDATA_NO = D08.JDATA_NO AND ")
            Strsql.AppendLine("   D07.JMEI_SEQ = D08.JMEI_SEQ AND ")
            Strsql.AppendLine("   D07.GYO_SYU_FL =" & CStr(0) & " AND ")
            Strsql.AppendLine("   D07.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
            ' Skips lines with a blank warehouse or product and skips sign factors of 0, which
            ' would only produce zero quantities.
            Strsql.AppendLine("WHERE ")
            Strsql.AppendLine(" D08.SYUKKA_DATA_NO = " & PI_UriHenkyak.SYUKKA_DATA_NO & " AND ")
            Strsql.AppendLine(" RTRIM(D08.SOUKO_CD) <> '' AND ")
            Strsql.AppendLine(" RTRIM(D08.HIN_CD) <> '' AND ")
            Strsql.AppendLine(" C06.SUR_FUGO <> 0 AND ")
            Strsql.AppendLine(" C06.ZAIK_FUGO <> 0 AND ")
            ' Only products flagged ZAIKO_YOUHI = 1 are posted to the ledger.
            Strsql.AppendLine(" M52.ZAIKO_YOUHI = " & CStr(1) & " AND ")
            ' The rows are filtered on the return record's company, but the joins use gstrKaiCd;
            ' if the two differ, no row joins and nothing is inserted.
            Strsql.AppendLine(" D08.KAISYA_CD = '" & SqlText(PI_UriHenkyak.KAISYA_CD) & "' ")

            '----------------------------------------
            'データの追加処理
            '----------------------------------------
            RtnSts = m_Com01.RunSql(Strsql.ToString, 0)

            ' A duplicate key and a lock each get their own message; any other nonzero status gets
            ' the generic one.
            Select Case RtnSts
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf &
                                "(倉庫商品累計(返却分)　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "])"
                    Exit Try

                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf &
                                "(倉庫商品累計(返却分)　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "])"
                    Exit Try

                ' The only path that sets the success value.
                Case 0
                    RtnVal = 0

                Case Else
                    PO_ErrMsg = "倉庫商品累計の追加に失敗しました。" & vbCrLf &
                                "(倉庫商品累計(返却分)　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "])"
                    Exit Try

            End Select

        Catch ex As Exception
            ' Frame 0 of a trace taken here is this method, so the message ends with its class and
            ' method name.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        ' 0 on success, -255 otherwise, with the reason in PO_ErrMsg.
        Return RtnVal

    End Function

    ' 倉庫商品累計(返却帳簿出庫・入庫)の追加
    Public Function Insert_R31_SOUKO_HIN_Chobo(ByRef PI_UriHenkyak As gtypUriHenkyak,
                                               ByVal PI_MntYmd As String,
                                               ByRef PO_ErrMsg As String) As Integer

        ' Stays -255 unless both passes finish with status 0.
        Dim RtnVal As Integer = -255
        Dim RtnSts As Com01Def.Com01Err
        Dim Strsql As New System.Text.StringBuilder

        Try

            ' Cleared so a successful call returns an empty message.
            PO_ErrMsg = ""

            ' Two separate statements: pass 0 books stock out of the shipping warehouse under
            ' DENKU_CD '813', and pass 1 books it into the return warehouse under '812'.
            For intLoop As Integer = 0 To 1

                '----------------------------------------
                'SQL文の編集
                '----------------------------------------
                Strsql.Length = 0
                ' The column list is ordered differently from Insert_R31_SOUKO_HIN_Henkyak; the
                ' SELECT list below must follow this order because the columns are matched by
                ' position.
                Strsql.AppendLine("INSERT INTO R31_SOUKO_HIN (")
                Strsql.AppendLine(" KAISYA_CD, ")
                Strsql.AppendLine(" SOUKO_CD, ")
                Strsql.AppendLine(" DENKU_CD, ")
                Strsql.AppendLine(" SUR, ")
                Strsql.AppendLine(" HIN_SYU_BNR, ")
                Strsql.AppendLine(" HIN_CD, ")
                Strsql.AppendLine(" DEN_YMD, ")
                Strsql.AppendLine(" INOUT_YMD, ")
                Strsql.AppendLine(" DEN_BNR_CD, ")
                Strsql.AppendLine(" DATA_NO, ")
                Strsql.AppendLine(" MEI_SEQ, ")
                Strsql.AppendLine(" KANRI_NO, ")
                Strsql.AppendLine(" ZEIOFF, ")
                Strsql.AppendLine(" SYUKKA_DATA_NO, ")
                Strsql.AppendLine(" MNT_PG_ID, ")
                Strsql.AppendLine(" MNT_PC_NM, ")
                Strsql.AppendLine(" TRK_YMD, ")
                Strsql.AppendLine(" MNT_YMD, ")
                Strsql.AppendLine(" INPMAN ")
                Strsql.AppendLine(") ")
                Strsql.AppendLine("SELECT ")
                Strsql.AppendLine(" D08.KAISYA_CD, ")
                ' Only the warehouse, the DENKU_CD and the sign of the quantity differ between the
                ' two passes.
                If intLoop = 0 Then
                    '出荷倉庫から出庫
                    Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.SOUKO_CD_Syukka) & "' AS SOUKO_CD, ")
                    Strsql.AppendLine(" '813' AS DENKU_CD, ")
                    ' In VB, * binds tighter than &, so HENK_SUR * -1 is worked out before
                    ' concatenation: HENK_SUR 3 gives the text (-3 * C06.SUR_FUGO *
                    ' C06.ZAIK_FUGO).
                    Strsql.AppendLine(" (" & PI_UriHenkyak.HENK_SUR * -1 & " * C06.SUR_FUGO * C06.ZAIK_FUGO) AS SUR, ")
                Else
                    '返却倉庫へ入庫
                    Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.SOUKO_CD) & "' AS SOUKO_CD, ")
                    Strsql.AppendLine(" '812' AS DENKU_CD, ")
                    ' With HENK_SUR 3, SUR_FUGO 1 and ZAIK_FUGO 1, pass 0 stores -3 and pass 1
                    ' stores 3, so the two rows cancel across warehouses.
                    Strsql.AppendLine(" (" & PI_UriHenkyak.HENK_SUR & " * C06.SUR_FUGO * C06.ZAIK_FUGO) AS SUR, ")
                End If
                ' HIN_SYU_BNR is written as 0 in both passes, even though M62 is joined below.
                Strsql.AppendLine(CStr(0) & " AS HIN_SYU_BNR, ")
                Strsql.AppendLine(" D08.HIN_CD, ")
                Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.HENK_YMD) & "' AS DEN_YMD, ")
                Strsql.AppendLine(" '" & SqlText(PI_UriHenkyak.HENK_YMD) & "' AS INOUT_YMD, ")
                Strsql.AppendLine(" '8' AS DEN_BNR_CD, ")
                ' Both passes use the same DEN_BNR_CD, DATA_NO and MEI_SEQ as the return rows, so
                ' Delete_R31_SOUKO_HIN_Henkyak also removes these; within one call the two rows
                ' differ in SOUKO_CD and DENKU_CD.
                Strsql.AppendLine(" " & PI_UriHenkyak.HENK_DATA_NO & " AS DATA_NO, ")
                Strsql.AppendLine(" D08.JMEI_SEQ AS MEI_SEQ, ")
                ' Matched by position, this value goes into KANRI_NO.
                Strsql.AppendLine(" ISNULL(D07.KIKAKU, '') AS KIKAKU, ")
                Strsql.AppendLine(" 0 AS ZEIOFF, ")
                Strsql.AppendLine(" " & PI_UriHenkyak.SYUKKA_DATA_NO & " AS SYUKKA_DATA_NO, ")
                Strsql.AppendLine(" 'DL18', ")
                Strsql.AppendLine(" '" & SqlText(gstrTanmatuName) & "', ")
                Strsql.AppendLine(" '" & SqlText(PI_MntYmd) & "' AS TRK_YMD, ")
                Strsql.AppendLine(" '" & SqlText(PI_MntYmd) & "' AS MNT_YMD, ")
                Strsql.AppendLine(" '" & SqlText(gstrInpMan) & "' AS INPMAN ")
                Strsql.AppendLine("FROM ")
                Strsql.AppendLine(" D08_JYU_SYUKKA AS D08 ")
                Strsql.AppendLine(" INNER JOIN C06_DENKU AS C06 ON ")
                ' In both passes the sign factors still come from the '810' row, not from '812' or
                ' '813'.
                Strsql.AppendLine("  (C06.DENKU_CD = '810' AND ")
                Strsql.AppendLine("   C06.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
                Strsql.AppendLine(" INNER JOIN M52_HIN AS M52 ON ")
                Strsql.AppendLine("  (D08.HIN_CD = M52.HIN_CD AND ")
                Strsql.AppendLine("   M52.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
                Strsql.AppendLine(" LEFT JOIN M62_HIN_SYU AS M62 ON ")
                Strsql.AppendLine("  (D08.HIN_SYU_CD = M62.HIN_SYU_CD AND ")
                Strsql.AppendLine("   M62.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
                Strsql.AppendLine(" LEFT JOIN D07_JYU_BD AS D07 ON ")
                Strsql.AppendLine("  (D07.JDATA_NO = D08.JDATA_NO AND ")
                Strsql.AppendLine("   D07.JMEI_SEQ = D08.JMEI_SEQ AND ")
                Strsql.AppendLine("   D07.GYO_SYU_FL =" & CStr(0) & " AND ")
                Strsql.AppendLine("   D07.KAISYA_CD = '" & SqlText(gstrKaiCd) & "') ")
                Strsql.AppendLine("WHERE ")
                ' The WHERE filters match Insert_R31_SOUKO_HIN_Henkyak, so the same shipment lines
                ' are selected in both passes.
                Strsql.AppendLine(" D08.SYUKKA_DATA_NO = " & PI_UriHenkyak.SYUKKA_DATA_NO & " AND ")
                Strsql.AppendLine(" RTRIM(D08.SOUKO_CD) <> '' AND ")
                Strsql.AppendLine(" RTRIM(D08.HIN_CD) <> '' AND ")
                Strsql.AppendLine(" C06.SUR_FUGO <> 0 AND ")
                Strsql.AppendLine(" C06.ZAIK_FUGO <> 0 AND ")
                Strsql.AppendLine(" M52.ZAIKO_YOUHI = " & CStr(1) & " AND ")
                Strsql.AppendLine(" D08.KAISYA_CD = '" & SqlText(PI_UriHenkyak.KAISYA_CD) & "' ")

                '----------------------------------------
                'データの追加処理
                '----------------------------------------
                RtnSts = m_Com01.RunSql(Strsql.ToString, 0)

                ' The message names the failing pass through intLoop.
                Select Case RtnSts
                    Case Com01Def.Com01Err.PrKeyErr
                        PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf &
                                    "(倉庫商品累計(" & If(intLoop = 0, "返却帳簿出庫", "返却帳簿入庫") & ")　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "])"
                        ' Exit Try in pass 1 leaves the rows from pass 0 in the table; this method
                        ' does not remove them.
                        Exit Try

                    Case Com01Def.Com01Err.LockErr
                        PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf &
                                    "(倉庫商品累計(" & If(intLoop = 0, "返却帳簿出庫", "返却帳簿入庫") & ")　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "])"
                        Exit Try

                    ' Status 0 leaves the Select with nothing to do, so the loop goes on to the
                    ' next pass.
                    Case 0

                    Case Else
                        PO_ErrMsg = "倉庫商品累計の追加に失敗しました。" & vbCrLf &
                                    "(倉庫商品累計(" & If(intLoop = 0, "返却帳簿出庫", "返却帳簿入庫") & ")　返却データNo[" & PI_UriHenkyak.HENK_DATA_NO & "]　返却日[" & PI_UriHenkyak.HENK_YMD & "])"
                        Exit Try

                End Select

            Next

            ' Reached only when both passes ran with status 0.
            RtnVal = 0

        Catch ex As Exception
            ' Frame 0 names this method in the message.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        Return RtnVal

    End Function

    ' 倉庫商品累計(販売分)の削除
    Public Function Delete_R31_SOUKO_HIN_Hanbai(ByVal PI_KaisyaCd As String,
                                                ByVal PI_DataNo As Integer,
                                                ByRef PO_ErrMsg As String) As Integer

        ' -255 unless the delete returns status 0.
        Dim RtnVal As Integer = -255
        Dim RtnSts As Com01Def.Com01Err
        Dim Strsql As New System.Text.StringBuilder

        Try

            PO_ErrMsg = ""

            'SQL文の編集
            Strsql.Length = 0
            ' Removes every sales row (DEN_BNR_CD '5') of the given sales data number, whatever
            ' its warehouse, product or DENKU_CD.
            Strsql.AppendLine("DELETE FROM R31_SOUKO_HIN ")
            Strsql.AppendLine("WHERE ")
            Strsql.AppendLine(" DEN_BNR_CD = '5' AND ")
            Strsql.AppendLine(" DATA_NO = " & PI_DataNo & " AND ")
            Strsql.AppendLine(" KAISYA_CD = '" & SqlText(PI_KaisyaCd) & "' ")

            ' If no row matches, the statement deletes nothing; what RunSql returns then decides
            ' the result.
            RtnSts = m_Com01.RunSql(Strsql.ToString, 0)

            ' A delete can't hit a primary-key collision, so only a lock gets its own message.
            Select Case RtnSts
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    PO_ErrMsg = PO_ErrMsg & vbCrLf & "(倉庫商品累計(販売分)　売上データNo[" & PI_DataNo & "])"
                    Exit Try

                Case 0
                    ' The only path that reports success.
                    RtnVal = 0

                Case Else
                    PO_ErrMsg = "倉庫商品累計の更新に失敗しました。"
                    PO_ErrMsg = PO_ErrMsg & vbCrLf & "(倉庫商品累計(販売分)　売上データNo[" & PI_DataNo & "])"
                    Exit Try

            End Select

        Catch ex As Exception
            ' Builds the message from the exception text and this method's name.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        Return RtnVal

    End Function

    ' 倉庫商品累計(レンタル分)の削除
    Public Function Delete_R31_SOUKO_HIN_Rental(ByVal PI_KaisyaCd As String,
                                                ByVal PI_SyukkaDataNo As Integer,
                                                ByRef PO_ErrMsg As String) As Integer

        ' -255 unless the delete returns status 0.
        Dim RtnVal As Integer = -255
        Dim RtnSts As Com01Def.Com01Err
        Dim Strsql As New System.Text.StringBuilder

        Try

            PO_ErrMsg = ""

            'SQL文の編集
            Strsql.Length = 0
            ' Rental rows are found by DENKU_CD 'B10' rather than by DEN_BNR_CD, and DATA_NO holds
            ' the shipment data number here.
            Strsql.AppendLine("DELETE FROM R31_SOUKO_HIN ")
            Strsql.AppendLine("WHERE ")
            Strsql.AppendLine(" DATA_NO = " & PI_SyukkaDataNo & " AND ")
            Strsql.AppendLine(" DENKU_CD = 'B10' AND ")
            Strsql.AppendLine(" KAISYA_CD = '" & SqlText(PI_KaisyaCd) & "' ")

            ' All rows with that shipment number, code and company are removed in one statement.
            RtnSts = m_Com01.RunSql(Strsql.ToString, 0)

            ' Locks get their own message; every other nonzero status gets the generic failure
            ' text.
            Select Case RtnSts
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    PO_ErrMsg = PO_ErrMsg & vbCrLf & "(倉庫商品累計(レンタル分)　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try

                Case 0
                    RtnVal = 0

                Case Else
                    PO_ErrMsg = "倉庫商品累計の更新に失敗しました。"
                    PO_ErrMsg = PO_ErrMsg & vbCrLf & "(倉庫商品累計(レンタル分)　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Try

            End Select

        Catch ex As Exception
            ' Frame 0 names this method in the message.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        Return RtnVal

    End Function

    ' 倉庫商品累計(返却分)の削除
    Public Function Delete_R31_SOUKO_HIN_Henkyak(ByVal PI_KaisyaCd As String,
                                                 ByVal PI_DataNo As Integer,
                                                 ByRef PO_ErrMsg As String) As Integer

        ' -255 unless the delete returns status 0.
        Dim RtnVal As Integer = -255
        Dim RtnSts As Com01Def.Com01Err
        Dim Strsql As New System.Text.StringBuilder

        Try

            PO_ErrMsg = ""

            'SQL文の編集
            Strsql.Length = 0
            ' Matches every DEN_BNR_CD '8' row of the return number, which covers both the rows
            ' from Insert_R31_SOUKO_HIN_Henkyak and both passes of Insert_R31_SOUKO_HIN_Chobo.
            Strsql.AppendLine("DELETE FROM R31_SOUKO_HIN ")
            Strsql.AppendLine("WHERE ")
            Strsql.AppendLine(" DATA_NO = " & PI_DataNo & " AND ")
            Strsql.AppendLine(" DEN_BNR_CD = '8' AND ")
            Strsql.AppendLine(" KAISYA_CD = '" & SqlText(PI_KaisyaCd) & "' ")

            ' Runs one statement, so all of the return's rows go together or none of them do.
            RtnSts = m_Com01.RunSql(Strsql.ToString, 0)

            Select Case RtnSts
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
                    PO_ErrMsg = PO_ErrMsg & vbCrLf & "(倉庫商品累計(返却分)　返却データNo[" & PI_DataNo & "])"
                    Exit Try

                Case 0
                    ' The only path that reports success.
                    RtnVal = 0

                Case Else
                    PO_ErrMsg = "倉庫商品累計の更新に失敗しました。"
                    PO_ErrMsg = PO_ErrMsg & vbCrLf & "(倉庫商品累計(返却分)　返却データNo[" & PI_DataNo & "])"
                    Exit Try

            End Select

        Catch ex As Exception
            ' Frame 0 names this method in the message.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        Return RtnVal

    End Function

#End Region

#Region "売上データ抽出"

    ' 回収予定データの追加
    Private Function Insert_R13_KAISYU_YOTEI(ByRef PI_Struct As typKaisyuYotei,
                                    ByVal PI_MntYmd As String,
                                    ByRef PO_ErrMsg As String) As Integer

        ' Private, so only code inside CLS_D11_Uri can add collection-schedule rows; returns 0 or
        ' -255 like the other methods.
        Dim RtnVal As Integer = -255
        Dim Strsql As New System.Text.StringBuilder
        ' Declared Long rather than as the enum; the Select still compares it with the enum
        ' members through widening.
        Dim RtnSts As Long

        Try

            PO_ErrMsg = ""

            '----------------------------------------
            'SQL文の編集
            '----------------------------------------
            Strsql.Length = 0
            ' A single VALUES row, so each call inserts exactly one schedule entry.
            Strsql.AppendLine("INSERT INTO R13_KAISYU_YOTEI (")
            Strsql.AppendLine(" KAISYA_CD, ")
            Strsql.AppendLine(" SEQSK_CD, ")
            Strsql.AppendLine(" DATA_NO, ")
            Strsql.AppendLine(" SIME_YMD, ")
            Strsql.AppendLine(" KAISYU_YMD, ")
            Strsql.AppendLine(" KAISYU_SYU_FL, ")
            Strsql.AppendLine(" KAISYU_KIN, ")
            Strsql.AppendLine(" SEIQ_ZAN, ")
            Strsql.AppendLine(" MNT_PG_ID, ")
            Strsql.AppendLine(" MNT_PC_NM, ")
            Strsql.AppendLine(" TRK_YMD, ")
            Strsql.AppendLine(" MNT_YMD, ")
            Strsql.AppendLine(" INPMAN ")
            Strsql.AppendLine(") VALUES (")
            Strsql.AppendLine(" '" & SqlText(PI_Struct.KAISYA_CD) & "', ")     '会社コード
            Strsql.AppendLine(" '" & SqlText(PI_Struct.SEQSK_CD) & "', ")      '請求先コード
            ' The numeric fields are placed in the SQL unquoted, in their default string form.
            Strsql.AppendLine(" " & PI_Struct.DATA_NO & ", ")         'データNo
            Strsql.AppendLine(" '" & SqlText(PI_Struct.SIME_YMD) & "', ")      '締日付
            Strsql.AppendLine(" '" & SqlText(PI_Struct.KAISYU_YMD) & "', ")    '回収予定日
            ' CInt turns the collection-type value into an integer literal, whatever its declared
            ' type.
            Strsql.AppendLine(" " & CInt(PI_Struct.KAISYU_SYU_FL) & ", ")   '回収種別区分
            Strsql.AppendLine(" " & PI_Struct.KAISYU_KIN & ", ")      '回収額
            Strsql.AppendLine(" " & PI_Struct.SEIQ_ZAN & ", ")        '請求残
            ' Same program ID and audit columns as the ledger inserts.
            Strsql.AppendLine(" 'DL18', ")
            Strsql.AppendLine(" '" & SqlText(gstrTanmatuName) & "', ")
            Strsql.AppendLine(" '" & SqlText(PI_MntYmd) & "', ")
            Strsql.AppendLine(" '" & SqlText(PI_MntYmd) & "', ")
            Strsql.AppendLine(" '" & SqlText(gstrInpMan) & "' ")
            Strsql.AppendLine(")")

            '----------------------------------------
            'データの追加処理
            '----------------------------------------
            RtnSts = m_Com01.RunSql(Strsql.ToString, 0)

            ' A duplicate key, a lock and any other nonzero status each produce a message with the
            ' billing target, data number and both dates.
            Select Case RtnSts
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf &
                                "(回収予定データ　請求先コード[" & PI_Struct.SEQSK_CD & "]　売上データNo[" & PI_Struct.DATA_NO & "]　請求締日[" &
                                                PI_Struct.SIME_YMD & "]　回収予定日[" & PI_Struct.KAISYU_YMD & "])"
                    Exit Try

                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf &
                                "(回収予定データ　請求先コード[" & PI_Struct.SEQSK_CD & "]　売上データNo[" & PI_Struct.DATA_NO & "]　請求締日[" &
                                                PI_Struct.SIME_YMD & "]　回収予定日[" & PI_Struct.KAISYU_YMD & "])"
                    Exit Try

                Case 0
                    ' The only path that sets the success value.
                    RtnVal = 0

                Case Else
                    PO_ErrMsg = "回収予定データの追加に失敗しました。" & vbCrLf &
                                "(回収予定データ　請求先コード[" & PI_Struct.SEQSK_CD & "]　売上データNo[" & PI_Struct.DATA_NO & "]　請求締日[" &
                                                PI_Struct.SIME_YMD & "]　回収予定日[" & PI_Struct.KAISYU_YMD & "])"
                    Exit Try

            End Select

        Catch ex As Exception
            ' Frame 0 names this method in the message.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        Return RtnVal

    End Function

    '回収予定データ(R13)の更新(削除)
    Public Function Delete_R13_KAISYU_YOTEI(ByVal PI_KaisyaCd As String,
                                            ByVal PI_SeqskCd As String,
                                            ByVal PI_SimeYmd As String,
                                            ByRef PO_ErrMsg As String) As Integer

        ' -255 unless the delete returns status 0.
        Dim RtnVal As Integer = -255

        Try
            ' Cleared so success returns an empty message.
            PO_ErrMsg = ""

            'SQL文の編集
            Dim StrSql As String = ""
            StrSql = StrSql & "DELETE FROM R13_KAISYU_YOTEI "
            StrSql = StrSql & "WHERE "
            ' There is no DATA_NO condition, so every schedule row of this billing target and
            ' closing date is removed, whichever sales data created it.
            StrSql = StrSql & " SEQSK_CD = '" & SqlText(PI_SeqskCd) & "' AND "
            ' The closing date goes through Com06.Com06_DDto99 before matching, while the error
            ' messages below show the raw PI_SimeYmd.
            StrSql = StrSql & " SIME_YMD = '" & SqlText(Com06.Com06_DDto99(PI_SimeYmd)) & "' AND "
            StrSql = StrSql & " KAISYA_CD = '" & SqlText(PI_KaisyaCd) & "' "

            Dim RtnSts As Long
            RtnSts = m_Com01.RunSql(StrSql, 0)

            ' Only a lock gets its own message; any other nonzero status is reported as a failed
            ' update.
            Select Case RtnSts
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf &
                                "(回収予定データ　請求先コード[" & PI_SeqskCd & "]　請求締日[" &
                                                PI_SimeYmd & "])"
                    Exit Try

                Case 0
                    ' The only path that reports success.
                    RtnVal = 0

                Case Else
                    PO_ErrMsg = "回収予定データの更新に失敗しました。" & vbCrLf &
                                "(回収予定データ　請求先コード[" & PI_SeqskCd & "]　請求締日[" &
                                                PI_SimeYmd & "])"
                    Exit Try

            End Select


        Catch ex As Exception
            ' Frame 0 names this method in the message.
            Dim st As New StackTrace(True)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        st.GetFrame(0).GetMethod.ReflectedType.ToString & vbCrLf &
                        st.GetFrame(0).GetMethod.Name

        End Try

        ' 0 on success, -255 otherwise.
        Return RtnVal

    End Function

#End Region

End Class
