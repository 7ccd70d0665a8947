' Builds SQL text and runs it through m_Com01.RunSql for three row operations: updating one
' D08_JYU_SYUKKA row from a gtypJyuSyukka record, deleting D08_JYU_SYUKKA rows by shipment data
' number and company code, and inserting one D11_URI_HD header row from a gtypUriHd record. Each
' method starts its result at -255 and sets 0 only when the statement succeeds, so callers should
' test the return value and read PO_ErrMsg for the reason. String values become quoted SQL
' literals with single quotes doubled, and numeric members are concatenated as they convert to
' text. The insert also scans the header's Bd detail list to work out its total amount and line
' count, so Bd must be filled before the call.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Text
Imports LornefenFK

Partial Public Class CLS_D11_Uri

    ''' <summary>
    ''' 更新(受注出荷履歴テーブル)
    ''' </summary>
    Public Function Update_D08_JYU_SYUKKA(
        ByVal PI_JyuSyukka As CLS_D11_Uri.gtypJyuSyukka,
        ByVal PI_MntYmd As String,
        ByRef PO_ErrMsg As String) As Integer

        ' -255 is the result on every failure path, including the Catch below. Only the line after
        ' the Select sets 0.
        Update_D08_JYU_SYUKKA = -255
        Update_D08_JYU_SYUKKA_ST:
        Dim WW_Sql As New System.Text.StringBuilder

        Try
            ' Cleared first so that a successful call hands back an empty message, whatever the
            ' caller passed in.
            PO_ErrMsg = ""
            WW_Sql.Length = 0
            WW_Sql.AppendLine("UPDATE D08_JYU_SYUKKA ")
            WW_Sql.AppendLine("SET ")
            ' Numeric members go in unquoted, using their default string conversion. The record
            ' must hold valid numbers, because nothing here checks them.
            WW_Sql.AppendLine(" URI_DATA_NO = " & PI_JyuSyukka.URI_DATA_NO & ", ")
            WW_Sql.AppendLine(" MEI_SEQ = " & PI_JyuSyukka.MEI_SEQ & ", ")
            WW_Sql.AppendLine(" URI_SUR = " & PI_JyuSyukka.URI_SUR & ", ")
            WW_Sql.AppendLine(" URI_KIN = " & PI_JyuSyukka.URI_KIN & ", ")
            ' Replace doubles each single quote so the value stays inside its literal. For example
            ' A'B is written as 'A''B'.
            WW_Sql.AppendLine(" START_YMD = '" & Replace(PI_JyuSyukka.START_YMD, "'", "''") & "', ")
            WW_Sql.AppendLine(" HAIT_YMD = '" & Replace(PI_JyuSyukka.HAIT_YMD, "'", "''") & "', ")
            WW_Sql.AppendLine(" TOKSK_CD = '" & Replace(PI_JyuSyukka.TOKSK_CD, "'", "''") & "', ")
            WW_Sql.AppendLine(" GENBA_CD = '" & Replace(PI_JyuSyukka.GENBA_CD, "'", "''") & "', ")
            WW_Sql.AppendLine(" DENKU_CD = '" & Replace(PI_JyuSyukka.DENKU_CD, "'", "''") & "', ")
            WW_Sql.AppendLine(" SOUKO_CD = '" & Replace(PI_JyuSyukka.SOUKO_CD, "'", "''") & "', ")
            WW_Sql.AppendLine(" HIN_CD = '" & Replace(PI_JyuSyukka.HIN_CD, "'", "''") & "', ")
            WW_Sql.AppendLine(" HIN_NM1 = '" & Replace(PI_JyuSyukka.HIN_NM1, "'", "''") & "', ")
            WW_Sql.AppendLine(" KIKAKU = '" & Replace(PI_JyuSyukka.KIKAKU, "'", "''") & "', ")
            WW_Sql.AppendLine(" HIN_SYU_CD = '" & Replace(PI_JyuSyukka.HIN_SYU_CD, "'", "''") & "', ")
            WW_Sql.AppendLine(" TANKA = " & PI_JyuSyukka.TANKA & ", ")
            WW_Sql.AppendLine(" GENTANKA = " & PI_JyuSyukka.GENTANKA & ", ")
            WW_Sql.AppendLine(" SOKUDEN_MARK = " & PI_JyuSyukka.SOKUDEN_MARK & ", ")
            WW_Sql.AppendLine(" DEN_FL = " & PI_JyuSyukka.DEN_FL & ", ") '2020/08/11
            ' MNT_YMD and CHG_YMD both take PI_MntYmd, so after an update the two columns hold the
            ' same value.
            WW_Sql.AppendLine(" MNT_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            WW_Sql.AppendLine(" CHG_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            ' INPMAN comes from the global gstrInpMan, not from the record. The insert below takes
            ' it from the record instead.
            WW_Sql.AppendLine(" INPMAN = '" & Replace(gstrInpMan, "'", "''") & "', ")
            ' The counter is incremented by the database from its stored value. Each successful
            ' update therefore adds one, whatever CNTER the caller's record holds.
            WW_Sql.AppendLine(" CNTER = CNTER + 1 ")
            WW_Sql.AppendLine("WHERE ")
            ' The row is located only by SYUKKA_DATA_NO and KAISYA_CD. JDATA_NO and JMEI_SEQ
            ' appear only in the error messages.
            WW_Sql.AppendLine(" SYUKKA_DATA_NO = " & PI_JyuSyukka.SYUKKA_DATA_NO & " AND ")
            WW_Sql.AppendLine(" KAISYA_CD = '" & Replace(PI_JyuSyukka.KAISYA_CD, "'", "''") & "' ")

            Dim WW_Ret As Integer
            ' RunSql returns a Com01Err code and fills WW_Ret by reference. The branch below
            ' treats a WW_Ret of 0 as no row matched.
            Select Case m_Com01.RunSql(WW_Sql.ToString, WW_Ret)
                Case Com01Def.Com01Err.OK_Renamed
                    ' An update that matched no row counts as a failure. The function exits with
                    ' -255 and a "no data to update" message naming the shipment, order number and
                    ' order line.
                    If WW_Ret = 0 Then
                        PO_ErrMsg = "更新データがありませんでした。" & vbNewLine &
                                    "(受注出荷履歴　出荷データNo[" & PI_JyuSyukka.SYUKKA_DATA_NO & "]　受注データNo[" & PI_JyuSyukka.JDATA_NO & "]　受注明細SEQ[" & PI_JyuSyukka.JMEI_SEQ & "])"
                        Exit Function
                    End If

                ' LockErr means another process holds the data. The caller receives -255 and a
                ' "being processed elsewhere" message.
                Case Com01Def.Com01Err.LockErr
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine &
                                "(受注出荷履歴　出荷データNo[" & PI_JyuSyukka.SYUKKA_DATA_NO & "]　受注データNo[" & PI_JyuSyukka.JDATA_NO & "]　受注明細SEQ[" & PI_JyuSyukka.JMEI_SEQ & "])"
                    Exit Function
                ' Any other RunSql code ends in a general update-failed message with the same
                ' identifying numbers.
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" & vbNewLine &
                                "(受注出荷履歴　出荷データNo[" & PI_JyuSyukka.SYUKKA_DATA_NO & "]　受注データNo[" & PI_JyuSyukka.JDATA_NO & "]　受注明細SEQ[" & PI_JyuSyukka.JMEI_SEQ & "])"
                    Exit Function
            End Select

            Update_D08_JYU_SYUKKA = 0

            Exit Function

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is this method. The message therefore combines the
            ' exception text with the declaring type name and the method name.
            Dim WW_ST As StackFrame
            WW_ST = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & WW_ST.GetMethod.ReflectedType.ToString & vbNewLine & WW_ST.GetMethod.Name
        End Try

    End Function

    ''' <summary>
    ''' 削除(受注出荷履歴テーブル) 対象：出荷データNo 
    ''' </summary>
    Public Function Delete_D08_JYU_SYUKKA_by_SyukkaDataNo(ByVal PI_KaisyaCd As String,
                                                         ByVal PI_SyukkaDataNo As Integer,
                                                         ByRef PO_ErrMsg As String) As Integer

        ' -255 unless the DELETE statement completes with an OK code.
        Delete_D08_JYU_SYUKKA_by_SyukkaDataNo = -255

        Dim WW_Sql As New System.Text.StringBuilder

        Try

            PO_ErrMsg = ""
            WW_Sql.Length = 0
            WW_Sql.AppendLine("DELETE FROM D08_JYU_SYUKKA ")
            WW_Sql.AppendLine("WHERE ")
            ' Every row matching this shipment number and company code is removed, not just one
            ' row.
            WW_Sql.AppendLine(" SYUKKA_DATA_NO = " & PI_SyukkaDataNo & " AND ")
            WW_Sql.AppendLine(" KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            Dim WW_Ret As Integer
            Select Case m_Com01.RunSql(WW_Sql.ToString, WW_Ret)
                ' Unlike the update, the OK case does not check WW_Ret. Deleting zero rows still
                ' returns 0.
                Case Com01Def.Com01Err.OK_Renamed
                Case Com01Def.Com01Err.LockErr
                    ' The delete messages identify only the shipment data number, because that is
                    ' all this method receives.
                    PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbNewLine &
                                "(受注出荷履歴　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Function
                Case Else
                    PO_ErrMsg = "受注出荷履歴の更新に失敗しました。" & vbNewLine &
                                "(受注出荷履歴　出荷データNo[" & PI_SyukkaDataNo & "])"
                    Exit Function
            End Select

            ' Reached only from the OK branch. Every other branch has already exited.
            Delete_D08_JYU_SYUKKA_by_SyukkaDataNo = 0

            Exit Function

        Catch ex As Exception
            Dim WW_ST As StackFrame
            WW_ST = New StackTrace().GetFrame(0)
            ' Same error reporting as the update: the exception text, then this class and method
            ' name from stack frame 0.
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & WW_ST.GetMethod.ReflectedType.ToString & vbNewLine & WW_ST.GetMethod.Name
        End Try

    End Function

    ''' <summary>
    ''' 追加(売上データヘッダテーブル)
    ''' </summary>
    Public Function Insert_D11_URI_HD(ByRef PI_HdStruct As CLS_D11_Uri.gtypUriHd,
        ByVal PI_MntYmd As String,
        ByRef PO_ErrMsg As String) As Integer
        ' Stays -255 on a duplicate key, a lock, any other RunSql failure or an exception.
        ' PI_HdStruct is passed ByRef but is only read here.
        Insert_D11_URI_HD = -255

        Dim WW_Sql As New System.Text.StringBuilder


        Try

            PO_ErrMsg = ""
            WW_Sql.Length = 0
            ' Columns are tagged 00–57, and the value lines below carry matching tags. Both lists
            ' must stay in the same order when a column is added or removed.
            WW_Sql.AppendLine("INSERT INTO D11_URI_HD ( ")
            WW_Sql.AppendLine(" KAISYA_CD, ") '00
            WW_Sql.AppendLine(" DATA_NO, ") '01
            WW_Sql.AppendLine(" DEN_NO, ") '02
            WW_Sql.AppendLine(" JDATA_NO, ") '03
            WW_Sql.AppendLine(" JYU_NO, ") '04
            WW_Sql.AppendLine(" JMEI_SEQ, ") '05
            WW_Sql.AppendLine(" SYUKKA_DATA_NO, ") '06
            WW_Sql.AppendLine(" SETL_YMD, ") '07
            WW_Sql.AppendLine(" MON_SIMYMD, ") '08
            WW_Sql.AppendLine(" DEN_YMD, ") '09
            WW_Sql.AppendLine(" SIME_YMD, ") '10
            ' SIME_YMD_INIT is filled from SIME_YMD (value tag 11), so a new header starts with
            ' both dates equal.
            WW_Sql.AppendLine(" SIME_YMD_INIT, ") '11
            WW_Sql.AppendLine(" KEIJO_FL, ") '12
            WW_Sql.AppendLine(" SEQSK_CD, ") '13
            WW_Sql.AppendLine(" TOKSK_CD, ") '14
            WW_Sql.AppendLine(" TOKSK_NM1, ") '15
            WW_Sql.AppendLine(" TOKSK_NM2, ") '16
            WW_Sql.AppendLine(" GENBA_CD, ") '17
            WW_Sql.AppendLine(" GENBA_NM1, ") '18
            WW_Sql.AppendLine(" GENBA_NM2, ") '19
            WW_Sql.AppendLine(" TELNO, ") '20
            WW_Sql.AppendLine(" GOTANTOU, ") '21
            WW_Sql.AppendLine(" GENKAKE_FL, ") '22
            WW_Sql.AppendLine(" SIME_TYPE, ") '23
            WW_Sql.AppendLine(" TAX_PROC_FL, ") '24
            WW_Sql.AppendLine(" START_YMD, ") '25
            WW_Sql.AppendLine(" HAIT_YMD, ") '26
            WW_Sql.AppendLine(" HAIT_TIME, ") '27
            WW_Sql.AppendLine(" HENK_YMD, ") '28
            WW_Sql.AppendLine(" HENK_DATA_NO, ") '29
            WW_Sql.AppendLine(" KEIZOKU_FL, ") '30
            WW_Sql.AppendLine(" RENTAL_FL, ") '31
            WW_Sql.AppendLine(" TOKSK_TNO, ") '32
            WW_Sql.AppendLine(" TAN_CD, ") '33
            WW_Sql.AppendLine(" BUKA_CD, ") '34
            WW_Sql.AppendLine(" JIGYOU_CD, ") '35
            WW_Sql.AppendLine(" KENMEI, ") '36
            WW_Sql.AppendLine(" TEKI_CD, ") '37
            WW_Sql.AppendLine(" TEKI_NM, ") '38
            WW_Sql.AppendLine(" MEMO, ") '39
            WW_Sql.AppendLine(" CHECK_FL, ") '40
            WW_Sql.AppendLine(" DEN_FL, ") '41
            WW_Sql.AppendLine(" OKURI_FL, ") '42
            WW_Sql.AppendLine(" RABEL_FL, ") '43
            WW_Sql.AppendLine(" TOKSK_KESSAN_FL , ") '44
            WW_Sql.AppendLine(" KESSAN_SETL_YMD , ") '45
            WW_Sql.AppendLine(" TENSO_FL, ") '46
            WW_Sql.AppendLine(" SEIQ_FL, ") '47 20200622
            WW_Sql.AppendLine(" IMPORT_FL, ") '48 20200622
            WW_Sql.AppendLine(" TOTAL_KIN, ") '49
            WW_Sql.AppendLine(" LINE_CNT, ") '50
            WW_Sql.AppendLine(" MNT_PG_ID, ") '51
            WW_Sql.AppendLine(" MNT_PC_NM, ") '52
            WW_Sql.AppendLine(" TRK_YMD, ") '53
            WW_Sql.AppendLine(" MNT_YMD, ") '54
            WW_Sql.AppendLine(" CHG_YMD, ") '55
            WW_Sql.AppendLine(" INPMAN, ") '56
            WW_Sql.AppendLine(" CNTER ") '57
            WW_Sql.AppendLine(") VALUES ( ")
            ' Values follow the column tags. Quoted ones are strings with quotes doubled, and
            ' unquoted ones are numbers or flags.
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.KAISYA_CD, "'", "''") & "', ") '00
            WW_Sql.AppendLine(" " & PI_HdStruct.DATA_NO & ", ") '01
            WW_Sql.AppendLine(" " & PI_HdStruct.DEN_NO & ", ") '02
            WW_Sql.AppendLine(" " & PI_HdStruct.JDATA_NO & ", ") '03
            ' JYU_NO is trimmed and then left-padded with spaces to 9 characters, so " 123 " is
            ' stored as six spaces followed by 123. Longer values are not cut, and a Nothing
            ' JYU_NO throws into the Catch.
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.JYU_NO.Trim.PadLeft(9), "'", "''") & "', ") '04
            WW_Sql.AppendLine(" " & PI_HdStruct.JMEI_SEQ & ", ") '05
            WW_Sql.AppendLine(" " & PI_HdStruct.SYUKKA_DATA_NO & ", ") '06
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.SETL_YMD, "'", "''") & "', ") '07
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.MON_SIMYMD, "'", "''") & "', ") '08
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.DEN_YMD, "'", "''") & "', ") '09
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.SIME_YMD, "'", "''") & "', ") '10
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.SIME_YMD, "'", "''") & "', ") '11
            WW_Sql.AppendLine(" " & PI_HdStruct.KEIJO_FL & ", ") '12
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.SEQSK_CD, "'", "''") & "', ") '13
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TOKSK_CD, "'", "''") & "', ") '14
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TOKSK_NM1, "'", "''") & "', ") '15
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TOKSK_NM2, "'", "''") & "', ") '16
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.GENBA_CD, "'", "''") & "', ") '17
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.GENBA_NM1, "'", "''") & "', ") '18
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.GENBA_NM2, "'", "''") & "', ") '19
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TELNO, "'", "''") & "', ") '20
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.GOTANTOU, "'", "''") & "', ") '21
            WW_Sql.AppendLine(" " & PI_HdStruct.GENKAKE_FL & ", ") '22
            WW_Sql.AppendLine(" " & PI_HdStruct.SIME_TYPE & ", ") '23
            WW_Sql.AppendLine(" " & PI_HdStruct.TAX_PROC_FL & ", ") '24
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.START_YMD, "'", "''") & "', ") '25
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.HAIT_YMD, "'", "''") & "', ") '26
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.HAIT_TIME, "'", "''") & "', ") '27
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.HENK_YMD, "'", "''") & "', ") '28
            WW_Sql.AppendLine(" " & PI_HdStruct.HENK_DATA_NO & ", ") '29
            WW_Sql.AppendLine(" " & PI_HdStruct.KEIZOKU_FL & ", ") '30
            WW_Sql.AppendLine(" " & PI_HdStruct.RENTAL_FL & ", ") '31
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TOKSK_TNO, "'", "''") & "', ") '32
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TAN_CD, "'", "''") & "', ") '33
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.BUKA_CD, "'", "''") & "', ") '34
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.JIGYOU_CD, "'", "''") & "', ") '35
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.KENMEI, "'", "''") & "', ") '36
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TEKI_CD, "'", "''") & "', ") '37
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.TEKI_NM, "'", "''") & "', ") '38
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.MEMO, "'", "''") & "', ") '39
            WW_Sql.AppendLine(" " & PI_HdStruct.CHECK_FL & ", ") '40
            WW_Sql.AppendLine(" " & PI_HdStruct.DEN_FL & ", ") '41
            WW_Sql.AppendLine(" " & PI_HdStruct.OKURI_FL & ", ") '42
            WW_Sql.AppendLine(" " & PI_HdStruct.RABEL_FL & ", ") '43
            WW_Sql.AppendLine(" " & PI_HdStruct.TOKSK_KESSAN_FL & ", ") '44
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.KESSAN_SETL_YMD, "'", "''") & "', ") '45
            WW_Sql.AppendLine(" " & PI_HdStruct.TENSO_FL & ", ") '46
            WW_Sql.AppendLine(" " & PI_HdStruct.SEIQ_FL & ", ") '47 20200622
            WW_Sql.AppendLine(" " & PI_HdStruct.IMPORT_FL & ", ") '48 20200622

            ' WW_Total_Kin counts detail lines and is written to LINE_CNT. WW_Tax_Total_kin sums
            ' amounts and is written to TOTAL_KIN.
            Dim WW_Total_Kin As Integer = 0
            Dim WW_Tax_Total_kin As Decimal = 0

            ' Rows whose update instruction is Del are skipped entirely. Rows with DelChk set are
            ' also left out of both the amount and the line count.
            For i As Integer = 0 To PI_HdStruct.Bd.Count - 1
                If Not PI_HdStruct.Bd(i).KousinSiji = enmKouSiji.Del Then     '更新指示が「削除」以外の場合
                    If Not PI_HdStruct.Bd(i).DelChk Then
                        ' Each live row adds its own ZEIOFF and IKKATUZEI plus those of its
                        ' KihonLine and HosyoLine. For example, 1000+100 on the row, 500+50 on
                        ' KihonLine and 0+0 on HosyoLine add 1650.
                        WW_Tax_Total_kin += PI_HdStruct.Bd(i).ZEIOFF + PI_HdStruct.Bd(i).IKKATUZEI + PI_HdStruct.Bd(i).KihonLine.ZEIOFF + PI_HdStruct.Bd(i).KihonLine.IKKATUZEI + PI_HdStruct.Bd(i).HosyoLine.ZEIOFF + PI_HdStruct.Bd(i).HosyoLine.IKKATUZEI
                    End If

                    ' A live row counts as a line if its DENKU_CD is "991" or its LINE_NO is below
                    ' gunyTAX_LAST_LINE_NO. For example, three live rows where one is at or above
                    ' that limit with another DENKU_CD give LINE_CNT 2.
                    If Not PI_HdStruct.Bd(i).DelChk Then
                        '伝票内行数を数える
                        If PI_HdStruct.Bd(i).DENKU_CD = "991" Then
                            WW_Total_Kin += 1
                        ElseIf PI_HdStruct.Bd(i).LINE_NO < gunyTAX_LAST_LINE_NO Then
                            WW_Total_Kin += 1
                        End If
                    End If
                End If
            Next

            ' The Decimal sum is appended in its default text form as TOTAL_KIN (tag 49).
            WW_Sql.AppendLine(" " & WW_Tax_Total_kin & ", ") '49
            WW_Sql.AppendLine(" " & WW_Total_Kin & ", ") '50
            ' MNT_PG_ID is a fixed literal. MNT_PC_NM comes from the global gstrTanmatuName.
            WW_Sql.AppendLine(" 'DL18', ") '51
            WW_Sql.AppendLine(" '" & Replace(gstrTanmatuName, "'", "''") & "', ") '52
            ' TRK_YMD, MNT_YMD and CHG_YMD all take PI_MntYmd, so a new header has identical
            ' registration, maintenance and change dates.
            WW_Sql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ") '53
            WW_Sql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ") '54
            WW_Sql.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ") '55
            ' Here INPMAN is taken from the header record, whereas Update_D08_JYU_SYUKKA uses
            ' gstrInpMan.
            WW_Sql.AppendLine(" '" & Replace(PI_HdStruct.INPMAN, "'", "''") & "', ") '56
            ' CNTER starts at 0 on insert. Update_D08_JYU_SYUKKA increments the counter on its own
            ' table in the same way.
            WW_Sql.AppendLine(" " & 0 & " ") '57 CNTER
            WW_Sql.AppendLine(") ")

            Dim WW_Ret As Integer
            Select Case m_Com01.RunSql(WW_Sql.ToString, WW_Ret)
                Case Com01Def.Com01Err.OK_Renamed
                ' PrKeyErr is a duplicate primary key. The message cites DATA_NO, and the function
                ' returns -255 without retrying.
                Case Com01Def.Com01Err.PrKeyErr
                    PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbNewLine &
                                "(売上データヘッダ　データNo[" & PI_HdStruct.DATA_NO & "])"
                    Exit Function

                Case Com01Def.Com01Err.LockErr
                    ' Lock conflicts get their own message, separate from the general failure case
                    ' below.
                    PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbNewLine &
                                "(売上データヘッダ　データNo[" & PI_HdStruct.DATA_NO & "])"
                    Exit Function
                Case Else
                    PO_ErrMsg = "売上データヘッダの追加に失敗しました。" & vbNewLine &
                                "(売上データヘッダ　データNo[" & PI_HdStruct.DATA_NO & "])"
                    Exit Function
            End Select

            ' 0 is set only after RunSql returns OK. The insert branch does not examine WW_Ret.
            Insert_D11_URI_HD = 0

            Exit Function

        Catch ex As Exception
            Dim WW_ST As StackFrame
            WW_ST = New StackTrace().GetFrame(0)
            ' Exceptions, such as a Nothing string member, end here with -255 and the exception
            ' text plus this method's type and name.
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine & WW_ST.GetMethod.ReflectedType.ToString & vbNewLine & WW_ST.GetMethod.Name
        End Try

    End Function

End Class
