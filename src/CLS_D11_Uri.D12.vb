' Writes rows of the sales body table D12_URI_BD by building literal SQL text and passing it to
' m_Com01.RunSql. The insert builds a sub-line from two structures. Key, order and product fields
' come from the gtypUriBd value, and tax and money fields come from the gtypUriBd2 value. The
' row-kind flag chooses the fixed name, category code, period and day fields. The update rewrites
' every data column of an existing row whose row-kind flag is 0, taking all values from the
' gtypUriBd value alone. Both functions start at -255, fill PO_ErrMsg on each failure path, and
' return 0 only after RunSql reports success (and, for the update, at least one affected row).
Option Explicit On
Option Strict On

Imports System.Text

Partial Public Class CLS_D11_Uri

    ''' <summary>
    ''' 売上データボディ(D12_URI_BD)テーブル BD行追加処理
    ''' </summary>
    ''' <param name="PI_KaisyaCd">(I) 会社コード</param>
    ''' <param name="PI_DataNo">(I) データNo</param>
    ''' <param name="PI_BdStruct">(I) BD情報</param>
    ''' <param name="PI_GyoSyuFl">(I) 行種類フラグ</param>
    ''' <param name="PI_Bd2Struct">(I) BD2情報</param>
    ''' <param name="PI_MntYmd">(I) 保守年月日</param>
    ''' <param name="PO_ErrMsg">(O) エラーメッセージ</param>
    ''' <returns> 0:正常 0以外:異常 -255:例外エラー</returns>
    ''' <remarks></remarks>
    Public Function Insert_D12_URI_BD_SubLine(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByRef PI_BdStruct As gtypUriBd, ByVal PI_GyoSyuFl As FKDef.genmGyoSyuFl, ByRef PI_Bd2Struct As gtypUriBd2, ByVal PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer

        ' The function name serves as the return variable and stays -255 on every exit except the
        ' final success assignment. Duplicate-key, lock, other-failure and exception exits
        ' therefore all return -255 and differ only in PO_ErrMsg.
        Insert_D12_URI_BD_SubLine = -255

        Dim SSQL As New StringBuilder
        Dim bRet As Com01Def.Com01Err

        Try
            '---------------------------------------------------------------------------------------------------
            '売上データボディ(D12_URI_BD) テーブルへの登録SQL文字列を編集
            '---------------------------------------------------------------------------------------------------

            PO_ErrMsg = ""

            SSQL.Length = 0
            SSQL.AppendLine("INSERT INTO D12_URI_BD (")
            SSQL.AppendLine(" KAISYA_CD, ")
            SSQL.AppendLine(" DATA_NO, ")
            SSQL.AppendLine(" MEI_SEQ, ")
            SSQL.AppendLine(" LINE_NO, ")
            SSQL.AppendLine(" GYO_SYU_FL, ")
            SSQL.AppendLine(" DENKU_CD, ")
            SSQL.AppendLine(" JDATA_NO, ")
            SSQL.AppendLine(" JYU_NO, ")
            SSQL.AppendLine(" JMEI_SEQ, ")
            SSQL.AppendLine(" SYUKKA_DATA_NO, ")
            SSQL.AppendLine(" HENK_YMD, ")
            SSQL.AppendLine(" HENK_DATA_NO, ")
            SSQL.AppendLine(" KEIZOKU_FL, ")
            SSQL.AppendLine(" RENTAL_FL, ")
            SSQL.AppendLine(" RENT_MEIS_TYPE, ")
            SSQL.AppendLine(" TUKITANKA_KOTEI_FL, ")
            SSQL.AppendLine(" SOUKO_CD, ")
            SSQL.AppendLine(" HIN_CD, ")
            SSQL.AppendLine(" HIN_NM1, ")
            SSQL.AppendLine(" KIKAKU, ")
            SSQL.AppendLine(" HIN_SYU_CD, ")
            SSQL.AppendLine(" KAZEI_CD, ")
            SSQL.AppendLine(" ZEIRIT, ")
            SSQL.AppendLine(" SUR, ")
            SSQL.AppendLine(" TANI_NM, ")
            SSQL.AppendLine(" TUKISU, ")
            SSQL.AppendLine(" NISSU, ")
            SSQL.AppendLine(" OFF_YMD, ")
            SSQL.AppendLine(" TANKA, ")
            SSQL.AppendLine(" KIN, ")
            SSQL.AppendLine(" ZEIOFF, ")
            SSQL.AppendLine(" ZEI, ")
            SSQL.AppendLine(" IKKATUZEI, ")
            SSQL.AppendLine(" GENTANKA, ")
            SSQL.AppendLine(" GENKA, ")
            SSQL.AppendLine(" GEN_ZEIOFF, ")
            SSQL.AppendLine(" GEN_ZEI, ")
            SSQL.AppendLine(" HAIT_KBN, ")
            SSQL.AppendLine(" KIKAN_FROM, ")
            SSQL.AppendLine(" KIKAN_TO, ")
            SSQL.AppendLine(" BIKOU, ")
            SSQL.AppendLine(" SIRSK_CD, ")
            SSQL.AppendLine(" SIR_DATA_NO, ")
            SSQL.AppendLine(" SET_OYAKO_FL, ")
            SSQL.AppendLine(" CHECK_MK, ")
            SSQL.AppendLine(" MNT_PG_ID, ")
            SSQL.AppendLine(" MNT_PC_NM, ")
            SSQL.AppendLine(" TRK_YMD, ")
            SSQL.AppendLine(" MNT_YMD, ")
            SSQL.AppendLine(" CHG_YMD, ")
            SSQL.AppendLine(" INPMAN, ")
            SSQL.AppendLine(" CNTER ")
            SSQL.AppendLine(") VALUES (")
            ' Each text value has its single quotes doubled and is then wrapped in quotes, so A'B
            ' becomes 'A''B' and stays one SQL literal. Numeric values are concatenated without
            ' quotes.
            SSQL.AppendLine(" '" & Replace(PI_KaisyaCd, "'", "''") & "', ")
            SSQL.AppendLine(" " & PI_DataNo & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.MEI_SEQ & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.LINE_NO & ", ")
            ' Concatenating the enum writes its underlying number, so GYO_SYU_FL stores the flag's
            ' numeric value, not its name.
            SSQL.AppendLine(" " & PI_GyoSyuFl & ", ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.DENKU_CD, "'", "''") & "', ")
            SSQL.AppendLine(" " & PI_BdStruct.JDATA_NO & ", ")
            ' The order number is trimmed and then right-aligned to 9 characters with leading
            ' spaces: " 123 " becomes "      123" (six spaces before 123). PadLeft never
            ' truncates, so a value longer than 9 characters is stored unchanged.
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.JYU_NO.Trim.PadLeft(9), "'", "''") & "', ")
            SSQL.AppendLine(" " & PI_BdStruct.JMEI_SEQ & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.SYUKKA_DATA_NO & ", ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.HENK_YMD, "'", "''") & "', ")
            SSQL.AppendLine(" " & PI_BdStruct.HENK_DATA_NO & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.KEIZOKU_FL & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.RENTAL_FL & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.RENT_MEIS_TYPE & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.TUKITANKA_KOTEI_FL & ", ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.SOUKO_CD, "'", "''") & "', ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.HIN_CD, "'", "''") & "', ")
            ' The item name comes from the flag, not from PI_BdStruct. KihonLine gets '基本料' (basic
            ' fee), and every other flag value gets '補償料' (compensation fee).
            If PI_GyoSyuFl = FKDef.genmGyoSyuFl.KihonLine Then
                SSQL.AppendLine(" '基本料', ")
            Else
                SSQL.AppendLine(" '補償料', ")
            End If
            ' KIKAKU is always stored as an empty string for these sub-lines.
            SSQL.AppendLine(" '', ")
            ' The same two-way split on the flag chooses the HIN_SYU_CD literal. Any flag other
            ' than KihonLine takes the second code.
            If PI_GyoSyuFl = FKDef.genmGyoSyuFl.KihonLine Then
                SSQL.AppendLine(" '061', ")
            Else
                SSQL.AppendLine(" '062', ")
            End If
            ' Tax code and rate switch to PI_Bd2Struct here, while quantity and unit name just
            ' below still come from PI_BdStruct.
            SSQL.AppendLine(" '" & Replace(PI_Bd2Struct.KAZEI_CD, "'", "''") & "', ")
            SSQL.AppendLine(" " & PI_Bd2Struct.ZEIRIT & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.SUR & ", ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.TANI_NM, "'", "''") & "', ")
            ' KihonLine rows copy months, days and OFF_YMD from PI_BdStruct. Any other flag stores
            ' 0 months, the day count from PI_Bd2Struct, and an empty OFF_YMD.
            If PI_GyoSyuFl = FKDef.genmGyoSyuFl.KihonLine Then
                SSQL.AppendLine(" " & PI_BdStruct.TUKISU & ", ")
                SSQL.AppendLine(" " & PI_BdStruct.NISSU & ", ")
                SSQL.AppendLine(" '" & Replace(PI_BdStruct.OFF_YMD, "'", "''") & "', ")
            Else
                SSQL.AppendLine(" " & 0 & ", ")
                SSQL.AppendLine(" " & PI_Bd2Struct.NISSU & ", ")
                SSQL.AppendLine(" '', ")
            End If
            ' Every price, amount and tax column, on both the sales side and the cost side, comes
            ' from PI_Bd2Struct whatever the flag.
            SSQL.AppendLine(" " & PI_Bd2Struct.TANKA & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.KIN & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.ZEIOFF & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.ZEI & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.IKKATUZEI & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.GENTANKA & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.GENKA & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.GEN_ZEIOFF & ", ")
            SSQL.AppendLine(" " & PI_Bd2Struct.GEN_ZEI & ", ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.HAIT_KBN, "'", "''") & "', ")
            ' The charge period follows the same split as the day fields: PI_BdStruct for
            ' KihonLine, PI_Bd2Struct otherwise.
            If PI_GyoSyuFl = FKDef.genmGyoSyuFl.KihonLine Then
                SSQL.AppendLine(" '" & Replace(PI_BdStruct.KIKAN_FROM, "'", "''") & "', ")
                SSQL.AppendLine(" '" & Replace(PI_BdStruct.KIKAN_TO, "'", "''") & "', ")
            Else
                SSQL.AppendLine(" '" & Replace(PI_Bd2Struct.KIKAN_FROM, "'", "''") & "', ")
                SSQL.AppendLine(" '" & Replace(PI_Bd2Struct.KIKAN_TO, "'", "''") & "', ")
            End If
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.BIKOU, "'", "''") & "', ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.SIRSK_CD, "'", "''") & "', ")
            SSQL.AppendLine(" " & PI_BdStruct.SIR_DATA_NO & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.SET_OYAKO_FL & ", ")
            SSQL.AppendLine(" " & PI_BdStruct.CHECK_MK & ", ")
            ' MNT_PG_ID is the fixed literal 'DL18' in both the insert and the update. MNT_PC_NM
            ' comes from the shared gstrTanmatuName value rather than from a parameter.
            SSQL.AppendLine(" 'DL18', ")
            SSQL.AppendLine(" '" & Replace(gstrTanmatuName, "'", "''") & "', ")
            ' TRK_YMD, MNT_YMD and CHG_YMD all receive PI_MntYmd, so a new row's registration and
            ' maintenance dates start out equal.
            SSQL.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            SSQL.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            SSQL.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
            SSQL.AppendLine(" '" & Replace(PI_BdStruct.INPMAN, "'", "''") & "', ")
            ' CNTER starts at 0. Each successful update adds one to it, so it counts the changes
            ' made to the row.
            SSQL.AppendLine(" " & 0 & " ")
            SSQL.AppendLine(") ")

            '---------------------------------------------------------------------
            ' SQL実行
            '---------------------------------------------------------------------
            bRet = m_Com01.RunSql(SSQL.ToString)

            ' RunSql's result is checked in a fixed order: duplicate key, then lock, then any
            ' other non-success. Each branch leaves the return value at -255 and puts the data
            ' number, detail SEQ and flag into the message so the failing row can be identified.
            If bRet = Com01Def.Com01Err.PrKeyErr Then
                '主キー重複時
                PO_ErrMsg = "既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf & _
                            "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & PI_GyoSyuFl & "])"
                Exit Function

            ElseIf bRet = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他で処理中のため、追加処理ができませんでした。" & vbCrLf & _
                            "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & PI_GyoSyuFl & "])"
                Exit Function

            ElseIf bRet <> Com01Def.Com01Err.Success Then
                PO_ErrMsg = "売上データボディの追加に失敗しました。" & vbCrLf & _
                            "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & PI_GyoSyuFl & "])"
                Exit Function

            End If

            ' This is reached only when RunSql returned Success, and it is the insert's only path
            ' to 0.
            Insert_D12_URI_BD_SubLine = 0

        Catch ex As Exception
            ' A StackTrace created inside the handler has the current method at frame 0. The
            ' message therefore ends with this class's type name and this function's name, while
            ' the return value stays -255.
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name

        End Try

    End Function

    ''' <summary>
    ''' 売上データボディ(D12_URI_BD)テーブル BD行更新処理(行種類フラグ = 0)
    ''' </summary>
    ''' <param name="PI_KaisyaCd">(I) 会社コード</param>
    ''' <param name="PI_DataNo">(I) データNo</param>
    ''' <param name="PI_BdStruct">(I) BD情報</param>
    ''' <param name="PI_MntYmd">(I) 保守年月日</param>
    ''' <param name="PO_ErrMsg">(O) エラーメッセージ</param>
    ''' <returns> 0:正常 0以外:異常 -255:例外エラー</returns>
    ''' <remarks></remarks>
    Public Function Update_D12_URI_BD_NrmLine(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByRef PI_BdStruct As gtypUriBd, ByVal PI_MntYmd As String, ByRef PO_ErrMsg As String) As Integer

        ' The update uses the same pattern: -255 until every check below passes.
        Update_D12_URI_BD_NrmLine = -255

        Dim SSQL As New StringBuilder
        Dim bRet As Com01Def.Com01Err
        ' This receives the number of rows the UPDATE affected, through the RunSql overload that
        ' takes a count. A value of 0 means no row matched.
        Dim iResRowCnt As Integer

        Try

            PO_ErrMsg = ""

            SSQL.Length = 0
            ' The SET list rewrites every data column from PI_BdStruct, including amounts and tax
            ' that the sub-line insert takes from a separate structure. KAISYA_CD, DATA_NO,
            ' MEI_SEQ, GYO_SYU_FL and TRK_YMD are not in the list, so the keys and the
            ' registration date keep their stored values.
            SSQL.AppendLine("UPDATE D12_URI_BD SET ")
            SSQL.AppendLine(" LINE_NO = " & PI_BdStruct.LINE_NO & ", ")
            SSQL.AppendLine(" DENKU_CD = '" & Replace(PI_BdStruct.DENKU_CD, "'", "''") & "', ")
            SSQL.AppendLine(" JDATA_NO = " & PI_BdStruct.JDATA_NO & ", ")
            ' The same trim and 9-character left padding as the insert is applied, so updated
            ' order numbers keep the same stored form.
            SSQL.AppendLine(" JYU_NO = '" & Replace(PI_BdStruct.JYU_NO.Trim.PadLeft(9), "'", "''") & "', ")
            SSQL.AppendLine(" JMEI_SEQ = " & PI_BdStruct.JMEI_SEQ & ", ")
            SSQL.AppendLine(" SYUKKA_DATA_NO = " & PI_BdStruct.SYUKKA_DATA_NO & ", ")
            SSQL.AppendLine(" HENK_YMD = '" & Replace(PI_BdStruct.HENK_YMD, "'", "''") & "', ")
            SSQL.AppendLine(" HENK_DATA_NO = " & PI_BdStruct.HENK_DATA_NO & ",  ")
            SSQL.AppendLine(" KEIZOKU_FL = " & PI_BdStruct.KEIZOKU_FL & ", ")
            SSQL.AppendLine(" RENTAL_FL = " & PI_BdStruct.RENTAL_FL & ", ")
            SSQL.AppendLine(" RENT_MEIS_TYPE = " & PI_BdStruct.RENT_MEIS_TYPE & ", ")
            SSQL.AppendLine(" TUKITANKA_KOTEI_FL = " & PI_BdStruct.TUKITANKA_KOTEI_FL & ", ")
            SSQL.AppendLine(" SOUKO_CD = '" & Replace(PI_BdStruct.SOUKO_CD, "'", "''") & "', ")
            SSQL.AppendLine(" HIN_CD = '" & Replace(PI_BdStruct.HIN_CD, "'", "''") & "', ")
            SSQL.AppendLine(" HIN_NM1 = '" & Replace(PI_BdStruct.HIN_NM1, "'", "''") & "', ")
            SSQL.AppendLine(" KIKAKU = '" & Replace(PI_BdStruct.KIKAKU, "'", "''") & "', ")
            SSQL.AppendLine(" HIN_SYU_CD = '" & Replace(PI_BdStruct.HIN_SYU_CD, "'", "''") & "', ")
            SSQL.AppendLine(" KAZEI_CD = '" & Replace(PI_BdStruct.KAZEI_CD, "'", "''") & "', ")
            SSQL.AppendLine(" ZEIRIT = " & PI_BdStruct.ZEIRIT & ", ")
            SSQL.AppendLine(" SUR = " & PI_BdStruct.SUR & ", ")
            SSQL.AppendLine(" TANI_NM = '" & Replace(PI_BdStruct.TANI_NM, "'", "''") & "', ")
            SSQL.AppendLine(" TUKISU = " & PI_BdStruct.TUKISU & ", ")
            SSQL.AppendLine(" NISSU = " & PI_BdStruct.NISSU & ", ")
            SSQL.AppendLine(" OFF_YMD = '" & Replace(PI_BdStruct.OFF_YMD, "'", "''") & "', ")
            ' NISSU_HOSYO_NASI is written here but is not among the sub-line insert's columns.
            SSQL.AppendLine(" NISSU_HOSYO_NASI = " & PI_BdStruct.NISSU_HOSYO_NASI & ", ")
            SSQL.AppendLine(" TANKA = " & PI_BdStruct.TANKA & ", ")
            SSQL.AppendLine(" KIN = " & PI_BdStruct.KIN & ", ")
            SSQL.AppendLine(" ZEIOFF = " & PI_BdStruct.ZEIOFF & ", ")
            SSQL.AppendLine(" ZEI = " & PI_BdStruct.ZEI & ", ")
            SSQL.AppendLine(" IKKATUZEI = " & PI_BdStruct.IKKATUZEI & ", ")
            SSQL.AppendLine(" GENTANKA = " & PI_BdStruct.GENTANKA & ", ")
            SSQL.AppendLine(" GENKA = " & PI_BdStruct.GENKA & ", ")
            SSQL.AppendLine(" GEN_ZEIOFF = " & PI_BdStruct.GEN_ZEIOFF & ", ")
            SSQL.AppendLine(" GEN_ZEI = " & PI_BdStruct.GEN_ZEI & ", ")
            SSQL.AppendLine(" HAIT_KBN = '" & Replace(PI_BdStruct.HAIT_KBN, "'", "''") & "', ")
            SSQL.AppendLine(" KIKAN_FROM = '" & Replace(PI_BdStruct.KIKAN_FROM, "'", "''") & "', ")
            SSQL.AppendLine(" KIKAN_TO = '" & Replace(PI_BdStruct.KIKAN_TO, "'", "''") & "', ")
            SSQL.AppendLine(" BIKOU = '" & Replace(PI_BdStruct.BIKOU, "'", "''") & "', ")
            SSQL.AppendLine(" SIRSK_CD = '" & Replace(PI_BdStruct.SIRSK_CD, "'", "''") & "', ")
            SSQL.AppendLine(" SIR_DATA_NO = " & PI_BdStruct.SIR_DATA_NO & ", ")
            SSQL.AppendLine(" SET_OYAKO_FL = " & PI_BdStruct.SET_OYAKO_FL & ", ")
            SSQL.AppendLine(" CHECK_MK = " & PI_BdStruct.CHECK_MK & ", ")
            ' The same fixed program ID and terminal name as the insert, and both MNT_YMD and
            ' CHG_YMD take PI_MntYmd.
            SSQL.AppendLine(" MNT_PG_ID = 'DL18', ")
            SSQL.AppendLine(" MNT_PC_NM = '" & Replace(gstrTanmatuName, "'", "''") & "', ")
            SSQL.AppendLine(" MNT_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            SSQL.AppendLine(" CHG_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
            SSQL.AppendLine(" INPMAN = '" & Replace(PI_BdStruct.INPMAN, "'", "''") & "', ")
            ' The counter is computed in SQL from the stored value, so each successful update
            ' raises CNTER by exactly one relative to what the row held.
            SSQL.AppendLine(" CNTER = (CNTER + 1) ")
            SSQL.AppendLine("WHERE ")
            ' The WHERE clause matches on DATA_NO, MEI_SEQ, GYO_SYU_FL and KAISYA_CD, all taken
            ' from the parameters and PI_BdStruct.
            SSQL.AppendLine(" DATA_NO = " & PI_DataNo & " AND ")
            SSQL.AppendLine(" MEI_SEQ = " & PI_BdStruct.MEI_SEQ & " AND ")
            ' The row-kind flag is fixed at 0, so only flag-0 rows match. Rows with other flags
            ' that share the same DATA_NO and MEI_SEQ are never changed by this function.
            SSQL.AppendLine(" GYO_SYU_FL = " & 0 & " AND ")
            SSQL.AppendLine(" KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

            ' The count overload is used here, unlike the insert, because a successful UPDATE can
            ' still affect no rows.
            bRet = m_Com01.RunSql(SSQL.ToString, iResRowCnt)

            ' Unlike the insert, there is no duplicate-key branch. Lock failure is tested first,
            ' then any other failure, and the row count is looked at only after a successful run.
            If bRet = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
                            "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & 0 & "])"
                Exit Function

            ElseIf bRet <> Com01Def.Com01Err.Success Then
                PO_ErrMsg = "売上データボディの更新に失敗しました。" & vbCrLf & _
                            "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & 0 & "])"
                Exit Function

            ElseIf iResRowCnt = 0 Then
                ' Success with 0 rows means no row matched the four-column key, for example an
                ' unknown MEI_SEQ or a row whose flag is not 0. The function still returns -255
                ' with this message.
                PO_ErrMsg = "更新データがありませんでした。" & vbCrLf & _
                            "(売上データボディ　データNo[" & PI_DataNo & "]　明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　行種類フラグ[" & 0 & "])"
                Exit Function

            End If

            '------------------------------------------------------------
            'OK
            '------------------------------------------------------------

            Update_D12_URI_BD_NrmLine = 0

        Catch ex As Exception
            ' As in the insert, frame 0 is this method, so the message names this class and
            ' function, and the return value remains -255.
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        sf.GetMethod.ReflectedType.ToString & vbCrLf & sf.GetMethod.Name

        End Try

    End Function

End Class
