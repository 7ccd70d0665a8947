' Writes sales slips to the database inside one transaction. WriteFromList walks a list of slip
' headers and sends each one to the insert, update or delete routine chosen by its KousinSiji,
' using the _IkkatuZei variant when DEN_NO is 999999999. InsertOneDenpyo checks the slip date,
' numbers the slip, locks and updates the linked order and customer records, writes each detail
' line with its shipment record, then writes the header and related tables. Both take
' PI_CanCommit: when True they open, commit or roll back the transaction on m_Com01 themselves,
' and the routines they call get False so all writes share the outer transaction. SetToStructBd2
' copies one DataRow into a gtypUriBd2 detail-line structure.
Imports VBReport
Imports GrapeCity.Win.Editors
Imports FarPoint.Win.Spread
Imports GrapeCity.Spreadsheet
Imports FarPoint.Win.Spread.CellType
Imports FarPoint.Win.Spread.CellType.ComboBoxCellType
Imports System.Reflection
Imports FarPoint.Win
Imports FKCom.Db

Partial Public Class CLS_D11_Uri

    '''-----------------------------------------------------------------------
    '''　<summary>
    '''  	売上伝票を登録する。
    '''  </summary>                             
    '''　<param name="PI_HdList">[IN]売上伝票ヘッダ情報のリスト</param>
    '''　<param name="PI_MntYmd">[IN]処理年月日</param>        
    '''　<param name="PI_CanCommit">[IN]トランザクションを自動でCommitするかを表すフラグ</param>
    '''　<param name="PO_ErrMsg">[OUT]エラーメッセージ</param>        
    '''　<returns>   0:正常終了
    '''            -255:内部エラー
    '''            <see cref="FKDef.enmRtnButukari">FKDef.enmRtnButukari</see>
    ''' </returns>
    '''-----------------------------------------------------------------------
    Public Function WriteFromList(ByRef PI_HdList As List(Of gtypUriHd), ByVal PI_MntYmd As String, ByVal PI_CanCommit As Boolean, ByRef PO_ErrMsg As String, ByRef PO_SaiWrnMsg As String, Optional ByVal PI_AutoUpdate_JyuSyukkaFl As Boolean = True) As Integer

        ' The function value starts at -255, so every Exit Function below, and the Catch path,
        ' reports an internal error unless a Return sets another value.
        WriteFromList = -255

        Dim iRet As Integer

        ' True only between a successful BeginTrans here and the Commit; the Finally block rolls
        ' back while it is True, so an early exit or an exception undoes every slip written so
        ' far.
        Dim isCommited As Boolean = False

        Try

            PO_ErrMsg = ""

            ' A null or empty list counts as success, and no transaction is opened.
            If PI_HdList Is Nothing Then Return 0
            If PI_HdList.Count = 0 Then Return 0

            ' When PI_CanCommit is False the caller owns the transaction, and this function
            ' neither commits nor rolls back.
            If PI_CanCommit = True Then
                If m_Com01.BeginTrans() <> 0 Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Return WriteFromList
                End If
                isCommited = True
            End If

            ' Slips are processed in list order, and each routine is called with commit False so
            ' all of them join this transaction; the first failure stops the loop, leaving later
            ' slips untouched and, under PI_CanCommit, rolling back earlier ones.
            For i = 0 To PI_HdList.Count - 1
                Dim kousiji_ As enmKouSiji = PI_HdList(i).KousinSiji
                Select Case kousiji_

                    Case enmKouSiji.Add
                        ' DEN_NO 999999999 routes to the _IkkatuZei routines; InsertOneDenpyo
                        ' itself rejects that value.
                        If PI_HdList(i).DEN_NO = 999999999 Then
                            iRet = InsertOneDenpyo_IkkatuZei(PI_HdList(i), PI_MntYmd, False, PO_ErrMsg, PO_SaiWrnMsg, True)
                        Else
                            ' InsertOneDenpyo clears PO_SaiWrnMsg on entry, so after several adds
                            ' the warning holds only what the latest call left.
                            iRet = InsertOneDenpyo(PI_HdList(i), PI_MntYmd, False, PO_ErrMsg, PO_SaiWrnMsg, PI_AutoUpdate_JyuSyukkaFl, True)
                        End If
                        ' For adds, every non-zero result, -100 included, ends with the -255
                        ' function value, while update and delete below pass some codes through.
                        If iRet <> 0 Then
                            Exit Function
                        End If

                    Case enmKouSiji.Upd
                        If PI_HdList(i).DEN_NO = 999999999 Then
                            iRet = UpdateOneDenpyo_IkkatuZei(PI_HdList(i), PI_MntYmd, False, PO_ErrMsg, True)
                        Else
                            iRet = UpdateOneDenpyo(PI_HdList(i), PI_MntYmd, False, PO_ErrMsg, PI_AutoUpdate_JyuSyukkaFl, True, False, True)
                        End If
                        ' -100, -150 and -255 are returned as they are; any other non-zero code
                        ' reaches Exit Function and yields -255, and both paths still run the
                        ' Finally rollback.
                        Select Case iRet
                            Case -150, -100
                                Return iRet
                            Case -255
                                Return iRet
                            Case 0
                            Case Else
                                Exit Function
                        End Select

                    Case enmKouSiji.Del
                        If PI_HdList(i).DEN_NO = 999999999 Then
                            iRet = DeleteOneDenpyo_IkkatuZei(PI_HdList(i), PI_MntYmd, False, PO_ErrMsg, True)
                        Else
                            iRet = DeleteOneDenpyo(PI_HdList(i), PI_MntYmd, False, PO_ErrMsg, PI_AutoUpdate_JyuSyukkaFl, True)
                        End If
                        Select Case iRet
                            Case -150, -100
                                Return iRet
                            Case -255
                                Return iRet
                            Case 0
                            Case Else
                                Exit Function
                        End Select
                End Select
            Next

            ' Commit clears isCommited so the Finally block does not roll back work that is
            ' already committed.
            If PI_CanCommit = True Then
                m_Com01.Commit()
                isCommited = False
            End If

            Return 0

        Catch ex As Exception

            ' GetFrame(0) of a new StackTrace is the frame of this method, not the place where the
            ' exception was thrown, so the message names WriteFromList's class and name; the
            ' function then falls through and returns -255.
            Dim sf As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                sf.GetMethod.ReflectedType.ToString & vbCrLf &
                sf.GetMethod.Name

        Finally

            If PI_CanCommit = True Then
                If isCommited = True Then
                    m_Com01.RollBack()
                    isCommited = False
                End If
            End If

        End Try

        Return WriteFromList

    End Function
#Region "一伝票を登録する"
    '''-----------------------------------------------------------------------
    '''　<summary>
    '''  	１伝票を登録する。
    '''  </summary>                             
    '''　<param name="PI_HdStruct">[IN]指定明細データ</param>
    '''　<param name="PI_MntYmd">[IN]処理年月日</param>        
    '''　<param name="PI_CanCommit">[IN]トランザクションを自動でCommitするかを表すフラグ</param>
    '''　<param name="PO_ErrMsg">[OUT]エラーメッセージ</param>        
    '''　<returns>   0:正常終了
    '''            -255:内部エラー
    '''            <see cref="FKDef.enmRtnButukari">FKDef.enmRtnButukari</see>
    ''' </returns>
    '''-----------------------------------------------------------------------
    Public Function InsertOneDenpyo(ByRef PI_HdStruct As gtypUriHd, _
            ByVal PI_MntYmd As String, ByVal PI_CanCommit As Boolean, ByRef PO_ErrMsg As String, ByRef PO_SaiWrnMsg As String, _
            Optional ByVal PI_AutoUpdate_JyuSyukkaFl As Boolean = True, _
            Optional ByVal PI_JyuLock As Boolean = True,
            Optional ByVal PI_SokudenMark As Decimal = 0, _
            Optional ByVal PI_SeiqKakuteiChk As Boolean = True) As Integer


        ' This value is never reassigned, so Exit Function, exceptions and every Return
        ' InsertOneDenpyo all give -255.
        InsertOneDenpyo = -255

        Dim iRet As Integer

        Dim KihonLine As New gtypUriBd

        Dim isCommited As Boolean = False

        ' MakeJyuUpdList fills this with the order headers (JDATA_NO and CNTER) that this slip
        ' touches; they are locked and updated only after the transaction starts.
        Dim Updated_D06Data As New List(Of typJyuUpd)

        Try

            PO_ErrMsg = ""
            ' Both outputs are cleared on entry, so a caller sees only the messages from this
            ' call.
            PO_SaiWrnMsg = ""

            ' This value is reserved for the bulk consumption-tax slip handled by
            ' InsertOneDenpyo_IkkatuZei; the check runs before anything is locked or written.
            If PI_HdStruct.DEN_NO = 999999999 Then
                PO_ErrMsg = "請求時一括消費税伝票の追加処理をこの関数で行うことはできません。" & vbCrLf _
                            & "InsertOneDenpyo_IkkatuZei関数の方を利用してください。" & vbCrLf _
                            & "（PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf _
                            & vbCrLf & "<CLS_D11_Uri.InsertOneDenpyo関数>"
                Return InsertOneDenpyo
            End If

            '2018-10-10 INP_MIN_YMD ADD -- start --
            If Trim(FK01.gunyINP_MIN_YMD) <> "" Then
                ' Each bound is optional, and a blank bound skips its check; DEN_YMD is compared
                ' with the bounds as strings, and a date equal to either bound is accepted.
                If FK01.gunyINP_MIN_YMD > PI_HdStruct.DEN_YMD Then
                    PO_ErrMsg = "伝票日付には、入力可能年月日自(" + Com06.ToYMDFormat(FK01.gunyINP_MIN_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) + ")以降の日付のみ指定可能です。"
                    Return InsertOneDenpyo
                End If
            End If
            If Trim(FK01.gunyINP_MAX_YMD) <> "" Then
                If PI_HdStruct.DEN_YMD > FK01.gunyINP_MAX_YMD Then
                    PO_ErrMsg = "伝票日付には、入力可能年月日至(" + Com06.ToYMDFormat(FK01.gunyINP_MAX_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) + ")以下の日付のみ指定可能です。"
                    Return InsertOneDenpyo
                End If
            End If
            '2018-10-10 INP_MIN_YMD ADD -- end --

            iRet = MakeJyuUpdList(enmKouSiji.Add, PI_HdStruct, Updated_D06Data, PO_ErrMsg)
            ' MakeJyuUpdList runs before the transaction begins, so its -100 is returned with
            ' nothing to roll back; any other failure gives -255.
            Select Case iRet
                Case -100
                    Return -100
                Case 0
                Case Else
                    Exit Function
            End Select

            If PI_CanCommit = True Then
                If m_Com01.BeginTrans() <> 0 Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Return InsertOneDenpyo
                End If
                isCommited = True
            End If

            Dim SaibanInfo As New FKDef.typSaiban

            ' Numbering runs inside the transaction. DATA_NO always takes the new number, but
            ' DEN_NO is replaced only when SAIBANHOU is not Nyuryoku; otherwise the caller's
            ' DEN_NO is kept. SaibanInfo is read again at the end for the range warning.
            iRet = FK01.FK01_GetSaiban(True, "5", PI_HdStruct.DEN_YMD, SaibanInfo.SAIBANHOU, SaibanInfo.DATA_NO, _
                                 SaibanInfo.DEN_NO, PO_ErrMsg, SaibanInfo.MIN_NO, SaibanInfo.MAX_NO)

            If iRet <> 0 Then
                Return InsertOneDenpyo
            Else
                PI_HdStruct.DATA_NO = SaibanInfo.DATA_NO
                If SaibanInfo.SAIBANHOU <> FKDef.genmSaibanHou.Nyuryoku Then
                    PI_HdStruct.DEN_NO = SaibanInfo.DEN_NO
                End If
            End If

            ' Each order header from MakeJyuUpdList is locked with the counter it was read with
            ' and then updated. -100 and -150 from the lock are passed through, and the Finally
            ' block rolls back anything already written. With PI_JyuLock False the list is built
            ' but neither locked nor updated.
            If PI_JyuLock = True Then
                For s = 0 To Updated_D06Data.Count - 1
                    iRet = Lock_D06_JYU_HD(PI_HdStruct.KAISYA_CD, Updated_D06Data(s).JDATA_NO, PO_ErrMsg, Updated_D06Data(s).CNTER)
                    Select Case iRet
                        Case -100, -150
                            Return iRet
                        Case -255
                            Return iRet
                        Case 0
                        Case Else
                            Exit Function
                    End Select
                    iRet = Update_D06_JYU_HD(PI_HdStruct.KAISYA_CD, Updated_D06Data(s).JDATA_NO, PO_ErrMsg)
                    If iRet <> 0 Then Return InsertOneDenpyo
                Next
            End If

            ' The customer record is locked in every case; SIME_YMD is passed only for slips with
            ' KEIJO_FL Sumi while PI_SeiqKakuteiChk is on, and an empty string otherwise.
            If PI_HdStruct.KEIJO_FL = FKDef.genmKeijoFl.Sumi AndAlso PI_SeiqKakuteiChk <> False Then
                iRet = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, PI_HdStruct.SIME_YMD)

            Else
                iRet = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, "")
            End If

            Select Case iRet
                Case -100, -150
                    Return iRet
                Case -255
                    Return iRet
                Case 0
                Case Else
                    Exit Function
            End Select

            ' When PI_SeiqKakuteiChk is off, iRet still holds the 0 from the lock, so the test
            ' below passes without any update.
            If PI_HdStruct.SIME_TYPE <> FKDef.genmSimeType.Tudo Then
                If PI_SeiqKakuteiChk Then
                    iRet = Update_M32_TOKSK_SimegoOnly(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD, PI_MntYmd, PO_ErrMsg)
                End If
                If iRet <> 0 Then Return InsertOneDenpyo
            End If

            ' Only lines marked Add are written; lines with any other KousinSiji are left as they
            ' are.
            For i = 0 To PI_HdStruct.Bd.Count - 1
                KihonLine = PI_HdStruct.Bd(i)
                Dim kousiji_ As enmKouSiji = KihonLine.KousinSiji

                Select Case kousiji_

                    Case enmKouSiji.Add

                        ' A shipment record is made only for lines whose class from
                        ' FK07_ReturnHinSyuBnr is below 101 and that point to an order line
                        ' (JMEI_SEQ > 0).
                        If FK07.FK07_ReturnHinSyuBnr(m_hinsyuAll, KihonLine.HIN_SYU_CD) < 101 Then
                            If KihonLine.JMEI_SEQ > 0 Then '2018-04-19
                                ' With PI_AutoUpdate_JyuSyukkaFl on, the order line's shipped flag
                                ' is set from the slip line first, and then the order header's
                                ' all-shipped flag is updated.
                                If PI_AutoUpdate_JyuSyukkaFl = True Then
                                    iRet = Update_D07_JYU_BD(PI_HdStruct.KAISYA_CD, KihonLine.JDATA_NO, KihonLine.JMEI_SEQ, KihonLine.SYUKKA_FL, PI_MntYmd, PO_ErrMsg)
                                    If iRet <> 0 Then Return InsertOneDenpyo
                                    iRet = Update_D06_JYU_HD_SyukkaAllFl(PI_HdStruct.KAISYA_CD, KihonLine.JDATA_NO, PI_MntYmd, PO_ErrMsg)
                                    If iRet <> 0 Then Return InsertOneDenpyo
                                End If
                                Dim SyukkaDataNo As Integer
                                ' The shipment record gets its own new number, and its URI_DATA_NO
                                ' links it back to this slip through the DATA_NO taken earlier.
                                iRet = FK01.FK01_GetSaiban_Oya(True, "B", Nothing, SyukkaDataNo, PO_ErrMsg, 0, 0)
                                If iRet <> 0 Then Return InsertOneDenpyo
                                Dim Sytukka As New gtypJyuSyukka
                                Sytukka.Initialize()
                                Sytukka.KAISYA_CD = PI_HdStruct.KAISYA_CD
                                Sytukka.SYUKKA_DATA_NO = SyukkaDataNo
                                Sytukka.JDATA_NO = KihonLine.JDATA_NO
                                Sytukka.JYU_NO = KihonLine.JYU_NO
                                Sytukka.JMEI_SEQ = KihonLine.JMEI_SEQ
                                Sytukka.URI_DATA_NO = PI_HdStruct.DATA_NO
                                Sytukka.MEI_SEQ = KihonLine.MEI_SEQ
                                Sytukka.URI_SUR = KihonLine.SUR
                                Sytukka.URI_KIN = KihonLine.KIN
                                Sytukka.START_YMD = PI_HdStruct.START_YMD
                                Sytukka.HAIT_YMD = PI_HdStruct.HAIT_YMD
                                Sytukka.TOKSK_CD = PI_HdStruct.TOKSK_CD
                                Sytukka.GENBA_CD = PI_HdStruct.GENBA_CD
                                Sytukka.DENKU_CD = "B10"
                                Sytukka.SOUKO_CD = KihonLine.SOUKO_CD
                                Sytukka.HIN_CD = KihonLine.HIN_CD
                                Sytukka.HIN_NM1 = KihonLine.HIN_NM1
                                Sytukka.KIKAKU = KihonLine.KIKAKU
                                Sytukka.HIN_SYU_CD = KihonLine.HIN_SYU_CD
                                Sytukka.TANKA = KihonLine.TANKA
                                Sytukka.GENTANKA = KihonLine.GENTANKA
                                Sytukka.SOKUDEN_MARK = PI_SokudenMark
                                ' Every shipment row created here starts with DEN_FL NotComplete
                                ' and carries PI_SokudenMark, which defaults to 0.
                                Sytukka.DEN_FL = FKDef.genmDenFl.NotComplete

                                iRet = Insert_D08_JYU_SYUKKA(Sytukka, PI_MntYmd, PO_ErrMsg)
                                If iRet <> 0 Then Return InsertOneDenpyo

                                ' The shipment number is kept on the line copy, which is written
                                ' back to PI_HdStruct.Bd(i) at the end of the iteration.
                                KihonLine.SYUKKA_DATA_NO = SyukkaDataNo
                            End If '2018-04-19
                        End If
                        ' When the header carries a shipment number, lines in the three rental
                        ' classes get their off date updated; only a negative result stops the
                        ' slip, so positive codes from Update_OffYmd are tolerated.
                        If PI_HdStruct.SYUKKA_DATA_NO <> 0 Then
                            Select Case FK07.FK07_ReturnHinSyuBnr(m_hinsyuAll, KihonLine.HIN_SYU_CD)
                                Case FKDef.genmHinSyuBnr.Rent_Higime, _
                                        FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew, _
                                        FKDef.genmHinSyuBnr.Rent_TukigimeKirikae
                                    iRet = Update_OffYmd(PI_HdStruct.SYUKKA_DATA_NO, KihonLine, PI_MntYmd, PO_ErrMsg)
                                    If iRet < 0 Then Return InsertOneDenpyo
                            End Select
                        End If

                        ' The main detail row is written first; the KihonLine and HosyoLine
                        ' sub-rows follow only when their own KousinSiji is Add.
                        iRet = Insert_D12_URI_BD_NrmLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, KihonLine, PI_MntYmd, PO_ErrMsg)
                        If iRet <> 0 Then Return InsertOneDenpyo

                        Select Case KihonLine.KihonLine.KousinSiji
                            Case enmKouSiji.Add
                                iRet = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, KihonLine, FKDef.genmGyoSyuFl.KihonLine, KihonLine.KihonLine, PI_MntYmd, PO_ErrMsg)
                                If iRet <> 0 Then Return InsertOneDenpyo
                        End Select

                        Select Case KihonLine.HosyoLine.KousinSiji
                            Case enmKouSiji.Add
                                iRet = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, KihonLine, FKDef.genmGyoSyuFl.HosyoLine, KihonLine.HosyoLine, PI_MntYmd, PO_ErrMsg)
                                If iRet <> 0 Then Return InsertOneDenpyo
                        End Select
                End Select

                ' Writes the changed copy back, so the caller, which holds PI_HdStruct ByRef, sees
                ' the new SYUKKA_DATA_NO.
                PI_HdStruct.Bd(i) = KihonLine

            Next

            ' The header and the R11 and R31 rows are written only after all detail rows, and all
            ' of them are keyed by the DATA_NO numbered above.
            iRet = Insert_D11_URI_HD(PI_HdStruct, PI_MntYmd, PO_ErrMsg)
            If iRet <> 0 Then Return InsertOneDenpyo

            iRet = Insert_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            If iRet <> 0 Then Return InsertOneDenpyo

            ' The billing record is written only for slips with closing type Tuki (0), as UpdateOneDenpyo does.
            If PI_HdStruct.SIME_TYPE = FKDef.genmSimeType.Tuki Then
                iRet = Insert_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
                If iRet <> 0 Then Return InsertOneDenpyo
            End If

            iRet = Insert_R31_SOUKO_HIN_Hanbai(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            If iRet <> 0 Then Return InsertOneDenpyo

            Dim HinCnt As Integer
            ' Lines with a non-blank KIKAKU also refresh that item through
            ' FK01_Update_M57_TANPIN_SoukoNow; lines with a blank KIKAKU are skipped.
            For HinCnt = 0 To PI_HdStruct.Bd.Count - 1
                If PI_HdStruct.Bd(HinCnt).KIKAKU <> "" Then
                    iRet = FK01.FK01_Update_M57_TANPIN_SoukoNow(PI_HdStruct.Bd(HinCnt).HIN_CD, PI_HdStruct.Bd(HinCnt).KIKAKU, PO_ErrMsg, "", 0)
                    If iRet <> 0 Then Return InsertOneDenpyo
                End If
            Next

            ' The collection-schedule data is rebuilt only when AutoMake_KaisyuYoteiData is
            ' ReMake, using the total and the master record that the caller placed on the header.
            If PI_HdStruct.AutoMake_KaisyuYoteiData = enmAutoMakeKaisyuYotei.ReMake Then
                iRet = InsertKaisyuYoteiDataToDB(PI_HdStruct.KAISYA_CD, _
                                                  PI_HdStruct.SEQSK_CD, _
                                                    PI_HdStruct.SIME_YMD, _
                                                        PI_HdStruct.GokeiKin_for_KaisyuYoteiData, _
                                                            PI_HdStruct.KaisyuMstRec, _
                                                                PI_MntYmd, _
                                                                    False, _
                                                                        PO_ErrMsg, _
                                                                            PI_HdStruct.DATA_NO, _
                                                                                0)
                If iRet <> 0 Then Return InsertOneDenpyo

            End If

            '履歴ファイル更新
            If FK01.gunyRIREKI_KBN = FKDef.genmRirekiKbn.Yes Then

                ' Log rows are written only when gunyRIREKI_KBN is Yes: the header first, then all
                ' detail rows, both tagged Insert.
                iRet = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Insert, PI_MntYmd, PO_ErrMsg)
                If iRet <> 0 Then Return InsertOneDenpyo
                iRet = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Insert, PI_MntYmd, PO_ErrMsg)
                If iRet <> 0 Then Return InsertOneDenpyo

            End If

            '現場が入力された時は使用区分を確認する。
            If PI_HdStruct.GENBA_CD.Trim <> "" Then
                ' The site check runs after every write but before Commit, so a missing or
                ' disabled site ends with -255 and the Finally block rolls back the whole slip. A
                ' return of 15 is reported as a deleted site, and any other non-zero value as a
                ' failed lookup.
                iRet = FK02.FK02_Search_Genba(PI_HdStruct.TOKSK_CD, PI_HdStruct.GENBA_CD, False, FK02.FK02Siyokbn.SiyoAll)
                If iRet <> 0 Then
                    If iRet = 15 Then
                        PO_ErrMsg = "現場が既に削除されています。得意先コード[" + PI_HdStruct.TOKSK_CD + "]、現場コード[" + PI_HdStruct.GENBA_CD + "]"
                    Else
                        PO_ErrMsg = "現場マスタの存在チェックに失敗しました。得意先コード[" + PI_HdStruct.TOKSK_CD + "]、現場コード[" + PI_HdStruct.GENBA_CD + "]"
                    End If
                    Exit Function
                End If
                ' A site that is found is accepted only when the SIYO_KBN left in
                ' FK02.gusrFK02_Genba is SiyoOn.
                If FK02.gusrFK02_Genba.SIYO_KBN <> FKDef.genmSiyoKbn.SiyoOn Then
                    PO_ErrMsg = "現場の使用区分が「使用する」ではないため、売上伝票を登録できません。得意先コード[" + PI_HdStruct.TOKSK_CD + "]、現場コード[" + PI_HdStruct.GENBA_CD + "]"
                    Exit Function
                End If
            End If

            ' Under PI_CanCommit this commit ends the slip's transaction; the warning below does
            ' not change the result.
            If PI_CanCommit = True Then
                m_Com01.Commit()
                isCommited = False
            End If

            '５００００番を切ったら採番回数の警告
            If SaibanInfo.MAX_NO <> 0 AndAlso SaibanInfo.MAX_NO - SaibanInfo.DATA_NO < 50000 Then
                PO_SaiWrnMsg = "*** 警告 ***" & vbCrLf & vbCrLf _
                    & "伝票分類＝売上のデータNoが、" & vbCrLf _
                    & "あと " & Format(SaibanInfo.MAX_NO - SaibanInfo.DATA_NO, "#,##0") & " 件で採番範囲の上限に達します。" & vbCrLf _
                    & vbCrLf _
                    & "システム担当者に連絡して下さい。"
            End If

            Return 0

        Catch ex As Exception

            ' As in WriteFromList, the message names this method's own class and name; after the
            ' Finally rollback, execution falls through and returns -255.
            Dim sf As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        sf.GetMethod.ReflectedType.ToString & vbCrLf & _
                        sf.GetMethod.Name

        Finally

            If PI_CanCommit = True Then
                If isCommited = True Then
                    m_Com01.RollBack()
                    isCommited = False
                End If
            End If

        End Try

        Return InsertOneDenpyo

    End Function
