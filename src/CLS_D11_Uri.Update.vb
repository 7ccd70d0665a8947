Option Explicit On
Option Strict On

Imports LornefenCommon.FkCommon
Imports r_framework
Imports r_framework.Const
Imports r_framework.FixedLengthString
Imports r_framework.Dao
Imports r_framework.Utility
Imports r_framework.Dao.KeyClass
Imports r_framework.Log
Imports r_framework.Configuration
Imports r_framework.EventLog
Imports r_framework.Mail
Imports r_framework.Dao.ColumnAttribute
Imports MiteRio.MiteRio
Imports System.Data.SqlClient


Partial Public Class CLS_D11_Uri

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' １件の売上伝票をデータベースのD11_URI_HD～(D12_URI_BD～)と、
    ''' R12_SEIQ、R11_URINYUKN、R31_SOUKO_HIN_Hanbai に反映するメソッド
    ''' </summary>
    ''' <param name="PI_HdStruct">[in]１件分の売上伝票（ヘッダー、明細）</param>
    ''' <param name="PI_CanCommit">[in]Commit出来るか否か
    ''' 　　True :Rollback、Commitの実行あり
    ''' 　　False:Rollback、Commitの実行なし</param>
    ''' <param name="PO_ErrMsg">[Out]失敗理由</param>
    ''' <param name="PI_SeiqKakuteiChk">[TRUEの場合]請求確定済○の得意先なら更新せず -100を返す
    ''' 　　　　　　　[FALSE場合]請求額を再計算して更新</param>
    ''' <returns>0:更新成功
    ''' 　　　　　 0以外:更新失敗
    ''' 　　　　　-150：ロックエラー
    ''' 　　　　　-100：更新対象データなし</returns>
    ''' <histories>
    ''' 2011/11/30 新規作成
    ''' </histories>
    ''' --------------------------------------------------------------------------------
    Public Function UpdateOneDenpyo(ByRef PI_HdStruct As gtypUriHd, ByVal PI_MntYmd As String, ByVal PI_CanCommit As Boolean, ByRef PO_ErrMsg As String _
                                    , Optional ByVal PI_AutoUpdate_JyuSyukkaFl As Boolean = True _
                                    , Optional ByVal PI_JyuLock As Boolean = True _
                                    , Optional ByVal PI_TokskCountUpOK As Boolean = False _
                                    , Optional ByVal PI_SeiqKakuteiChk As Boolean = True _
                                    ) As Integer

        ' Stays at -255 on every exit that sets no other code, so callers see -255 for any generic
        ' failure. Only STATUS_UPDATE_CNTER_ERR and STATUS_UPDATE_TARGET_NONE from the locks are
        ' passed through, and STATUS_NORMAL_END is set only after every step has succeeded.
        Dim fl As Integer = -255
        ' Ret receives each callee's status in turn. Only the lock results and the MakeJyuUpdList
        ' result are ever copied into fl; every other non-zero Ret simply leaves by Exit Try.
        Dim Ret As Integer
        ' True only while this call has its own transaction open and not yet committed. The
        ' Finally block reads it to decide whether to roll back.
        Dim bRollBack As Boolean = False
        ' Each body line is copied into bd, worked on there, and then stored back into
        ' PI_HdStruct.Bd at the end of its iteration.
        Dim bd As gtypUriBd = Nothing
        ' Filled by MakeJyuUpdList only when PI_JyuLock is True. Each entry supplies the JDATA_NO
        ' and the CNTER that the lock loop checks, and the list stays empty otherwise.
        Dim jyu_upd_list As New System.Collections.Generic.List(Of typJyuUpd)()

        Try
            ' Cleared first, so any message present on return was set during this call, either
            ' here or by a callee.
            PO_ErrMsg = ""

            '請求時一括消費税データのデータNo・伝票No
            If PI_HdStruct.DEN_NO = 999999999 Then
                ' A slip whose DEN_NO is 999999999 is refused and sent to
                ' UpdateOneDenpyo_IkkatuZei by the message. No lock or write has happened yet, so
                ' nothing needs undoing.
                PO_ErrMsg = "請求時一括消費税伝票の更新処理をこの関数で行うことはできません。" & vbCrLf & _
                            "UpdateOneDenpyo_IkkatuZei関数の方を利用してください。" & vbCrLf & _
                            "（PI_HdStruct.DATA_NO = " & PI_HdStruct.DATA_NO & _
                             "、PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf & _
                            vbCrLf & "<CLS_D11_Uri.UpdateOneDenpyo関数>"
                ' Exit Try goes straight to Finally. bRollBack is still False there, so no
                ' rollback is attempted.
                Exit Try
            End If

            '入力可能範囲指定時、更新データがその範囲外なら更新させない 2012/06/08 ADD Start
            '入力可能範囲自は未入力の可能性もある
            If Trim(gunyINP_MIN_YMD) <> "" Then
                ' The dates are compared as strings. This matches calendar order only when both
                ' values use the same fixed-width year-month-day digits. A slip dated on the
                ' minimum itself passes.
                If gunyINP_MIN_YMD > PI_HdStruct.DEN_YMD Then
                    ' The bound is shown in slash form through ToYMDFormat. The slip date itself
                    ' is not included in the message.
                    PO_ErrMsg = "指定されたデータは、入力可能年月日自(" & ToYMDFormat(gunyINP_MIN_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & ")未満のため、修正できません。"
                    Exit Try
                End If
            End If
            ' An empty or blank upper bound turns this check off, in the same way as the lower
            ' bound above.
            If Trim(gunyINP_MAX_YMD) <> "" Then
                ' Only a date strictly later than the maximum is refused, so a slip dated on the
                ' bound itself can still be edited.
                If PI_HdStruct.DEN_YMD > gunyINP_MAX_YMD Then
                    PO_ErrMsg = "指定されたデータは、入力可能年月日至(" & ToYMDFormat(gunyINP_MAX_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & ")超のため、修正できません。"
                    Exit Try
                End If
            End If
            '2012/06/08 ADD End

            '受注データへのロック・チェックの追加
            If PI_JyuLock Then
                ' Builds the list of orders to lock before any transaction starts. Only
                ' STATUS_UPDATE_TARGET_NONE is returned as its own code; any other failure returns
                ' -255.
                Ret = MakeJyuUpdList(enmKouSiji.Upd, PI_HdStruct, jyu_upd_list, PO_ErrMsg)
                ' Any non-zero result stops the method before a transaction exists, so the failed
                ' list build leaves no database changes to undo.
                If Ret <> 0 Then
                    If Ret = CommonConst.STATUS_UPDATE_TARGET_NONE Then fl = CommonConst.STATUS_UPDATE_TARGET_NONE
                    Exit Try
                End If
            End If

            ' With PI_CanCommit False, the caller's transaction, if it has one, holds every write
            ' below.
            If PI_CanCommit Then
                ' If BeginTrans fails, bRollBack stays False, so Finally makes no RollBack call on
                ' a transaction that never opened.
                If m_Com01.BeginTrans() <> 0 Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Exit Try
                End If
                ' Set only after BeginTrans succeeds, so the Finally block rolls back every Exit
                ' Try and exception from here until the commit. When PI_CanCommit is False,
                ' nothing is rolled back here and the caller must discard the partial writes
                ' itself.
                bRollBack = True
            End If

            '受注データへの排他チェック
            If PI_JyuLock Then
                ' Each order header is locked against its CNTER and then updated before the next
                ' one. A counter mismatch or a missing row on any order stops the whole slip.
                For i As Integer = 0 To jyu_upd_list.Count - 1
                    ' The CNTER recorded in the list is passed to the lock, so an order header
                    ' changed since the list was built comes back as a counter error.
                    With jyu_upd_list(i)
                        Ret = Lock_D06_JYU_HD(PI_HdStruct.KAISYA_CD, .JDATA_NO, PO_ErrMsg, .CNTER)
                    End With

                    ' Both concurrency codes are passed out unchanged. Order headers already
                    ' updated in earlier iterations are undone by the rollback in Finally when
                    ' this method owns the transaction.
                    If Ret = CommonConst.STATUS_UPDATE_CNTER_ERR OrElse _
                        Ret = CommonConst.STATUS_UPDATE_TARGET_NONE Then
                        fl = Ret
                        Exit Try
                    ElseIf Ret = CommonConst.STATUS_NORMAL_END Then
                        '処理を続行
                    Else
                        ' Any other lock result ends the method with the generic -255.
                        Exit Try
                    End If

                    With jyu_upd_list(i)
                        ' Each header is updated straight after its own lock, while still inside
                        ' the transaction, before the next order is locked.
                        Ret = Update_D06_JYU_HD(PI_HdStruct.KAISYA_CD, .JDATA_NO, PO_ErrMsg)
                    End With

                    If Ret <> CommonConst.STATUS_NORMAL_END Then
                        Exit Try
                    End If
                Next
            End If

            '伝票確定時、請求締処理が済んでいたら、M32_TOKSKをチェックしない
            If PI_HdStruct.KEIJO_FL = genmKeijoFl.Sumi AndAlso _
               PI_HdStruct.KESSAN_SETL_YMD.Trim() = "" AndAlso _
               PI_SeiqKakuteiChk Then
                ' SIME_YMD reaches the customer lock only when the slip is posted, has no
                ' settlement date, and PI_SeiqKakuteiChk is on. Every other combination takes the
                ' branch below.
                Ret = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, PI_HdStruct.SIME_YMD)
            Else
                ' An empty closing date is passed here, for example for an unposted slip or one
                ' that already has KESSAN_SETL_YMD.
                Ret = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, "")
            End If
            ' Zero is the only result that continues without conditions. The two concurrency codes
            ' are handled next, and anything else ends the method with -255.
            If Ret = 0 Then
                '処理を続行
            ElseIf Ret = CommonConst.STATUS_UPDATE_CNTER_ERR OrElse Ret = CommonConst.STATUS_UPDATE_TARGET_NONE Then
                ' PI_TokskCountUpOK lets the update go on when the customer row is not found. A
                ' counter mismatch still stops it.
                If PI_TokskCountUpOK AndAlso Ret = CommonConst.STATUS_UPDATE_TARGET_NONE Then
                    '処理を続行
                Else
                    ' A counter mismatch always lands here. A missing customer row lands here only
                    ' when PI_TokskCountUpOK is False.
                    fl = Ret
                    Exit Try
                End If
            Else
                ' Any other lock result is a generic failure, and fl stays -255.
                Exit Try
            End If

            '月次更新処理済みの場合、月次確定を更新
            If PI_HdStruct.SIME_TYPE <> genmSimeType.Tudo Then
                ' A cost-only edit skips the closing update completely, whatever the other flags
                ' say.
                If PI_HdStruct.IsGenkaOnlyEdit = False Then
                    '売上原価修正時は、そもそも原価はマスタに戻さないので、月次確定更新もここで行わない
                    '請求済みでも履歴はデータを残し、入力区分も上書きしない 2013/03/26 MOD Start
                    If PI_SeiqKakuteiChk Then ' 20160208 FKCL0082 「請求確定済」チェック時のみ、月次を更新する
                        ' A blank settlement date is required. A slip with KESSAN_SETL_YMD set
                        ' never reaches Update_M32_TOKSK_SimegoOnly here.
                        If PI_HdStruct.KESSAN_SETL_YMD.Trim() = "" Then
                            ' Uses SEQSK_CD, not TOKSK_CD. This runs only for non-Tudo closing, a
                            ' non cost-only edit, the check on and no settlement date.
                            Ret = Update_M32_TOKSK_SimegoOnly(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD, PI_MntYmd, PO_ErrMsg)
                            ' Zero continues. Any other value ends the method with -255, and the
                            ' customer lock taken above is rolled back with the rest.
                            If Ret = 0 Then
                                'OK
                            Else
                                Exit Try
                            End If
                        End If
                    End If
                End If
            End If

            '売上伝票ヘッダー
            Ret = Lock_D11_URI_HD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, PI_HdStruct.CNTER, False)
            ' The header is locked with the CNTER carried in PI_HdStruct. A change by another
            ' session since the slip was read comes back as STATUS_UPDATE_CNTER_ERR and is passed
            ' to the caller.
            If Ret = CommonConst.STATUS_UPDATE_CNTER_ERR OrElse Ret = CommonConst.STATUS_UPDATE_TARGET_NONE Then
                fl = Ret
                Exit Try
            ElseIf Ret = CommonConst.STATUS_NORMAL_END Then
                '処理を続行
            Else
                Exit Try
            End If

            ' The header row is written before the dependent tables are cleared and the lines are
            ' processed.
            Ret = Update_D11_URI_HD(PI_HdStruct, PI_MntYmd, PO_ErrMsg)
            If Ret <> CommonConst.STATUS_NORMAL_END Then
                Exit Try
            End If


            '売上入金情報
            Ret = Delete_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, False, PO_ErrMsg)
            ' R11_URINYUKN rows for this DATA_NO are deleted here and rebuilt after the line loop.
            ' A failure in between therefore depends on the rollback to bring them back.
            If Ret <> CommonConst.STATUS_NORMAL_END Then
                Exit Try
            End If


            '売上請求情報 
            Ret = Delete_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, False, PO_ErrMsg)
            ' Billing rows are removed unconditionally. They are re-inserted after the loop only
            ' when KESSAN_SETL_YMD is blank and SIME_TYPE is 0; otherwise the slip is left without
            ' R12_SEIQ rows.
            If Ret <> CommonConst.STATUS_NORMAL_END Then
                Exit Try
            End If

            '倉庫品別販売 -2010/09/24
            Ret = Delete_R31_SOUKO_HIN_Hanbai(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
            ' R31_SOUKO_HIN_Hanbai follows the same pattern: it is deleted here and re-inserted
            ' after the loop from the rewritten lines.
            If Ret <> CommonConst.STATUS_NORMAL_END Then
                Exit Try
            End If

            '自動生成された回収予定データを削除する（手入力のデータは金額の手増減等で残す）
            '時限コード：20141006 if文追加
            '2015/04/17 返品関連の自動回収予定データも削除対象に含めるように変更
            If PI_HdStruct.AutoMake_KaisyuYoteiData <> 0 Then
                ' Any non-zero AutoMake_KaisyuYoteiData clears the collection schedule. Only
                ' ReMake rebuilds it later, so any other non-zero value leaves the slip with no
                ' schedule.
                Ret = Delete_R13_KAISYU_YOTEI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
                If Ret <> CommonConst.STATUS_NORMAL_END Then
                    Exit Try
                End If
            End If

            ' Each line is handled by its KousinSiji. A line with any value other than Add, Upd or
            ' Del passes through unchanged but is still written back.
            For iCnt_BD As Integer = 0 To PI_HdStruct.Bd.Count - 1
                bd = PI_HdStruct.Bd(iCnt_BD)       '（操作しやすいように一時的に別変数に移し替え）
                ' Add inserts the line, Upd rewrites it and its sub-lines, and Del removes the
                ' line with its shipment and cancellation rows.
                Select Case bd.KousinSiji
                    Case enmKouSiji.Add

                        '2013.11.1 経費の場合は受注がないので、受注データチェックは行わない
                        If bd.JMEI_SEQ > 0 Then
                            '売上出荷
                            Dim gSeq_SyukkaData As Integer
                            ' Numbers the new shipment row first, because its number is stored
                            ' both in D08_JYU_SYUKKA and in bd.SYUKKA_DATA_NO.
                            Ret = FK01.FK01_GetSaiban_Oya(True, "B", Nothing, gSeq_SyukkaData, PO_ErrMsg, 0, 0)
                            ' A numbering failure stops the method before any order or shipment
                            ' row has been touched for this line.
                            If Ret <> 0 Then Exit Try

                            '受注明細に対する出荷前処理（出荷可能数の増算）
                            If PI_AutoUpdate_JyuSyukkaFl Then
                                ' For a new line, the order line is given the shipment flag
                                ' carried on bd itself. This differs from Del, which works out the
                                ' flag from quantities.
                                Ret = Update_D07_JYU_BD(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, bd.JMEI_SEQ, bd.SYUKKA_FL, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If

                                '受注出荷フラグの確認・更新処理
                                Ret = Update_D06_JYU_HD_SyukkaAllFl(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, PI_MntYmd, PO_ErrMsg)
                                ' The order header's all-shipped flag is recalculated only after
                                ' the line flag is written, so it sees the new value.
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If
                            End If

                            '売上データ追加
                            Ret = Insert_D08_JYU_SYUKKA(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, bd.JYU_NO, bd.JMEI_SEQ, gSeq_SyukkaData, PI_HdStruct.DATA_NO, bd.MEI_SEQ, bd.SUR, bd.KIN, PI_MntYmd, PO_ErrMsg, 0D)
                            ' The shipment row links the order line (JDATA_NO, JMEI_SEQ) to this
                            ' slip's DATA_NO and MEI_SEQ, carrying the line's quantity and amount.
                            If Ret <> CommonConst.STATUS_NORMAL_END Then
                                Exit Try
                            Else
                                ' Set only after the insert succeeds, so a failed insert leaves
                                ' the line without a shipment number.
                                bd.SYUKKA_DATA_NO = gSeq_SyukkaData     'データ追加に成功したら、追加した出荷データNoを明細データにもSet
                            End If
                        End If
                        '売上（返品）明細
                        Ret = Insert_D12_URI_BD_NrmLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, PI_MntYmd, PO_ErrMsg)
                        ' Insert_D12_URI_BD_NrmLine was given bd after SYUKKA_DATA_NO had been
                        ' set, so the new sales line stores the shipment number created above.
                        If Ret <> CommonConst.STATUS_NORMAL_END Then
                            Exit Try
                        Else
                            'OK
                        End If

                        ' For an added parent line, only an Add on the basic sub-line is acted on.
                        ' Upd or Del values on it are ignored here.
                        Select Case bd.KihonLine.KousinSiji
                            Case enmKouSiji.Add
                                '売上基本明細
                                Ret = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, genmGyoSyuFl.KihonLine, bd.KihonLine, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                        End Select

                        ' The guarantee sub-line follows the same rule, and only Add is handled
                        ' for a new parent line.
                        Select Case bd.HosyoLine.KousinSiji
                            Case enmKouSiji.Add
                                '売上保証明細
                                Ret = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, genmGyoSyuFl.HosyoLine, bd.HosyoLine, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                        End Select

                    ' Unlike Add, the Upd branch also skips rental lines (RENTAL_FL = 1) when
                    ' touching order and shipment data.
                    Case enmKouSiji.Upd
                        '2014.7.15 レンタル品の場合は受注がないので、受注データチェックは行わない
                        '2013.11.1 経費の場合は受注がないので、受注データチェックは行わない
                        If bd.RENTAL_FL <> 1 AndAlso bd.JMEI_SEQ > 0 Then
                            '売上出荷
                            '受注明細に対する出荷前処理（出荷可能数の増算）
                            If PI_AutoUpdate_JyuSyukkaFl Then
                                ' As in Add, the flag written is bd.SYUKKA_FL. It is not
                                ' recomputed from quantities.
                                Ret = Update_D07_JYU_BD(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, bd.JMEI_SEQ, bd.SYUKKA_FL, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If

                                '受注出荷フラグの確認・更新処理
                                Ret = Update_D06_JYU_HD_SyukkaAllFl(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If
                            End If

                            '売上データ更新
                            Ret = Update_D08_JYU_SYUKKA(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd.MEI_SEQ, bd.SUR, bd.KIN, PI_MntYmd, PO_ErrMsg)
                            ' The shipment row is found by slip DATA_NO and MEI_SEQ, not by
                            ' SYUKKA_DATA_NO, and takes the line's current quantity and amount.
                            If Ret <> CommonConst.STATUS_NORMAL_END Then
                                Exit Try
                            End If
                        End If

                        'オフハイヤー
                        If PI_HdStruct.SYUKKA_DATA_NO <> 0 Then
                            ' Only when the header carries a SYUKKA_DATA_NO, and only for the
                            ' three rental item classes returned by FK07_ReturnHinSyuBnr, is the
                            ' off-hire date updated.
                            Select Case FK07.FK07_ReturnHinSyuBnr(m_hinsyuAll, bd.HIN_SYU_CD)
                                Case genmHinSyuBnr.Rent_Higime, _
                                     genmHinSyuBnr.Rent_TukigimeHiwariNew, _
                                     genmHinSyuBnr.Rent_TukigimeKirikae
                                    Ret = Update_OffYmd(PI_HdStruct.SYUKKA_DATA_NO, bd, PI_MntYmd, PO_ErrMsg)
                                    ' Only a negative result stops the method here. Zero and any
                                    ' positive value from Update_OffYmd let it continue.
                                    If Ret < 0 Then
                                        Exit Try
                                    End If
                            End Select
                        End If

                        '売上（返品）明細 - 保証一式修正への対応 -2010/09/29
                        Ret = Update_D12_URI_BD_NrmLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, PI_MntYmd, PO_ErrMsg)
                        ' The normal line is updated after the order, shipment and off-hire steps,
                        ' so those steps see the old row if they read it.
                        If Ret <> CommonConst.STATUS_NORMAL_END Then
                            Exit Try
                        Else
                            'OK
                        End If

                        ' Here a sub-line can be added, updated or deleted on its own, independent
                        ' of the parent line's Upd.
                        Select Case bd.KihonLine.KousinSiji
                            Case enmKouSiji.Add
                                '売上基本明細
                                Ret = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, genmGyoSyuFl.KihonLine, bd.KihonLine, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                            Case enmKouSiji.Upd
                                '売上基本明細
                                Ret = Update_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, genmGyoSyuFl.KihonLine, bd.KihonLine, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                            ' Delete_D12_URI_BD is called with 1 for the basic sub-line, 2 for the
                            ' guarantee sub-line below, and -1 when the whole line is removed in
                            ' the Del branch.
                            Case enmKouSiji.Del
                                '売上基本明細
                                Ret = Delete_D12_URI_BD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, bd.MEI_SEQ, 1)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                        End Select

                        ' The guarantee sub-line gets the same three cases. Its delete passes 2 as
                        ' the last argument.
                        Select Case bd.HosyoLine.KousinSiji
                            Case enmKouSiji.Add
                                '売上保証明細
                                Ret = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, genmGyoSyuFl.HosyoLine, bd.HosyoLine, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                            Case enmKouSiji.Upd
                                '売上保証明細
                                Ret = Update_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, bd, genmGyoSyuFl.HosyoLine, bd.HosyoLine, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                            Case enmKouSiji.Del
                                '売上保証明細
                                Ret = Delete_D12_URI_BD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, bd.MEI_SEQ, 2)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                Else
                                    'OK
                                End If
                        End Select

                    ' The Del branch first restores the order line's shipment state and then
                    ' removes the slip's own rows for this MEI_SEQ.
                    Case enmKouSiji.Del
                        'レンタル品の場合は受注がないので、受注データチェックは行わない
                        '2013.11.1 経費の場合は受注がないので、受注データチェックは行わない
                        If bd.RENTAL_FL <> 1 AndAlso bd.JMEI_SEQ > 0 Then
                            '売上出荷
                            '他諸口SEQの場合は、同じ受注明細を明細に複数持つ可能性があるため、
                            '現在出荷の明細データにカウントされている出荷数をDB上の関連データの出荷数に加算
                            Dim other_syukka_cnt As Integer
                            Dim my_syukka_cnt As Integer
                            Dim other_syukka_sur As Decimal
                            Dim my_syukka_sur As Decimal

                            '受注明細に対する出荷前処理（出荷可能数の増算）
                            If PI_AutoUpdate_JyuSyukkaFl Then
                                ' Counts shipments of the same order line that belong to other
                                ' slips. This slip's DATA_NO is excluded.
                                Ret = GetSyukkaSur_OtherDataNo(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, bd.JMEI_SEQ, PI_HdStruct.DATA_NO, other_syukka_cnt, other_syukka_sur, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If
                                ' Reads this slip's in-memory line list rather than the database,
                                ' so other lines of the same slip on the same order line are
                                ' counted.
                                Ret = GetSyukkaSur_MyBd(PI_HdStruct.Bd, bd.JDATA_NO, bd.JMEI_SEQ, my_syukka_cnt, my_syukka_sur, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If

                                '受注明細に対する出荷後処理
                                '2013.5.13 受注IDではなく、諸口SEQを見る
                                Dim jyuSyukkaFl_New As genmSyukkaFl
                                If (other_syukka_cnt + my_syukka_cnt) > 0 Then
                                    ' Example: JyuSur 10 with 4 shipped on other slips and 6 on
                                    ' this slip gives 10 >= 10, so the flag is All. With only 4
                                    ' counted it is Itibu.
                                    If (other_syukka_sur + my_syukka_sur) >= bd.JyuSur Then
                                        jyuSyukkaFl_New = genmSyukkaFl.All
                                    Else
                                        jyuSyukkaFl_New = genmSyukkaFl.Itibu
                                    End If
                                Else
                                    ' With no shipped quantity left on other slips or on this
                                    ' slip's other data, the order line goes back to Mi.
                                    jyuSyukkaFl_New = genmSyukkaFl.Mi
                                End If

                                '受注明細の出荷フラグを更新
                                Ret = Update_D07_JYU_BD(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, bd.JMEI_SEQ, jyuSyukkaFl_New, PI_MntYmd, PO_ErrMsg)
                                ' The computed flag replaces the order line's flag. The header's
                                ' all-shipped flag is then recalculated from it.
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If

                                '受注出荷フラグの確認・更新処理
                                Ret = Update_D06_JYU_HD_SyukkaAllFl(PI_HdStruct.KAISYA_CD, bd.JDATA_NO, PI_MntYmd, PO_ErrMsg)
                                If Ret <> CommonConst.STATUS_NORMAL_END Then
                                    Exit Try
                                End If
                            End If

                            '売上データ削除
                            '2013.5.29 出荷№を使用して削除対象を決める
                            Ret = Delete_D08_JYU_SYUKKA_by_SyukkaDataNo(PI_HdStruct.KAISYA_CD, bd.SYUKKA_DATA_NO, PO_ErrMsg)
                            ' The shipment row is found by the line's own SYUKKA_DATA_NO. This
                            ' works when that number was stored on the line when it was added.
                            If Ret <> CommonConst.STATUS_NORMAL_END Then
                                Exit Try
                            End If
                        End If

                        '売上（返品）明細
                        Ret = Delete_D12_URI_BD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, bd.MEI_SEQ, -1)
                        ' Passing -1 as the last argument removes the whole line, not just one
                        ' sub-line type.
                        If Ret <> CommonConst.STATUS_NORMAL_END Then
                            Exit Try
                        Else
                            'OK
                        End If

                        '売上消し
                        Ret = Delete_D16_URI_KESI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, bd.MEI_SEQ)
                        ' Cancellation rows are removed only for this MEI_SEQ. The slip-wide
                        ' delete after the loop runs only for an unposted slip.
                        If Ret <> CommonConst.STATUS_NORMAL_END Then
                            Exit Try
                        Else
                            'OK
                        End If
                End Select

                ' Writes the working copy back into the list so that SYUKKA_DATA_NO, set in the
                ' Add branch, reaches the caller through the ByRef header. An Exit Try inside the
                ' loop skips this for the current line.
                PI_HdStruct.Bd(iCnt_BD) = bd       '（操作しやすいように一時的に別変数に移し替え）
            Next
            ' Runs after every line change so that the rebuilt receivables follow the slip as now
            ' written.
            Ret = Insert_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            ' The receivables rows deleted before the loop are rebuilt here. On failure the method
            ' exits with -255 and relies on the rollback.
            If Ret <> CommonConst.STATUS_NORMAL_END Then
                Exit Try
            End If

            'v05.49-2015/03/06-042-1fix
            If PI_HdStruct.KESSAN_SETL_YMD.Trim = "" AndAlso PI_HdStruct.SIME_TYPE = 0 Then '042対応
                '売上請求情報 締後処理
                Ret = Insert_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
                ' Billing rows come back only under this condition. Other slips keep no R12_SEIQ
                ' rows after the delete before the loop.
                If Ret <> CommonConst.STATUS_NORMAL_END Then
                    Exit Try
                End If
            End If

            '倉庫品別販売 -2010/09/24
            Ret = Insert_R31_SOUKO_HIN_Hanbai(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            ' The warehouse sales rows are rebuilt from the lines as they now stand.
            If Ret <> CommonConst.STATUS_NORMAL_END Then
                Exit Try
            End If

            '黒伝用　在庫数を更新 2010/10/06
            For iCnt_BD As Integer = 0 To PI_HdStruct.Bd.Count - 1
                ' Every line in Bd is visited, including lines marked Del. Only those with a
                ' non-empty KIKAKU refresh the unit-stock row for their HIN_CD and KIKAKU.
                If PI_HdStruct.Bd(iCnt_BD).KIKAKU <> "" Then
                    Ret = FK01_Update_M57_TANPIN_SoukoNow(PI_HdStruct.Bd(iCnt_BD).HIN_CD, PI_HdStruct.Bd(iCnt_BD).KIKAKU, PO_ErrMsg, "", 0)
                    If Ret <> CommonConst.STATUS_NORMAL_END Then
                        Exit Try
                    End If
                End If
            Next

            ' For a slip that is not posted, all cancellation rows for the slip are removed with
            ' -1. Deleted lines had their own rows removed by MEI_SEQ in the loop.
            If PI_HdStruct.KEIJO_FL <> genmKeijoFl.Sumi Then
                '売上消し
                Ret = Delete_D16_URI_KESI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, -1)
                ' Passing -1 clears every cancellation row of the slip. A posted slip keeps the
                ' rows of lines that were not deleted.
                If Ret <> CommonConst.STATUS_NORMAL_END Then
                    Exit Try
                Else
                    'OK
                End If
            End If

            '自動生成で回収予定データを作る場合は作成する
            If PI_HdStruct.AutoMake_KaisyuYoteiData = enmAutoMakeKaisyuYotei.ReMake Then
                ' The schedule is rebuilt from the billing customer (SEQSK_CD), the closing date
                ' and GokeiKin_for_KaisyuYoteiData, keyed back to this DATA_NO.
                Ret = InsertKaisyuYoteiDataToDB(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD, PI_HdStruct.GokeiKin_for_KaisyuYoteiData, PI_HdStruct.KaisyuMstRec, PI_MntYmd, False, PO_ErrMsg, PI_HdStruct.DATA_NO, 0D)
                If Ret <> CommonConst.STATUS_NORMAL_END Then
                    Exit Try
                End If
            End If

            ' History is written last, so the log rows copy the slip as finally stored.
            If gunyRIREKI_KBN = genmRirekiKbn.Yes Then
                '売上伝票ヘッダー ログ
                Ret = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, genmLogKbn.Update, PI_MntYmd, PO_ErrMsg)
                ' The header log is written with genmLogKbn.Update after every data write, so it
                ' captures the stored header.
                If Ret <> CommonConst.STATUS_NORMAL_END Then
                    Exit Try
                End If

                '売上明細 ログ
                Ret = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, genmLogKbn.Update, PI_MntYmd, PO_ErrMsg)
                ' The line log covers all of the slip's lines, as they stand after the insert,
                ' update and delete steps above.
                If Ret <> CommonConst.STATUS_NORMAL_END Then
                    Exit Try
                End If

            End If

            '現場
            If PI_HdStruct.GENBA_CD.Trim() <> "" Then
                ' The site is checked only after every write. A missing or unused site therefore
                ' makes the whole update roll back when this method owns the transaction.
                Ret = FK02.FK02_Search_Genba(PI_HdStruct.TOKSK_CD, PI_HdStruct.GENBA_CD, False, FK02.FK02Siyokbn.SiyoAll)
                If Ret <> 0 Then
                    ' A return of 15 from FK02_Search_Genba is reported as a deleted site. Every
                    ' other non-zero return is reported as a failed lookup.
                    If Ret = 15 Then
                        PO_ErrMsg = "現場が既に削除されています。得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    Else
                        PO_ErrMsg = "現場マスタの存在チェックに失敗しました。" & _
                                    "得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    End If
                    Exit Try
                ElseIf gusrFK02_Genba.SIYO_KBN <> genmSiyoKbn.SiyoOn Then
                    PO_ErrMsg = "現場の使用区分が「使用する」ではないため、売上伝票を登録できません。" & _
                                "得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    Exit Try
                End If
            End If

            ' The method commits only its own transaction. When PI_CanCommit is False, the caller
            ' decides whether these writes are kept.
            If PI_CanCommit Then
                Call m_Com01.Commit()
                bRollBack = False
            Else
                'OK
            End If

            ' Reached only when every step returned success, whether or not this method committed.
            fl = CommonConst.STATUS_NORMAL_END

        Catch ex As Exception
            ' Frame 0 is this method, so the message ends with this class and method name. fl
            ' stays -255.
            Dim sf As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            ' Any message a callee set earlier is replaced by the exception text plus the class
            ' and method names.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString() & vbCrLf & sf.GetMethod().Name
        Finally
            ' Rolls back only a transaction this method began. A failure before BeginTrans, such
            ' as the date range, the tax slip or MakeJyuUpdList, has written nothing yet.
            If PI_CanCommit Then
                If bRollBack Then
                    Call m_Com01.RollBack()
                    bRollBack = False
                End If
            End If
        End Try

        ' fl is STATUS_NORMAL_END on success, one of the two lock codes passed through, or -255
        ' for every other failure.
        Return fl
    End Function

End Class
