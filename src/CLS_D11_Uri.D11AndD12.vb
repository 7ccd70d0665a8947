' Builds literal SQL text to update or delete one D11_URI_HD row and to insert one D12_URI_BD row,
' runs it through m_Com01.RunSql, and turns the returned Com01Err into a Japanese message in
' PO_ErrMsg. Each public method returns 0 only when the statement ran and its success checks
' passed; every other path leaves -255 and a message. Text values go through SqlText before being
' wrapped in quotes, while numeric and flag fields are concatenated directly. The header update
' recomputes TOTAL_KIN and LINE_CNT from the body collection Bd, so Bd must already hold the
' current edits when it is called.
Imports System.Text

Partial Public Class CLS_D11_Uri

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' literal, for example ab'c
    ''' becomes ab''c. Nothing becomes an empty string so that the Replace call cannot throw on a
    ''' missing value.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Overwrites every listed header column of the row matching DATA_NO and KAISYA_CD. TOTAL_KIN
    ''' and LINE_CNT come from the loop over PI_HdStruct.Bd, not from header fields. The struct is
    ''' read but not changed here.
    ''' </summary>
    Public Function Update_D11_URI_HD(ByRef PI_HdStruct As CLS_D11_Uri.gtypUriHd _
                                    , ByVal PI_MntYmd As String _
                                    , ByRef PO_ErrMsg As String) As Integer
        ' -255 is the failure result. It is replaced by 0 only after the Select Case lets
        ' execution reach the end of the Try block.
        Dim RT As Integer = -255

        Dim Com01Err As Com01Def.Com01Err
        Dim Sql As New StringBuilder

        Try
            PO_ErrMsg = ""
            Dim nchk As Integer

            Sql.Length = 0
            Sql.AppendLine("UPDATE D11_URI_HD SET ")
            Sql.AppendLine(" DEN_NO = " & PI_HdStruct.DEN_NO & ", ")
            Sql.AppendLine(" JDATA_NO = " & PI_HdStruct.JDATA_NO & ", ")
            ' Trims JYU_NO and left-pads it with spaces to 9 characters, for example "123 "
            ' becomes "      123". A value longer than 9 keeps its length. If JYU_NO is Nothing,
            ' Trim throws, and the Catch block reports the error with -255.
            Sql.AppendLine(" JYU_NO = '" & SqlText(PI_HdStruct.JYU_NO.Trim.PadLeft(9)) & "', ")
            Sql.AppendLine(" JMEI_SEQ = " & PI_HdStruct.JMEI_SEQ & ", ")
            Sql.AppendLine(" SYUKKA_DATA_NO = " & PI_HdStruct.SYUKKA_DATA_NO & ", ")
            Sql.AppendLine(" SETL_YMD = '" & SqlText(PI_HdStruct.SETL_YMD) & "', ")
            Sql.AppendLine(" MON_SIMYMD = '" & SqlText(PI_HdStruct.MON_SIMYMD) & "', ")
            Sql.AppendLine(" DEN_YMD = '" & SqlText(PI_HdStruct.DEN_YMD) & "', ")
            Sql.AppendLine(" SIME_YMD = '" & SqlText(PI_HdStruct.SIME_YMD) & "', ")
            Sql.AppendLine(" KEIJO_FL = " & PI_HdStruct.KEIJO_FL & ", ")
            Sql.AppendLine(" SEQSK_CD = '" & SqlText(PI_HdStruct.SEQSK_CD) & "', ")
            Sql.AppendLine(" TOKSK_CD = '" & SqlText(PI_HdStruct.TOKSK_CD) & "', ")
            Sql.AppendLine(" TOKSK_NM1 = '" & SqlText(PI_HdStruct.TOKSK_NM1) & "', ")
            Sql.AppendLine(" TOKSK_NM2 = '" & SqlText(PI_HdStruct.TOKSK_NM2) & "', ")
            Sql.AppendLine(" GENBA_CD = '" & SqlText(PI_HdStruct.GENBA_CD) & "', ")
            Sql.AppendLine(" GENBA_NM1 = '" & SqlText(PI_HdStruct.GENBA_NM1) & "', ")
            Sql.AppendLine(" GENBA_NM2 = '" & SqlText(PI_HdStruct.GENBA_NM2) & "', ")
            Sql.AppendLine(" TELNO = '" & SqlText(PI_HdStruct.TELNO) & "', ")
            Sql.AppendLine(" GOTANTOU = '" & SqlText(PI_HdStruct.GOTANTOU) & "', ")
            Sql.AppendLine(" GENKAKE_FL = " & PI_HdStruct.GENKAKE_FL & ", ")
            Sql.AppendLine(" SIME_TYPE = " & PI_HdStruct.SIME_TYPE & ", ")
            Sql.AppendLine(" TAX_PROC_FL = " & PI_HdStruct.TAX_PROC_FL & ", ")
            Sql.AppendLine(" START_YMD = '" & SqlText(PI_HdStruct.START_YMD) & "', ")
            Sql.AppendLine(" HAIT_YMD = '" & SqlText(PI_HdStruct.HAIT_YMD) & "', ")
            Sql.AppendLine(" HAIT_TIME = '" & SqlText(PI_HdStruct.HAIT_TIME) & "', ")
            Sql.AppendLine(" HENK_YMD = '" & SqlText(PI_HdStruct.HENK_YMD) & "', ")
            Sql.AppendLine(" HENK_DATA_NO = " & PI_HdStruct.HENK_DATA_NO & ",")
            Sql.AppendLine(" KEIZOKU_FL = " & PI_HdStruct.KEIZOKU_FL & ", ")
            Sql.AppendLine(" RENTAL_FL = " & PI_HdStruct.RENTAL_FL & ", ")
            Sql.AppendLine(" TOKSK_TNO = '" & SqlText(PI_HdStruct.TOKSK_TNO) & "', ")
            Sql.AppendLine(" TAN_CD = '" & SqlText(PI_HdStruct.TAN_CD) & "', ")
            Sql.AppendLine(" BUKA_CD = '" & SqlText(PI_HdStruct.BUKA_CD) & "', ")
            Sql.AppendLine(" JIGYOU_CD = '" & SqlText(PI_HdStruct.JIGYOU_CD) & "', ")
            Sql.AppendLine(" KENMEI = '" & SqlText(PI_HdStruct.KENMEI) & "', ")
            Sql.AppendLine(" TEKI_CD = '" & SqlText(PI_HdStruct.TEKI_CD) & "', ")
            Sql.AppendLine(" TEKI_NM = '" & SqlText(PI_HdStruct.TEKI_NM) & "', ")
            Sql.AppendLine(" MEMO = '" & SqlText(PI_HdStruct.MEMO) & "', ")
            Sql.AppendLine(" CHECK_FL = " & PI_HdStruct.CHECK_FL & ", ")
            Sql.AppendLine(" DEN_FL = " & PI_HdStruct.DEN_FL & ", ")
            Sql.AppendLine(" OKURI_FL = " & PI_HdStruct.OKURI_FL & ", ")
            Sql.AppendLine(" RABEL_FL = " & PI_HdStruct.RABEL_FL & ", ")
            Sql.AppendLine(" TOKSK_KESSAN_FL = " & PI_HdStruct.TOKSK_KESSAN_FL & ", ")
            Sql.AppendLine(" KESSAN_SETL_YMD = '" & SqlText(PI_HdStruct.KESSAN_SETL_YMD) & "', ")
            Sql.AppendLine(" TENSO_FL = " & PI_HdStruct.TENSO_FL & ", ")
            Sql.AppendLine(" SEIQ_FL = " & PI_HdStruct.SEIQ_FL & ", ")
            Sql.AppendLine(" IMPORT_FL = " & PI_HdStruct.IMPORT_FL & ", ")


            '明細合計種数
            nchk = 0
            '明細合計金額
            Dim dblTotalKIN As Decimal = 0
            ' A body row adds to the total and the count only if its KousinSiji is not Del and its
            ' DelChk is off. Rows marked for deletion in either way leave both TOTAL_KIN and
            ' LINE_CNT unchanged.
            For i As Integer = 0 To PI_HdStruct.Bd.Count - 1
                If PI_HdStruct.Bd(i).KousinSiji <> enmKouSiji.Del Then
                    If Not PI_HdStruct.Bd(i).DelChk Then
                        '税抜・一括税・基本ロケフル・防疫ロケフル
                        dblTotalKIN = dblTotalKIN + (PI_HdStruct.Bd(i).ZEIOFF + PI_HdStruct.Bd(i).IKKATUZEI + PI_HdStruct.Bd(i).KihonLine.ZEIOFF + PI_HdStruct.Bd(i).KihonLine.IKKATUZEI + PI_HdStruct.Bd(i).HosyoLine.ZEIOFF + PI_HdStruct.Bd(i).HosyoLine.IKKATUZEI)
                    End If
                    '抹消フラグがONじゃないものを数える
                    If Not PI_HdStruct.Bd(i).DelChk Then
                        ' A row with DENKU_CD "991" is always counted. Any other row is counted
                        ' only when its LINE_NO is below gunyTAX_LAST_LINE_NO. Example: kept rows
                        ' at LINE_NO 1 and 2, plus a non-991 row at or above that limit, give
                        ' LINE_CNT 2.
                        If PI_HdStruct.Bd(i).DENKU_CD = "991" Then
                            nchk = nchk + 1
                        ElseIf PI_HdStruct.Bd(i).LINE_NO < gunyTAX_LAST_LINE_NO Then
                            nchk = nchk + 1
                        End If
                    End If
                End If
            Next
            ' The Decimal sum is concatenated as text. Whatever TOTAL_KIN the header previously
            ' held is replaced by the recomputed value.
            Sql.AppendLine(" TOTAL_KIN = " & dblTotalKIN & ", ")
            Sql.AppendLine(" LINE_CNT = " & nchk & ", ")

            ' The program id is the fixed text 'DL18'. The terminal name comes from the shared
            ' gstrTanmatuName rather than from the struct.
            Sql.AppendLine(" MNT_PG_ID = 'DL18', ")
            Sql.AppendLine(" MNT_PC_NM = '" & SqlText(gstrTanmatuName) & "', ")
            Sql.AppendLine(" MNT_YMD = '" & SqlText(PI_MntYmd) & "', ")

            ' CHG_YMD receives the same PI_MntYmd as MNT_YMD.
            Sql.AppendLine(" CHG_YMD = '" & SqlText(PI_MntYmd) & "', ")
            Sql.AppendLine(" INPMAN = '" & SqlText(PI_HdStruct.INPMAN) & "', ")

            ' CNTER is incremented from its stored value inside the statement, so each successful
            ' update adds exactly one. The WHERE clause does not compare it.
            Sql.AppendLine(" CNTER = (CNTER + 1) ")

            Sql.AppendLine("WHERE ")
            ' The row is addressed by DATA_NO together with KAISYA_CD. Every other column in the
            ' SET list is overwritten for the matching row.
            Sql.AppendLine(" DATA_NO = " & PI_HdStruct.DATA_NO & " AND ")
            Sql.AppendLine(" KAISYA_CD = '" & SqlText(PI_HdStruct.KAISYA_CD) & "' ")



            Dim nRecordCount As Integer
            ' RunSql returns a status code and fills nRecordCount with the number of affected
            ' rows. The count is needed below to detect a missing row.
            Com01Err = m_Com01.RunSql(Sql.ToString, nRecordCount)
            Select Case Com01Err
                ' A lock error means the row is busy elsewhere. Exit Try skips RT = 0, so the
                ' caller gets -255 with this message.
                Case Com01Def.Com01Err.LockErr : PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
                                                             "(売上データヘッダ　データNo[" & PI_HdStruct.DATA_NO & "])"                 '他で処理中
                    Exit Try
                Case Com01Def.Com01Err.Success
                    ' A statement that succeeds but matches no row is still reported as a failure.
                    ' This tells the caller that the DATA_NO and KAISYA_CD pair was not found.
                    If nRecordCount = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" & vbCrLf & _
                                    "(売上データヘッダ　データNo[" & PI_HdStruct.DATA_NO & "])"
                        Exit Try
                    End If
                ' Any status other than LockErr or Success ends up here with a generic
                ' update-failure message.
                Case Else : PO_ErrMsg = "売上データヘッダの更新に失敗しました。" & vbCrLf & _
                                        "(売上データヘッダ　データNo[" & PI_HdStruct.DATA_NO & "])"        '通常終了以外
                    Exit Try
            End Select


            RT = 0
        Catch ex As Exception
            ' Frame 0 of a StackTrace created here is this method. The message therefore ends with
            ' the declaring type and the method name after the exception text.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        End Try

        Return RT

    End Function


    ''' <summary>
    ''' Deletes the header row for one DATA_NO and KAISYA_CD pair. No affected-row count is checked,
    ''' so deleting a row that does not exist still returns 0. Body rows in D12_URI_BD are not
    ''' touched by this statement.
    ''' </summary>
    Public Function Delete_D11_URI_HD(ByVal PI_KaisyaCd As String _
                                   , ByVal PI_DataNo As Integer _
                                   , ByRef PO_ErrMsg As String) As Integer
        Dim RT As Integer = -255

        Dim Com01Err As Com01Def.Com01Err
        Dim Sql As String

        Try
            PO_ErrMsg = ""

            Sql = ""
            Sql = Sql & "DELETE FROM D11_URI_HD "
            Sql = Sql & "WHERE "
            Sql = Sql & " DATA_NO = " & PI_DataNo & " AND "
            Sql = Sql & " KAISYA_CD = '" & SqlText(PI_KaisyaCd) & "' "

            ' The count argument is a literal 0 here. The number of deleted rows is never read in
            ' this method.
            Com01Err = m_Com01.RunSql(Sql, 0)
            Select Case Com01Err
                ' This uses the same lock message as the update method. Exit Try keeps RT at -255.
                Case Com01Def.Com01Err.LockErr : PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
                                                             "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                    Exit Try
                Case Com01Def.Com01Err.Success
                ' Every non-success code except LockErr gets the generic failure text.
                Case Else
                    PO_ErrMsg = "売上データヘッダの更新に失敗しました。" & vbCrLf & _
                                "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                    Exit Try
            End Select

            RT = 0
        Catch ex As Exception
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        End Try

        Return RT

    End Function

    ''' <summary>
    ''' Inserts one body row into D12_URI_BD with GYO_SYU_FL fixed at 0 and CNTER starting at 0. The
    ''' audit dates TRK_YMD, MNT_YMD and CHG_YMD all receive PI_MntYmd. PI_BdStruct is passed ByRef
    ''' but is only read.
    ''' </summary>
    Public Function Insert_D12_URI_BD_NrmLine(ByVal PI_KaisyaCd As String _
                                        , ByVal PI_DataNo As Integer _
                                        , ByRef PI_BdStruct As CLS_D11_Uri.gtypUriBd _
                                        , ByVal PI_MntYmd As String _
                                        , ByRef PO_ErrMsg As String) As Integer
        Dim RT As Integer = -255

        Dim Com01Err As Com01Def.Com01Err
        Dim Sql As New StringBuilder

        Try
            PO_ErrMsg = ""

            Sql.Length = 0
            ' The column list and the VALUES list each have 53 entries and are matched purely by
            ' position. Adding, removing or reordering a column must be done in both lists at the
            ' same position.
            Sql.AppendLine("INSERT INTO D12_URI_BD (")
            Sql.AppendLine(" KAISYA_CD, ")                                          ''0
            Sql.AppendLine(" DATA_NO, ")                                            ''1
            Sql.AppendLine(" MEI_SEQ, ")                                            ''2
            Sql.AppendLine(" LINE_NO, ")                                            ''3
            Sql.AppendLine(" GYO_SYU_FL, ")                                         ''4
            Sql.AppendLine(" DENKU_CD, ")                                           ''5
            Sql.AppendLine(" JDATA_NO, ")                                           ''4
            Sql.AppendLine(" JYU_NO, ")                                              '5
            Sql.AppendLine(" JMEI_SEQ, ")                                            '6
            Sql.AppendLine(" SYUKKA_DATA_NO, ")                                      '7
            Sql.AppendLine(" HENK_YMD, ")                                            '7
            Sql.AppendLine(" HENK_DATA_NO, ")                                        '7
            Sql.AppendLine(" KEIZOKU_FL, ")                                         ''6
            Sql.AppendLine(" RENTAL_FL, ")                                          ''7
            Sql.AppendLine(" RENT_MEIS_TYPE, ")                                     ''8
            Sql.AppendLine(" TUKITANKA_KOTEI_FL, ")                                 ''9
            Sql.AppendLine(" SOUKO_CD, ")                                           ''10
            Sql.AppendLine(" HIN_CD, ")                                             ''11
            Sql.AppendLine(" HIN_NM1, ")                                            ''12
            Sql.AppendLine(" KIKAKU, ")                                             ''13
            Sql.AppendLine(" HIN_SYU_CD, ")                                         ''14
            Sql.AppendLine(" KAZEI_CD, ")                                           ''15
            Sql.AppendLine(" ZEIRIT, ")                                             ''16
            Sql.AppendLine(" SUR, ")                                                ''17
            Sql.AppendLine(" TANI_NM, ")                                            ''18
            Sql.AppendLine(" TUKISU, ")                                             ''19
            Sql.AppendLine(" NISSU, ")                                              ''20
            Sql.AppendLine(" OFF_YMD, ")
            Sql.AppendLine(" NISSU_HOSYO_NASI, ")                                   ''20
            Sql.AppendLine(" TANKA, ")                                              ''21
            Sql.AppendLine(" KIN, ")                                                ''22
            Sql.AppendLine(" ZEIOFF, ")                                             ''23
            Sql.AppendLine(" ZEI, ")                                                ''24
            Sql.AppendLine(" IKKATUZEI, ")                                          ''25
            Sql.AppendLine(" GENTANKA, ")                                           ''26
            Sql.AppendLine(" GENKA, ")                                              ''27
            Sql.AppendLine(" GEN_ZEIOFF, ")                                         ''28
            Sql.AppendLine(" GEN_ZEI, ")                                    ''29
            Sql.AppendLine(" HAIT_KBN, ")
            Sql.AppendLine(" KIKAN_FROM, ")                                         ''30
            Sql.AppendLine(" KIKAN_TO, ")                                           ''31
            Sql.AppendLine(" BIKOU, ")                                              ''32
            Sql.AppendLine(" SIRSK_CD, ")                                           ''33
            Sql.AppendLine(" SIR_DATA_NO, ")                                        ''34
            Sql.AppendLine(" SET_OYAKO_FL, ")                                       ''35
            Sql.AppendLine(" CHECK_MK, ")
            Sql.AppendLine(" MNT_PG_ID, ")
            Sql.AppendLine(" MNT_PC_NM, ")
            Sql.AppendLine(" TRK_YMD, ")                                            ''33
            Sql.AppendLine(" MNT_YMD, ")                                            ''33
            Sql.AppendLine(" CHG_YMD, ")                                            ''33
            Sql.AppendLine(" INPMAN, ")

            Sql.AppendLine(" CNTER ")                                               ''36

            Sql.AppendLine(") VALUES (")
            Sql.AppendLine(" '" & SqlText(PI_KaisyaCd) & "', ")                              ''0
            Sql.AppendLine(" " & PI_DataNo & ", ")                                 ''1
            Sql.AppendLine(" " & PI_BdStruct.MEI_SEQ & ", ")                        ''2
            Sql.AppendLine(" " & PI_BdStruct.LINE_NO & ", ")                        ''3
            ' This is the literal 0 for GYO_SYU_FL. The error messages below report the same
            ' constant as the row-type flag.
            Sql.AppendLine(" " & 0 & ", ")                                          ''4
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.DENKU_CD) & "', ")                              ''5
            Sql.AppendLine(" " & PI_BdStruct.JDATA_NO & ", ")                        ''6
            ' JYU_NO gets the same trim and 9-character left padding as in the header update, so
            ' body and header values compare equal.
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.JYU_NO.Trim.PadLeft(9)) & "', ")                            ''7
            Sql.AppendLine(" " & PI_BdStruct.JMEI_SEQ & ", ")                            ''8
            Sql.AppendLine(" " & PI_BdStruct.SYUKKA_DATA_NO & ", ")                      ''9
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.HENK_YMD) & "', ")                      ''10
            Sql.AppendLine(" " & PI_BdStruct.HENK_DATA_NO & ", ")                      ''11
            Sql.AppendLine(" " & PI_BdStruct.KEIZOKU_FL & ", ")                     ''6
            Sql.AppendLine(" " & PI_BdStruct.RENTAL_FL & ", ")                      ''7
            Sql.AppendLine(" " & PI_BdStruct.RENT_MEIS_TYPE & ", ")                 ''8
            Sql.AppendLine(" " & PI_BdStruct.TUKITANKA_KOTEI_FL & ", ")             ''9
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.SOUKO_CD) & "', ")                     ''10
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.HIN_CD) & "', ")                       ''11
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.HIN_NM1) & "', ")                      ''12
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.KIKAKU) & "', ")                       ''13
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.HIN_SYU_CD) & "', ")                   ''14
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.KAZEI_CD) & "', ")                     ''15
            Sql.AppendLine(" " & PI_BdStruct.ZEIRIT & ", ")                         ''16
            Sql.AppendLine(" " & PI_BdStruct.SUR & ", ")                            ''17
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.TANI_NM) & "', ")                      ''18
            Sql.AppendLine(" " & PI_BdStruct.TUKISU & ", ")                         ''19
            Sql.AppendLine(" " & PI_BdStruct.NISSU & ", ")                          ''20
            ' OFF_YMD is quoted as text, unlike NISSU_HOSYO_NASI, which follows it and is numeric.
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.OFF_YMD) & "', ")
            Sql.AppendLine(" " & PI_BdStruct.NISSU_HOSYO_NASI & ", ")               ''20
            Sql.AppendLine(" " & PI_BdStruct.TANKA & ", ")                          ''21
            Sql.AppendLine(" " & PI_BdStruct.KIN & ", ")                            ''22
            Sql.AppendLine(" " & PI_BdStruct.ZEIOFF & ", ")                         ''23
            Sql.AppendLine(" " & PI_BdStruct.ZEI & ", ")                            ''24
            Sql.AppendLine(" " & PI_BdStruct.IKKATUZEI & ", ")                      ''25
            Sql.AppendLine(" " & PI_BdStruct.GENTANKA & ", ")                       ''26
            Sql.AppendLine(" " & PI_BdStruct.GENKA & ", ")                          ''27
            Sql.AppendLine(" " & PI_BdStruct.GEN_ZEIOFF & ", ")                     ''28
            Sql.AppendLine(" " & PI_BdStruct.GEN_ZEI & ", ")                 ''29
            ' HAIT_KBN is written as quoted text, which differs from the numeric flags around it.
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.HAIT_KBN) & "', ")
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.KIKAN_FROM) & "', ")                   ''30
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.KIKAN_TO) & "', ")                     ''31
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.BIKOU) & "', ")                        ''32
            Sql.AppendLine(" '" & SqlText(PI_BdStruct.SIRSK_CD) & "', ")                     ''33
            Sql.AppendLine(" " & PI_BdStruct.SIR_DATA_NO & ", ")                    ''34
            Sql.AppendLine(" " & PI_BdStruct.SET_OYAKO_FL & ", ")                   ''35
            Sql.AppendLine(" " & PI_BdStruct.CHECK_MK & ", ")
            ' These five values fill MNT_PG_ID, MNT_PC_NM, TRK_YMD, MNT_YMD and CHG_YMD in that
            ' order. The PI_MntYmd date appears three times because all three date columns take
            ' it.
            Sql.AppendLine(" " & "'DL18', ")
            Sql.AppendLine(" " & "'" & SqlText(gstrTanmatuName) & "', ")
            Sql.AppendLine(" " & "'" & SqlText(PI_MntYmd) & "', ")
            Sql.AppendLine(" " & "'" & SqlText(PI_MntYmd) & "', ")
            Sql.AppendLine(" " & "'" & SqlText(PI_MntYmd) & "', ")
            Sql.AppendLine(" " & "'" & SqlText(PI_BdStruct.INPMAN) & "', ")
            ' CNTER starts at 0 on insert. The header update increments its own counter with CNTER
            ' + 1.
            Sql.AppendLine(" " & 0 & " ")                                 ''36
            Sql.AppendLine(") ")

            Dim nRecordCount As Integer
            Com01Err = m_Com01.RunSql(Sql.ToString, nRecordCount)
            Select Case Com01Err
                ' A primary-key error is reported with DATA_NO, MEI_SEQ and the fixed flag 0 so
                ' the conflicting line can be identified. Exit Try leaves RT at -255.
                Case Com01Def.Com01Err.PrKeyErr : PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf & _
                                                              "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & 0 & "])"            '主キーエラー
                    Exit Try
                ' A lock error during the insert gets its own message, and the result stays -255.
                Case Com01Def.Com01Err.LockErr : PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf & _
                                                             "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & 0 & "])"            '他で処理中
                    Exit Try
                ' On Success the affected-row count is not checked. The method returns 0 whenever
                ' RunSql reports Success.
                Case Com01Def.Com01Err.Success
                Case Else : PO_ErrMsg = "売上データボディの追加に失敗しました。" & vbCrLf & _
                                        "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & 0 & "])"        '通常終了以外
                    Exit Try
            End Select

            ' This line is reached only through the Success branch. Every error branch leaves
            ' through Exit Try before it.
            RT = 0
        Catch ex As Exception
            ' As in the other methods, the message combines the exception text with this method's
            ' type and name, and the result stays -255.
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name
        End Try

        Return RT

    End Function


End Class