#End Region

#Region "一般明細行をSET"
    ''' <summary>
    ''' Fills a gtypUriBd2 from one row: Initialize resets it, ExistLine marks it as present, and
    ''' CType converts each column, so every listed column must exist and hold a non-null value or
    ''' an exception is thrown. String columns are trimmed, and the counter comes from the Bd_CNTER
    ''' column.
    ''' </summary>
    Private Sub SetToStructBd2(ByRef PI_dr As DataRow, _
                               ByRef PO_Bd2Struct As gtypUriBd2)

        '一般明細行
        PO_Bd2Struct.Initialize()

        '存在フラグ
        PO_Bd2Struct.ExistLine = True

        '消費税コード
        PO_Bd2Struct.KAZEI_CD = CType(PI_dr.Item("KAZEI_CD"), String).Trim

        '消費税率名称
        PO_Bd2Struct.KAZEI_RM = CType(PI_dr.Item("KAZEI_RM"), String).Trim

        '消費税率
        PO_Bd2Struct.ZEIRIT = CType(PI_dr.Item("ZEIRIT"), Integer)

        '単価
        PO_Bd2Struct.TANKA = CType(PI_dr.Item("TANKA"), Decimal)

        '金額
        PO_Bd2Struct.KIN = CType(PI_dr.Item("KIN"), Decimal)

        '税抜金額
        PO_Bd2Struct.ZEIOFF = CType(PI_dr.Item("ZEIOFF"), Decimal)

        '消費税額
        PO_Bd2Struct.ZEI = CType(PI_dr.Item("ZEI"), Decimal)

        '一括消費税額
        PO_Bd2Struct.IKKATUZEI = CType(PI_dr.Item("IKKATUZEI"), Decimal)

        '原単価
        PO_Bd2Struct.GENTANKA = CType(PI_dr.Item("GENTANKA"), Decimal)

        '原価
        PO_Bd2Struct.GENKA = CType(PI_dr.Item("GENKA"), Decimal)

        '原価税抜き金額
        PO_Bd2Struct.GEN_ZEIOFF = CType(PI_dr.Item("GEN_ZEIOFF"), Decimal)

        '原価消費税額
        PO_Bd2Struct.GEN_ZEI = CType(PI_dr.Item("GEN_ZEI"), Decimal)

        '期間開始
        PO_Bd2Struct.KIKAN_FROM = CType(PI_dr.Item("KIKAN_FROM"), String).Trim

        '期間終了
        PO_Bd2Struct.KIKAN_TO = CType(PI_dr.Item("KIKAN_TO"), String).Trim

        '日数
        PO_Bd2Struct.NISSU = CType(PI_dr.Item("NISSU"), Decimal)

        '明細COUNTER
        PO_Bd2Struct.CNTER = CType(PI_dr.Item("Bd_CNTER"), Integer)
    End Sub
#End Region

End Class
