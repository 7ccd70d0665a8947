' Writes sales data through three methods: one rewrites a single sales body row in D12_URI_BD, one
' deletes body rows, and one copies a sales header row from D11_URI_HD into the log table
' DR11_URI_HD_LOG. Each method builds SQL text by concatenation, doubling any single quote inside
' string values. It runs the text through m_Com01.RunSql, which returns a Com01Err status and
' fills a row count, and turns any status other than Normal into a Japanese message in PO_ErrMsg.
' Each method returns 0 only when it reaches its last Try statement, and -255 on any early exit or
' exception. They also read the globals gstrTanmatuName, gstrInpMan and gunyAKAKUROTENKI_KBN.
Option Strict Off
Option Explicit On

Imports System.Text

Partial Public Class CLS_D11_Uri

	'@Add 2020/02/19 For税区分変更追加対応 START
	''' <summary>
	''' 売上データボディ更新(1件)
	''' </summary>
	''' <param name="PI_KaisyaCd">(INPUT)会社コード</param>
	''' <param name="PI_DataNo">(INPUT)データNo</param>
	''' <param name="PI_BdStruct">(INPUT)売上データボディ構造体</param>
	''' <param name="PI_GyoSyuFl">(INPUT)行種類フラグ</param>
	''' <param name="PI_Bd2Struct">(INPUT)売上データボディ2(工事情報)構造体</param>
	''' <param name="PI_MntYmd">(INPUT)登録日時</param>
	''' <param name="PO_ErrMsg">(OUTPUT)エラーメッセージ</param>
	''' <returns>0=正常終了、0以外=異常終了</returns>
	''' <remarks>売上データボディを更新する</remarks>
	''' <history>
	''' <hismst date="2020/02/19">新規作成</hismst>
	''' </history>
	Public Function Update_D12_URI_BD_SubLine(ByVal PI_KaisyaCd As String, _
																						ByVal PI_DataNo As Integer, _
																						ByRef PI_BdStruct As gtypUriBd, _
																						ByVal PI_GyoSyuFl As genmGyoSyuFl, _
																						ByRef PI_Bd2Struct As gtypUriBd2, _
																						ByVal PI_MntYmd As String, _
																						ByRef PO_ErrMsg As String) As Integer
		' Starts as failure and is changed to 0 only after every check passes, so any Exit Try or
		' caught exception returns -255.
		Dim intRetCode As Integer = -255
		Dim com01Ret As Com01Err
		Dim intCount As Integer
		Dim strSQL As New StringBuilder

		Try

			PO_ErrMsg = ""

			' The builder is new and already empty, so clearing it changes nothing here.
			strSQL.Length = 0
			strSQL.AppendLine("UPDATE D12_URI_BD SET ")
			' Numeric fields are inserted without quotes, and string fields are wrapped in quotes
			' after Replace doubles their single quotes, so a value such as AB'C becomes 'AB''C'
			' and stays one literal.
			strSQL.AppendLine(" LINE_NO = " & PI_BdStruct.LINE_NO & ", ")
			strSQL.AppendLine(" DENKU_CD = '" & Replace(PI_BdStruct.DENKU_CD, "'", "''") & "', ")
			'@Upd 2019/06/14 For受入(在庫)実績入力模様替え START
			'@Upd 2021/06/17 障害No.139 仮伝票が更新できない START
			strSQL.AppendLine(" JDATA_NO = " & PI_BdStruct.JDATA_NO & ", ")
			' The order number is trimmed and then left-padded with spaces to 9 characters, so
			' "123" is stored as six spaces followed by 123; a value already 9 or more characters
			' long is not padded.
			strSQL.AppendLine(" JYU_NO = '" & Replace(PI_BdStruct.JYU_NO.Trim.PadLeft(9), "'", "''") & "', ")
			'@Upd 2021/06/17 障害No.139 仮伝票が更新できない END
			strSQL.AppendLine(" JMEI_SEQ = " & PI_BdStruct.JMEI_SEQ & ", ")
			'@Upd 2019/06/14 For受入(在庫)実績入力模様替え END
			strSQL.AppendLine(" SYUKKA_DATA_NO = " & PI_BdStruct.SYUKKA_DATA_NO & ", ")

			strSQL.AppendLine(" HENK_YMD = '" & Replace(PI_BdStruct.HENK_YMD, "'", "''") & "', ")
			strSQL.AppendLine(" HENK_DATA_NO = " & PI_BdStruct.HENK_DATA_NO & ",  ")
			strSQL.AppendLine(" KEIZOKU_FL = " & PI_BdStruct.KEIZOKU_FL & ", ")
			strSQL.AppendLine(" RENTAL_FL = " & PI_BdStruct.RENTAL_FL & ", ")
			strSQL.AppendLine(" RENT_MEIS_TYPE = " & CStr(PI_BdStruct.RENT_MEIS_TYPE) & ", ")
			strSQL.AppendLine(" TUKITANKA_KOTEI_FL = " & PI_BdStruct.TUKITANKA_KOTEI_FL & ", ")
			strSQL.AppendLine(" SOUKO_CD = '" & Replace(PI_BdStruct.SOUKO_CD, "'", "''") & "', ")

			strSQL.AppendLine(" HIN_CD = '" & Replace(PI_BdStruct.HIN_CD, "'", "''") & "', ")
			'ITO本体と取引区分(キャッチコピー)入れ替え対応 add start
			If PI_GyoSyuFl = genmGyoSyuFl.KihonLine Then
				' The item name is not taken from the structure but fixed by line kind: KihonLine
				' gets 基本料 and every other kind gets 補償料.
				strSQL.AppendLine(" HIN_NM1 = '基本料', ")
			Else
				strSQL.AppendLine(" HIN_NM1 = '補償料', ")
			End If
			'ITO本体と取引区分(キャッチコピー)入れ替え対応 add end
			strSQL.AppendLine(" KIKAKU = '', ")
			If PI_GyoSyuFl = genmGyoSyuFl.KihonLine Then
				' The item type code follows the same split, '061' for KihonLine and '062' for any
				' other kind, and KIKAKU above is always blanked.
				strSQL.AppendLine(" HIN_SYU_CD = '061', ")
			Else
				strSQL.AppendLine(" HIN_SYU_CD = '062', ")
			End If

			' The tax code and tax rate come from the PI_Bd2Struct structure, not the body
			' structure, for every line kind.
			strSQL.AppendLine(" KAZEI_CD = '" & Replace(PI_Bd2Struct.KAZEI_CD, "'", "''") & "', ")
			strSQL.AppendLine(" ZEIRIT = " & PI_Bd2Struct.ZEIRIT & ", ")

			strSQL.AppendLine(" SUR = " & PI_BdStruct.SUR & ", ")
			strSQL.AppendLine(" TANI_NM = '" & Replace(PI_BdStruct.TANI_NM, "'", "''") & "', ")

			' A KihonLine keeps its month count, day count and OFF_YMD from the body structure;
			' other kinds get TUKISU 0, NISSU from PI_Bd2Struct and an empty OFF_YMD.
			If PI_GyoSyuFl = genmGyoSyuFl.KihonLine Then
				strSQL.AppendLine(" TUKISU = " & PI_BdStruct.TUKISU & ", ")
				strSQL.AppendLine(" NISSU = " & PI_BdStruct.NISSU & ", ")
				strSQL.AppendLine(" OFF_YMD = '" & Replace(PI_BdStruct.OFF_YMD, "'", "''") & "', ")
			Else
				strSQL.AppendLine(" TUKISU = 0, ")
				strSQL.AppendLine(" NISSU = " & PI_Bd2Struct.NISSU & ", ")
				strSQL.AppendLine(" OFF_YMD = '', ")
			End If

			' Unit price, amount, tax and cost figures are all taken from PI_Bd2Struct whatever
			' the line kind, so the caller must fill that structure even for a KihonLine.
			strSQL.AppendLine(" TANKA = " & PI_Bd2Struct.TANKA & ", ")
			strSQL.AppendLine(" KIN = " & PI_Bd2Struct.KIN & ", ")
			strSQL.AppendLine(" ZEIOFF = " & PI_Bd2Struct.ZEIOFF & ", ")
			strSQL.AppendLine(" ZEI = " & PI_Bd2Struct.ZEI & ", ")
			strSQL.AppendLine(" IKKATUZEI = " & PI_Bd2Struct.IKKATUZEI & ", ")
			strSQL.AppendLine(" GENTANKA = " & PI_Bd2Struct.GENTANKA & ", ")
			strSQL.AppendLine(" GENKA = " & PI_Bd2Struct.GENKA & ", ")
			strSQL.AppendLine(" GEN_ZEIOFF = " & PI_Bd2Struct.GEN_ZEIOFF & ", ")
			strSQL.AppendLine(" GEN_ZEI = " & PI_Bd2Struct.GEN_ZEI & ", ")

			strSQL.AppendLine(" HAIT_KBN = '" & Replace(PI_BdStruct.HAIT_KBN, "'", "''") & "', ")
			'営業所入力のレンタル月額対応 add start
			If PI_GyoSyuFl = genmGyoSyuFl.KihonLine Then
				' The period runs from the body structure for a KihonLine and from PI_Bd2Struct
				' for other kinds, matching the split used for TUKISU and NISSU.
				strSQL.AppendLine(" KIKAN_FROM = '" & Replace(PI_BdStruct.KIKAN_FROM, "'", "''") & "', ")
				strSQL.AppendLine(" KIKAN_TO = '" & Replace(PI_BdStruct.KIKAN_TO, "'", "''") & "', ")
			Else
				strSQL.AppendLine(" KIKAN_FROM = '" & Replace(PI_Bd2Struct.KIKAN_FROM, "'", "''") & "', ")
				strSQL.AppendLine(" KIKAN_TO = '" & Replace(PI_Bd2Struct.KIKAN_TO, "'", "''") & "', ")
			End If
			'営業所入力のレンタル月額対応 add end


			strSQL.AppendLine(" BIKOU = '" & Replace(PI_BdStruct.BIKOU, "'", "''") & "', ")

			strSQL.AppendLine(" SIRSK_CD = '" & Replace(PI_BdStruct.SIRSK_CD, "'", "''") & "', ")
			strSQL.AppendLine(" SIR_DATA_NO = " & PI_BdStruct.SIR_DATA_NO & ", ")
			strSQL.AppendLine(" SET_OYAKO_FL = " & CStr(PI_BdStruct.SET_OYAKO_FL) & ", ")
			strSQL.AppendLine(" CHECK_MK = " & PI_BdStruct.CHECK_MK & ", ")

			' The program id is fixed as 'DL18', and the terminal name comes from the global
			' gstrTanmatuName, not from the caller.
			strSQL.AppendLine(" MNT_PG_ID = 'DL18', ")
			strSQL.AppendLine(" MNT_PC_NM = '" & Replace(gstrTanmatuName, "'", "''") & "', ")
			' MNT_YMD and CHG_YMD both receive the same PI_MntYmd text.
			strSQL.AppendLine(" MNT_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
			strSQL.AppendLine(" CHG_YMD = '" & Replace(PI_MntYmd, "'", "''") & "', ")
			strSQL.AppendLine(" INPMAN = '" & Replace(PI_BdStruct.INPMAN, "'", "''") & "', ")
			' The counter is raised in SQL from the stored value, so each successful update adds
			' one to whatever the table holds, whatever CNTER the structure carries.
			strSQL.AppendLine(" CNTER = (CNTER + 1) ")

			strSQL.AppendLine("WHERE ")

			' The row is found by data number, MEI_SEQ from the structure, line kind and company
			' code; LINE_NO is one of the values set, not part of the match.
			strSQL.AppendLine(" DATA_NO = " & PI_DataNo & " AND ")

			'明細SEQは主キーであるため
			strSQL.AppendLine(" MEI_SEQ = " & PI_BdStruct.MEI_SEQ & " AND ")

			' CStr on the enum gives its numeric value, so GYO_SYU_FL is compared as a number.
			strSQL.AppendLine(" GYO_SYU_FL = " & CStr(PI_GyoSyuFl) & " AND ")
			strSQL.AppendLine(" KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")


			' intCount receives the number of rows the statement changed, and the branches below
			' read it.
			com01Ret = m_Com01.RunSql(strSQL.ToString, intCount)
			Select Case com01Ret
				Case Com01Err.LockErr
					'ロックエラーの場合
					PO_ErrMsg = _
							"他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
							"(売上データボディ　データNo[" & PI_DataNo & "]　" & _
							"明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　" & _
							"行種類フラグ[" & CStr(PI_GyoSyuFl) & "])"
					Exit Try

				Case Com01Err.Normal
					'更新件数が0件の場合
					If intCount = 0 Then
						' An update that matches no row is treated as a failure: the method
						' returns -255 with a "no data to update" message instead of success.
						PO_ErrMsg = _
								"更新データがありませんでした。" & vbCrLf & _
								"(売上データボディ　データNo[" & PI_DataNo & "]　" & _
								"明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　" & _
								"行種類フラグ[" & CStr(PI_GyoSyuFl) & "])"
						Exit Try
					End If


				Case Else
					' Any status other than Normal or LockErr ends up here, with the keys added to
					' the message.
					PO_ErrMsg = _
							"売上データボディの更新に失敗しました。" & vbCrLf & _
							"(売上データボディ　データNo[" & PI_DataNo & "]　" & _
							"明細SEQ[" & PI_BdStruct.MEI_SEQ & "]　" & _
							"行種類フラグ[" & CStr(PI_GyoSyuFl) & "])"
					Exit Try

			End Select

			intRetCode = 0

		Catch ex As Exception
			' The StackTrace is built inside the Catch, so frame 0 is this method itself; the
			' message names this class and method, not the place where the exception was thrown.
			Dim st As New StackTrace()
			Dim sf As StackFrame = st.GetFrame(0)

			PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
						sf.GetMethod().ReflectedType.ToString & vbCrLf & _
						sf.GetMethod().Name
		End Try

		Return intRetCode

	End Function
	'@Add 2020/02/19 For税区分変更追加対応 END


	''' <summary>
	''' 売上データボディ削除
	''' </summary>
	''' <param name="PI_KaisyaCd">(INPUT)会社コード</param>
	''' <param name="PI_DataNo">(INPUT)データNo</param>
	''' <param name="PO_ErrMsg">(OUTPUT)エラーメッセージ</param>
	''' <param name="PI_MeiSeq">(INPUT)明細SEQ</param>
	''' <param name="PI_GyoSyuFl">(INPUT)行種類フラグ</param>
	''' <returns>0=正常終了、0以外=異常終了</returns>
	''' <remarks>売上データボディを削除する</remarks>
	''' <history>
	''' <hismst date="2016/02/15">新規作成</hismst>
	''' </history>
	Public Function Delete_D12_URI_BD(ByVal PI_KaisyaCd As String, _
																		ByVal PI_DataNo As Integer, _
																		ByRef PO_ErrMsg As String, _
																		Optional ByVal PI_MeiSeq As Integer = -1, _
																		Optional ByVal PI_GyoSyuFl As Integer = -1) As Integer
		' Same result rule as the update: -255 unless the last Try statement is reached.
		Dim intRetCode As Integer = -255
		Dim com01Ret As Com01Err
		Dim intCount As Integer
		' The statement is built by plain string concatenation rather than a StringBuilder.
		Dim strSQL As String

		Try

			PO_ErrMsg = ""

			strSQL = ""
			strSQL = strSQL & "DELETE FROM D12_URI_BD "
			strSQL = strSQL & "WHERE "
			strSQL = strSQL & " DATA_NO = " & PI_DataNo & " AND "
			' -1 means "no filter" for both optional keys. For example, Delete_D12_URI_BD("01",
			' 100, msg) removes every body row of data number 100 for company "01", and passing
			' PI_MeiSeq 3 removes only that sequence. Each optional clause ends in " AND " so that
			' the company condition always closes the WHERE.
			If PI_MeiSeq <> -1 Then
				strSQL = strSQL & " MEI_SEQ = " & PI_MeiSeq & " AND "
			End If
			If PI_GyoSyuFl <> -1 Then
				strSQL = strSQL & " GYO_SYU_FL = " & PI_GyoSyuFl & " AND "
			End If
			strSQL = strSQL & " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

			' The row count is filled but not checked afterwards.
			com01Ret = m_Com01.RunSql(strSQL, intCount)
			Select Case com01Ret
				Case Com01Err.LockErr
					'ロックエラーの場合
					PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。"
					' The message lists the keys used, and shows [全て] for any optional key left at
					' -1.
					PO_ErrMsg = PO_ErrMsg & vbCrLf & "(売上データボディ　データNo[" & PI_DataNo & "]"
					If PI_MeiSeq <> -1 Then
						PO_ErrMsg = PO_ErrMsg & "　明細SEQ[" & PI_MeiSeq & "]"
					Else
						PO_ErrMsg = PO_ErrMsg & "　明細SEQ[全て]"
					End If
					If PI_GyoSyuFl <> -1 Then
						PO_ErrMsg = PO_ErrMsg & "　行種類フラグ[" & PI_GyoSyuFl & "]"
					Else
						PO_ErrMsg = PO_ErrMsg & "　行種類フラグ[全て]"
					End If
					PO_ErrMsg = PO_ErrMsg & ")"
					Exit Try

				' Unlike the update, deleting zero rows still counts as success and returns 0.
				Case Com01Err.Normal
					'正常の場合、何もしない

				Case Else
					PO_ErrMsg = "売上データボディの更新に失敗しました。"
					PO_ErrMsg = PO_ErrMsg & vbCrLf & "(売上データボディ　データNo[" & PI_DataNo & "]"
					If PI_MeiSeq <> -1 Then
						PO_ErrMsg = PO_ErrMsg & "　明細SEQ[" & PI_MeiSeq & "]"
					Else
						PO_ErrMsg = PO_ErrMsg & "　明細SEQ[全て]"
					End If
					If PI_GyoSyuFl <> -1 Then
						PO_ErrMsg = PO_ErrMsg & "　行種類フラグ[" & PI_GyoSyuFl & "]"
					Else
						PO_ErrMsg = PO_ErrMsg & "　行種類フラグ[全て]"
					End If
					PO_ErrMsg = PO_ErrMsg & ")"
					Exit Try

			End Select

			intRetCode = 0

		Catch ex As Exception
			Dim st As New StackTrace()
			Dim sf As StackFrame = st.GetFrame(0)

			PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
										sf.GetMethod().ReflectedType.ToString & vbCrLf & _
										sf.GetMethod().Name
		End Try

		Return intRetCode

	End Function

	''' <summary>
	''' 売上履歴データヘッダ登録
	''' </summary>
	''' <param name="PI_KaisyaCd">(INPUT)会社コード</param>
	''' <param name="PI_DataNo">(INPUT)データNo</param>
	''' <param name="PI_LogKbn">(INPUT)ログ区分(0=追加 1=変更 2=削除)</param>
	''' <param name="PI_MntYmd">(INPUT)更新日時</param>
	''' <param name="PO_ErrMsg">(OUTPUT)エラーメッセージ</param>
	''' <returns>0=正常終了、0以外=異常終了</returns>
	''' <remarks>売上履歴データヘッダを登録する</remarks>
	''' <history>
	''' <hismst date="2016/02/18">新規作成</hismst>
	''' <hismst date="2021/04/26">赤黒転記No.122</hismst>
	''' </history>
	Public Function Insert_DR11_URI_HD_LOG(ByVal PI_KaisyaCd As String, _
											   ByVal PI_DataNo As Integer, _
											   ByVal PI_LogKbn As genmLogKbn, _
											   ByVal PI_MntYmd As String, _
											   ByRef PO_ErrMsg As String) As Integer
		' Same result rule as the other methods: -255 unless the last Try statement is reached.
		Dim intRetCode As Integer = -255
		Dim com01Ret As Com01Err
		Dim intCount As Integer
		Dim strSQL As New StringBuilder

		Try

			PO_ErrMsg = ""

			strSQL.Length = 0
			' INSERT … SELECT copies the header row straight from D11_URI_HD. The two column lists
			' are matched by position, so a column added to one list must be added to the other at
			' the same place.
			strSQL.AppendLine("INSERT INTO DR11_URI_HD_LOG (")
			strSQL.AppendLine(" KAISYA_CD, ")
			strSQL.AppendLine(" DATA_NO, ")
			strSQL.AppendLine(" DEN_NO, ")
			strSQL.AppendLine(" JDATA_NO, ")
			strSQL.AppendLine(" JYU_NO, ")
			strSQL.AppendLine(" JMEI_SEQ, ")
			strSQL.AppendLine(" SYUKKA_DATA_NO, ")
			strSQL.AppendLine(" SETL_YMD, ")
			strSQL.AppendLine(" MON_SIMYMD, ")
			strSQL.AppendLine(" DEN_YMD, ")
			strSQL.AppendLine(" SIME_YMD, ")
			strSQL.AppendLine(" SIME_YMD_INIT, ")
			strSQL.AppendLine(" KEIJO_FL, ")
			strSQL.AppendLine(" SEQSK_CD, ")
			strSQL.AppendLine(" TOKSK_CD, ")
			strSQL.AppendLine(" TOKSK_NM1, ")
			strSQL.AppendLine(" TOKSK_NM2, ")
			strSQL.AppendLine(" GENBA_CD, ")
			strSQL.AppendLine(" GENBA_NM1, ")
			strSQL.AppendLine(" GENBA_NM2, ")
			strSQL.AppendLine(" TELNO, ")
			strSQL.AppendLine(" GOTANTOU, ")
			strSQL.AppendLine(" GENKAKE_FL, ")
			strSQL.AppendLine(" SIME_TYPE, ")
			strSQL.AppendLine(" TAX_PROC_FL, ")
			strSQL.AppendLine(" START_YMD, ")
			strSQL.AppendLine(" HAIT_YMD, ")
			strSQL.AppendLine(" HAIT_TIME, ")
			strSQL.AppendLine(" HENK_YMD, ")
			strSQL.AppendLine(" HENK_DATA_NO, ")
			strSQL.AppendLine(" KEIZOKU_FL, ")
			strSQL.AppendLine(" RENTAL_FL, ")
			strSQL.AppendLine(" TOKSK_TNO, ")
			strSQL.AppendLine(" TAN_CD, ")
			strSQL.AppendLine(" BUKA_CD, ")
			strSQL.AppendLine(" JIGYOU_CD, ")
			strSQL.AppendLine(" KENMEI, ")
			strSQL.AppendLine(" TEKI_CD, ")
			strSQL.AppendLine(" TEKI_NM, ")
			strSQL.AppendLine(" MEMO, ")
			strSQL.AppendLine(" CHECK_FL, ")
			strSQL.AppendLine(" DEN_FL, ")
			strSQL.AppendLine(" OKURI_FL, ")
			strSQL.AppendLine(" RABEL_FL, ")
			strSQL.AppendLine(" TOKSK_KESSAN_FL, ")
			strSQL.AppendLine(" KESSAN_SETL_YMD, ")
			strSQL.AppendLine(" TENSO_FL, ")
			strSQL.AppendLine(" SEIQ_FL, ")
			strSQL.AppendLine(" IMPORT_FL, ")
			strSQL.AppendLine(" TOTAL_KIN, ")
			strSQL.AppendLine(" LINE_CNT, ")
			strSQL.AppendLine(" LOG_FL, ")
			strSQL.AppendLine(" MNT_PG_ID, ")
			strSQL.AppendLine(" MNT_PC_NM, ")
			strSQL.AppendLine(" TRK_YMD, ")
			strSQL.AppendLine(" MNT_YMD, ")
			strSQL.AppendLine(" CHG_YMD, ")
			strSQL.AppendLine(" INPMAN, ")
			strSQL.AppendLine(" CNTER ")
			strSQL.AppendLine(") ")

			' If no header matches the data number and company, the SELECT yields no row and
			' nothing is inserted; the status is not checked against a count, so the method can
			' still return 0.
			strSQL.AppendLine("SELECT ")
			strSQL.AppendLine(" UH.KAISYA_CD, ")
			strSQL.AppendLine(" UH.DATA_NO, ")
			strSQL.AppendLine(" UH.DEN_NO, ")
			strSQL.AppendLine(" UH.JDATA_NO, ")
			strSQL.AppendLine(" UH.JYU_NO, ")
			strSQL.AppendLine(" UH.JMEI_SEQ, ")
			strSQL.AppendLine(" UH.SYUKKA_DATA_NO, ")
			strSQL.AppendLine(" UH.SETL_YMD, ")
			strSQL.AppendLine(" UH.MON_SIMYMD, ")
			strSQL.AppendLine(" UH.DEN_YMD, ")
			strSQL.AppendLine(" UH.SIME_YMD, ")
			strSQL.AppendLine(" UH.SIME_YMD_INIT, ")
			strSQL.AppendLine(" UH.KEIJO_FL, ")
			strSQL.AppendLine(" UH.SEQSK_CD, ")
			strSQL.AppendLine(" UH.TOKSK_CD, ")
			strSQL.AppendLine(" UH.TOKSK_NM1, ")
			strSQL.AppendLine(" UH.TOKSK_NM2, ")
			strSQL.AppendLine(" UH.GENBA_CD, ")
			strSQL.AppendLine(" UH.GENBA_NM1, ")
			strSQL.AppendLine(" UH.GENBA_NM2, ")
			strSQL.AppendLine(" UH.TELNO, ")
			strSQL.AppendLine(" UH.GOTANTOU, ")
			strSQL.AppendLine(" UH.GENKAKE_FL, ")
			strSQL.AppendLine(" UH.SIME_TYPE, ")
			strSQL.AppendLine(" UH.TAX_PROC_FL, ")
			strSQL.AppendLine(" UH.START_YMD, ")
			strSQL.AppendLine(" UH.HAIT_YMD, ")
			strSQL.AppendLine(" UH.HAIT_TIME, ")
			strSQL.AppendLine(" UH.HENK_YMD, ")
			strSQL.AppendLine(" UH.HENK_DATA_NO, ")
			strSQL.AppendLine(" UH.KEIZOKU_FL, ")
			strSQL.AppendLine(" UH.RENTAL_FL, ")
			strSQL.AppendLine(" UH.TOKSK_TNO, ")
			strSQL.AppendLine(" UH.TAN_CD, ")
			strSQL.AppendLine(" UH.BUKA_CD, ")
			strSQL.AppendLine(" UH.JIGYOU_CD, ")
			strSQL.AppendLine(" UH.KENMEI, ")
			strSQL.AppendLine(" UH.TEKI_CD, ")
			strSQL.AppendLine(" UH.TEKI_NM, ")
			strSQL.AppendLine(" UH.MEMO, ")
			strSQL.AppendLine(" UH.CHECK_FL, ")
			strSQL.AppendLine(" UH.DEN_FL, ")
			strSQL.AppendLine(" UH.OKURI_FL, ")
			strSQL.AppendLine(" UH.RABEL_FL, ")
			strSQL.AppendLine(" UH.TOKSK_KESSAN_FL, ")
			strSQL.AppendLine(" UH.KESSAN_SETL_YMD, ")

			'赤黒転記No.122 Upd
			If PI_LogKbn = genmLogKbn.Delete Then
				If gunyAKAKUROTENKI_KBN = genmAkakuroTenkiKbn.Ari Then
					strSQL.AppendLine(" (CASE UH.TENSO_FL ")
					strSQL.AppendLine("   WHEN " & CStr(1) & " THEN " & CStr(2) & " ")
					strSQL.AppendLine("   ELSE UH.TENSO_FL ")
					strSQL.AppendLine("  END) AS TENSO_FL, ")
				Else
					strSQL.AppendLine(" UH.TENSO_FL, ")
				End If
			Else
				strSQL.AppendLine(" UH.TENSO_FL, ")
			End If

			strSQL.AppendLine(" UH.SEIQ_FL, ")
			strSQL.AppendLine(" UH.IMPORT_FL, ")
			strSQL.AppendLine(" UH.TOTAL_KIN, ")
			strSQL.AppendLine(" UH.LINE_CNT, ")
			' LOG_FL receives the numeric value of PI_LogKbn as a quoted string, because CStr on
			' an enum yields its number.
			strSQL.AppendLine(" '" & CStr(PI_LogKbn) & "', ")
			strSQL.AppendLine(" 'DL18', ")
			' The program id and terminal name are written the same way as in the body update:
			' fixed 'DL18' and the global gstrTanmatuName.
			strSQL.AppendLine(" '" & Replace(gstrTanmatuName, "'", "''") & "', ")
			' TRK_YMD is kept from the header, while the next two columns, MNT_YMD and CHG_YMD,
			' take PI_MntYmd.
			strSQL.AppendLine(" UH.TRK_YMD, ")
			strSQL.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")
			strSQL.AppendLine(" '" & Replace(PI_MntYmd, "'", "''") & "', ")

			'赤黒転記No.122 Upd
			If PI_LogKbn = genmLogKbn.Delete Then
				' A Delete entry records the current global gstrInpMan as the input person; other
				' kinds keep the header's INPMAN.
				strSQL.AppendLine(" '" & Replace(gstrInpMan, "'", "''") & "', ")
			Else
				strSQL.AppendLine(" UH.INPMAN, ")
			End If

			' CNTER is copied from the header as it stands, without being raised.
			strSQL.AppendLine(" UH.CNTER ")

			strSQL.AppendLine("FROM ")
			strSQL.AppendLine(" D11_URI_HD AS UH ")

			strSQL.AppendLine("WHERE ")

			strSQL.AppendLine(" UH.DATA_NO = " & PI_DataNo & " AND ")

			strSQL.AppendLine(" UH.KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' ")

			'@Upd 2017/04/19 連絡No.1187 人事異動対応 START
			com01Ret = m_Com01.RunSql(strSQL.ToString, intCount)
			'@Upd 2017/04/19 連絡No.1187 人事異動対応 END

			Select Case com01Ret
				Case Com01Err.PrKeyErr
					' Raised when the log table already holds a row with the same primary key; the
					' message gives the data number and PI_MntYmd to identify the attempt.
					PO_ErrMsg = _
										"既に同じ主キーをもつデータが登録されているため、登録できませんでした。" & vbCrLf & _
										"(売上履歴データヘッダ　" & _
										"データNo[" & PI_DataNo & "]　" & _
										"更新日時[" & PI_MntYmd & "])"
					Exit Try

				Case Com01Err.LockErr
					'ロックエラーの場合
					PO_ErrMsg = _
											"他で処理中のため、追加処理ができませんでした。" & vbCrLf & _
											"(売上履歴データヘッダ　" & _
											"データNo[" & PI_DataNo & "]　" & _
											"更新日時[" & PI_MntYmd & "])"
					Exit Try

				' Normal needs no row-count check here, so success depends only on the status
				' code.
				Case Com01Err.Normal
					'正常の場合、何もしない

				Case Else
					PO_ErrMsg = _
									"売上履歴データヘッダの追加に失敗しました。" & vbCrLf & _
									"(売上履歴データヘッダ　" & _
									"データNo[" & PI_DataNo & "]　" & _
									"更新日時[" & PI_MntYmd & "])"
					Exit Try

			End Select


			intRetCode = 0

		Catch ex As Exception
			Dim st As New StackTrace()
			Dim sf As StackFrame = st.GetFrame(0)

			' As in the other methods, frame 0 of a StackTrace made in the Catch reports this
			' method's own type and name.
			PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
											sf.GetMethod().ReflectedType.ToString & vbCrLf & _
											sf.GetMethod().Name
		End Try

		Return intRetCode

	End Function

End Class
