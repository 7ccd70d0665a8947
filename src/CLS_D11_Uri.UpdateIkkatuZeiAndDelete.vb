' Updates and deletes single sales slips (a D11 header with its D12 body lines) together with the
' money, collection, order and shipping rows tied to them. Three routines share one pattern:
' validate the slip, optionally open a transaction through m_Com01, lock rows by their counters,
' write, then commit, with a rollback in Finally on any early exit. A DEN_NO of 999999999 is
' accepted only by the two IkkatuZei routines, and DeleteOneDenpyo refuses exactly that value, so
' each slip goes through one side only. Each routine starts its result at -255 and sets
' PUBCOM_NORMAL only after its last step, while the locking routines hand lock codes -150 and -100
' straight back. Errors come back as text in PO_ErrMsg rather than as exceptions.
' DeleteOneDenpyo_Kessan does no locking and no transaction work, so its caller must hold the
' transaction.
Partial Public Class CLS_D11_Uri
#Region "H29.7.16 共通関数化"
#Region "変数定義"

#End Region

#End Region

#Region "一伝票更新"
    '================================================================================
    'NAME         : UpdateOneDenpyo_IkkatuZei
    'Parameter    : PI_HdStruct      !(INP)売上の1伝票の構造体    !(セットされること)
    '               PI_MntYmd        !(INP)保守日
    '               PI_CanCommit     !(INP)Commitをこの関数内で行うかどうか。
    '                                !    True  :この関数内でBeginTrans, RrowBack, Commitを行う
    '                                !    False :この関数内ではBeginTrans, RrowBack, Commitは行わない
    '               PO_ErrMsg        !(OUT)エラーの場合のエラーメッセージ
    '               PI_NeedTokskLock !(INP)省略可。True=得意先のロックと更新をする(デフォルト)。
    '                                !                                     False=しない(呼び出し前に既にロックしている場合など)
    '                                !    ※自行バッチからは省略。
    'Effect       : 売上伝票(速報値・確定値)データを更新
    'Value        : 
    '   Returns      : 0                :正常終了
    '                : 0未満            :異常終了
    'History      : 2011.03.28          :新規作成
    '                                    （W10消費税額入力対応）
    '              : 2022.04.XX 調整対象外額対応
    '================================================================================
    Public Function UpdateOneDenpyo_IkkatuZei(ByRef PI_HdStruct As gtypUriHd, ByVal PI_MntYmd As String,
                                     ByVal PI_CanCommit As Boolean, ByRef PO_ErrMsg As String,
                                     Optional PI_NeedTokskLock As Boolean = True) As Integer
        Const proc As String = "CLS_D11_Uri.UpdateOneDenpyo_IkkatuZei"

        ' Default result is -255. Every Exit Function below leaves it unchanged, so any failed
        ' step reports -255 unless a lock code is returned explicitly.
        UpdateOneDenpyo_IkkatuZei = -255

        ' CommitFlg is True only between a successful BeginTrans and the Commit. The Finally block
        ' reads it to roll back whenever the method leaves early by Exit Function, by Return or by
        ' an exception.
        Dim CommitFlg As Boolean = False

        Try
            PO_ErrMsg = ""

            '請求時一括消費税でない場合エラー（通常伝票の処理には適用不可）
            If PI_HdStruct.DEN_NO <> 999999999 Then
                ' Only DEN_NO 999999999 is accepted here. Any other number is refused before a
                ' transaction is opened, so nothing has been written.
                PO_ErrMsg = "通常伝票の更新処理をこの関数で行うことはできません。" & vbCrLf &
                            "UpdateOneDenpyo関数の方を利用してください。" & vbCrLf &
                            "（PI_HdStruct.DATA_NO = " & PI_HdStruct.DATA_NO &
                            "、PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf &
                            vbCrLf & "<CLS_D11_Uri.UpdateOneDenpyo_IkkatuZei関数>"
                Exit Function
            End If
            ' An empty body list is refused up front, so the body rewrite loop further down always
            ' has at least one line.
            If PI_HdStruct.Bd.Count < 1 Then
                PO_ErrMsg = "ボディのリストの件数が不正です。" & vbCrLf &
                            "（PI_HdStruct.Bd.Count = " & PI_HdStruct.Bd.Count & "'）" & vbCrLf &
                            vbCrLf & "<CLS_D11_Uri.UpdateOneDenpyo_IkkatuZei関数>"
                Exit Function
            End If

            '入力可能年月日制限チェック 20160923
            If Trim(FK01.gunyINP_MIN_YMD) <> "" Then
                ' The bounds and DEN_YMD are compared as strings, one character at a time. This
                ' follows calendar order only when both are zero-padded yyyyMMdd strings of the
                ' same length. A bound that is blank after Trim turns its side of the check off.
                If FK01.gunyINP_MIN_YMD > PI_HdStruct.DEN_YMD Then    '入力可能年月日自よりも日付が前(未満)なら×
                    PO_ErrMsg = "指定されたデータは、入力可能年月日自(" & Com06.ToYMDFormat(FK01.gunyINP_MIN_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) & ")未満のため、修正できません。"
                    Exit Function
                End If
            End If
            If Trim(FK01.gunyINP_MAX_YMD) <> "" Then
                ' Both bounds are inclusive. A DEN_YMD equal to a bound passes, and only a date
                ' strictly before the lower bound or after the upper bound is refused.
                If PI_HdStruct.DEN_YMD > FK01.gunyINP_MAX_YMD Then    '入力可能年月日至よりも日付が後(超過)なら×
                    PO_ErrMsg = "指定されたデータは、入力可能年月日至(" & Com06.ToYMDFormat(FK01.gunyINP_MAX_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) & ")超のため、修正できません。"
                    Exit Function
                End If
            End If

            'トランザクション開始
            If PI_CanCommit Then
                ' Validation failures above return before this point and need no rollback; from
                ' here on CommitFlg governs cleanup. When PI_CanCommit is False the caller owns
                ' the transaction. In that case partial writes stay in place after a non-zero
                ' result until the caller rolls them back.
                If m_Com01.BeginTrans() <> PUBCOM_NORMAL Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Exit Function
                End If
                CommitFlg = True
            End If

            Dim iRtn As Integer

            '得意先マスタのロックと更新
            If PI_NeedTokskLock Then
                ' For a posted slip (KEIJO_FL = Sumi) the customer lock also receives SIME_YMD;
                ' otherwise an empty string is passed in that position. M32_CNTER travels with the
                ' lock call.
                If PI_HdStruct.KEIJO_FL = FKDef.genmKeijoFl.Sumi Then
                    iRtn = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, PI_HdStruct.SIME_YMD)
                Else
                    iRtn = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, "")
                End If
                ' -150 and -100 mean another session changed the row. They are returned as they
                ' are instead of -255, so callers can tell a concurrent change from a general
                ' failure, and Finally still rolls back.
                If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                    Return iRtn
                End If
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If
            ' This customer update runs even when PI_NeedTokskLock is False; the caller is then
            ' expected to hold the customer lock already. It is keyed by SEQSK_CD, while the lock
            ' above used TOKSK_CD.
            iRtn = Update_M32_TOKSK_SimegoOnly(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD, PI_MntYmd, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            '更新対象売上ヘッダーレコードのロックと更新
            iRtn = Lock_D11_URI_HD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, PI_HdStruct.CNTER, False)
            ' The header is locked against CNTER before it is rewritten from PI_HdStruct. The same
            ' two pass-through codes apply.
            If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                Return iRtn
            End If
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            ' The header row is rewritten from the whole structure only after its lock succeeded.
            iRtn = Update_D11_URI_HD(PI_HdStruct, PI_MntYmd, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            '金額関連テーブルの更新
            iRtn = Delete_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, True, PO_ErrMsg)
            ' R11 and R12 rows for this DATA_NO are removed first and inserted again after the
            ' body rewrite, so they are regenerated rather than patched. Both IkkatuZei routines
            ' pass True as the third argument, while DeleteOneDenpyo passes False.
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            iRtn = Delete_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, True, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            '回収予定は１行も陸げていない(再登録しない)なら削除のみ。
            If PI_HdStruct.AutoMake_KaisyuYoteiData <> enmAutoMakeKaisyuYotei.Not_ReMake Then
                ' AutoMake_KaisyuYoteiData decides how R13 is handled. Not_ReMake leaves existing
                ' rows alone. ReMake deletes them here and inserts them again below. Any other
                ' value deletes them without inserting them again.
                iRtn = Delete_R13_KAISYU_YOTEI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            '明細がある場合は更新
            If PI_HdStruct.Bd.Count > 0 Then
                ' Each body line is rewritten separately under DATA_NO. The first failing line
                ' stops both the loop and the method, and the rollback undoes the earlier lines.
                For idx As Integer = 0 To PI_HdStruct.Bd.Count - 1
                    iRtn = Update_D12_URI_BD_NrmLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_HdStruct.Bd(idx), PI_MntYmd, PO_ErrMsg)
                    If iRtn <> PUBCOM_NORMAL Then
                        Exit Function
                    End If
                Next
            End If

            '金額関連テーブルのインサート
            iRtn = Insert_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            ' The R11 and R12 inserts take no amounts as arguments, only company, DATA_NO and
            ' maintenance date. They run after the header and body have been written in this same
            ' transaction.
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            ' R12 is inserted again only when SIME_TYPE is 0. For any other type the delete above
            ' leaves no R12 rows for this DATA_NO.
            If PI_HdStruct.SIME_TYPE = 0 Then
                iRtn = Insert_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            '回収予定データ再登録
            If PI_HdStruct.AutoMake_KaisyuYoteiData = enmAutoMakeKaisyuYotei.ReMake Then
                ' The reinsert takes SEQSK_CD, SIME_YMD, GokeiKin_for_KaisyuYoteiData and
                ' KaisyuMstRec from the structure, so the caller must set these before calling
                ' with ReMake.
                iRtn = InsertKaisyuYoteiDataToDB(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD,
                                                 PI_HdStruct.GokeiKin_for_KaisyuYoteiData, PI_HdStruct.KaisyuMstRec,
                                                 PI_MntYmd, False, PO_ErrMsg, PI_HdStruct.DATA_NO, 0D)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            'ログを取るかどうか。
            If FK01.gunyRIREKI_KBN = FKDef.genmRirekiKbn.Yes Then
                '履歴データのインサート
                iRtn = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Update, PI_MntYmd, PO_ErrMsg)
                ' The global gunyRIREKI_KBN switches logging on. The header and all body lines are
                ' logged with kind Update after the rewrite, whereas the delete routines log
                ' before removing rows.
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If

                iRtn = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Update, PI_MntYmd, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            'コミット
            If PI_CanCommit Then
                ' The result of Commit is not checked. CommitFlg is cleared right after it, so the
                ' Finally block does not roll back the committed work.
                m_Com01.Commit()
                CommitFlg = False
            End If

            ' Success is reported only after every write, the optional reinserts and the logging
            ' have passed.
            UpdateOneDenpyo_IkkatuZei = PUBCOM_NORMAL

        Catch ex As Exception
            ' GetFrame(0) of a freshly built StackTrace is this method itself, so the message
            ' joins the exception text with this class and method name. The result stays -255.
            Dim trace As New System.Diagnostics.StackTrace()
            Dim frame As System.Diagnostics.StackFrame = trace.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod.ReflectedType.ToString & vbCrLf & frame.GetMethod.Name

        Finally
            ' This block runs on every exit path, including Return of a lock code. With
            ' PI_CanCommit False nothing is rolled back here.
            If PI_CanCommit Then
                If CommitFlg Then
                    m_Com01.RollBack()
                    CommitFlg = False
                End If
            End If
        End Try
    End Function
#End Region

#Region "一伝票削除"
    '================================================================================
    'NAME         : DeleteOneDenpyo()
    'Parameter    : PI_HdStruct          !(INP)売上の1伝票の構造体    !(セットされること)
    '               PI_MntYmd            !(INP)保守日
    '               PI_CanCommit         !(INP)Commitをこの関数内で行うかどうか。
    '                                    !    True  :この関数内でBeginTrans, RrowBack, Commitを行う
    '                                    !    False :この関数内ではBeginTrans, RrowBack, Commitは行わない
    '               PO_ErrMsg            !(OUT)エラーの場合のエラーメッセージ
    '               PI_AutoUpdate_JyuSyukkaFl
    '                                    !(INP)省略可
    '                                    !    出荷済みフラグおよび出荷日の更新を行うか否か
    '                                    !    True  :する(デフォルト)
    '                                    !    False :しない
    '               PI_JyuLock           !(INP)受注のロックをかけるかどうか
    '                                    !    True  :かける(デフォルト)
    '                                    !    False :かけない
    'Effect       : １売上データを削除
    'Value        : 
    '   Returns      : 削除する受注データがなければ-100
    '                :                       0     = 正常
    '                :                       -255  = 異常終了
    'History      : 2009.10.14
    '                             （売上データを削除する際に新規に呼び出される）
    '              : 2011.01.10
    '                             連絡票・注文書・領収書の削除は行わないよう変更
    '              : 2011.02.18
    '                             出荷一覧表情報の更新を行うよう変更
    '              : 2011.03.18
    '                             仮受金額の更新を行うよう変更
    '              : 2011.03.29
    '                             売上明細データが受注か納品かによって受注データの納品済フラグを更新する機能を廃止
    '                             受注データ側で直接受注明細データを見て行うことに変更
    '              : 2013.07.10 （コピペ、売上伝票削除を編集）
    '                             消費税複数税率対応
    '                             ①受注明細データに税率による出荷済フラグをセットする
    '                             　ように変更。外税(内税), 8%, 10%すべて出荷されていたら
    '                             　データ全部を出荷済とする
    '              : 2016.01.06
    '                             伝票が請求時一括消費税伝票だった場合にエラーとする
    '                             ※請求時一括消費税伝票の処理は片方(こちらorIkkatuZeiのほう）のみで行うため。
    '                             取消に対応していないが、取消伝票から元伝票は選べなくする。
    '              : 2022.04.12
    '                             調整対象外額対応
    '================================================================================
    Public Function DeleteOneDenpyo(ByRef PI_HdStruct As gtypUriHd, ByVal PI_MntYmd As String,
                                    ByVal PI_CanCommit As Boolean, ByRef PO_ErrMsg As String,
                                    Optional PI_AutoUpdate_JyuSyukkaFl As Boolean = True,
                                    Optional PI_JyuLock As Boolean = True) As Integer
        Const proc As String = "CLS_D11_Uri.DeleteOneDenpyo"

        ' Possible results are -100 (no order data found by MakeJyuUpdList, or a lock reporting
        ' it), -150 (from a lock), 0 on success, and -255 for anything else.
        DeleteOneDenpyo = -255

        Dim CommitFlg As Boolean = False
        Dim iRtn As Integer
        ' Filled by MakeJyuUpdList with the order headers (JDATA_NO and CNTER) tied to this slip.
        ' It stays empty when PI_JyuLock is False, which skips the order header lock and update.
        Dim JyuListForUpd As New List(Of typJyuUpd)
        ' Holds the body line being examined in the shipped-flag loop.
        Dim w_Sr As gtypUriBd = Nothing

        Try
            PO_ErrMsg = ""

            '請求時一括消費税伝票の場合エラー（通常伝票の処理には適用不可）
            If PI_HdStruct.DEN_NO = 999999999 Then
                ' This is the mirror of the guard in the IkkatuZei routines: exactly DEN_NO
                ' 999999999 is refused here.
                PO_ErrMsg = "請求時一括消費税伝票の削除処理をこの関数で行うことはできません。" & vbCrLf &
                            "DeleteOneDenpyo_IkkatuZei関数の方を利用してください。" & vbCrLf &
                            "（PI_HdStruct.DATA_NO = " & PI_HdStruct.DATA_NO &
                            "、PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf &
                            vbCrLf & "<CLS_D11_Uri.DeleteOneDenpyo関数>"
                Exit Function
            End If

            '入力可能年月日制限チェック 20160923
            If Trim(FK01.gunyINP_MIN_YMD) <> "" Then
                ' Same inclusive string range check as in the update routine, with the message
                ' worded for deletion.
                If FK01.gunyINP_MIN_YMD > PI_HdStruct.DEN_YMD Then    '入力可能年月日自よりも日付が前(未満)なら×
                    PO_ErrMsg = "指定されたデータは、入力可能年月日自(" & Com06.ToYMDFormat(FK01.gunyINP_MIN_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) & ")未満のため、削除できません。"
                    Exit Function
                End If
            End If
            If Trim(FK01.gunyINP_MAX_YMD) <> "" Then
                If PI_HdStruct.DEN_YMD > FK01.gunyINP_MAX_YMD Then    '入力可能年月日至よりも日付が後(超過)なら×
                    PO_ErrMsg = "指定されたデータは、入力可能年月日至(" & Com06.ToYMDFormat(FK01.gunyINP_MAX_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) & ")超のため、削除できません。"
                    Exit Function
                End If
            End If

            If PI_JyuLock Then
                '受注更新リストの作成
                iRtn = MakeJyuUpdList(enmKouSiji.Del, PI_HdStruct, JyuListForUpd, PO_ErrMsg)
                ' The order list is built before the transaction opens. A -100 from it is passed
                ' back as -100 and any other failure as -255; in both cases nothing has been
                ' written yet.
                If iRtn <> PUBCOM_NORMAL Then
                    If iRtn = -100 Then
                        DeleteOneDenpyo = -100
                    End If
                    Exit Function
                End If
            End If

            'トランザクション開始
            If PI_CanCommit Then
                If m_Com01.BeginTrans() <> PUBCOM_NORMAL Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Exit Function
                End If
                CommitFlg = True
            End If

            If PI_JyuLock Then
                ' Each order header is locked against its CNTER and then updated, one after
                ' another. A lock failure on a later header leaves the earlier updates to the
                ' rollback.
                For i As Integer = 0 To JyuListForUpd.Count - 1
                    '受注ヘッダロック
                    With JyuListForUpd(i)
                        iRtn = Lock_D06_JYU_HD(PI_HdStruct.KAISYA_CD, .JDATA_NO, PO_ErrMsg, .CNTER)
                        If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                            Return iRtn
                        End If
                        If iRtn <> PUBCOM_NORMAL Then
                            Exit Function
                        End If
                    End With

                    With JyuListForUpd(i)
                        '受注ヘッダ更新
                        iRtn = Update_D06_JYU_HD(PI_HdStruct.KAISYA_CD, .JDATA_NO, PO_ErrMsg)
                        If iRtn <> PUBCOM_NORMAL Then
                            Exit Function
                        End If
                    End With
                Next
            End If

            Dim iSimebiForTokskSet As String = PI_HdStruct.SIME_YMD

            '得意先マスタのロックと更新
            If PI_HdStruct.KEIJO_FL = FKDef.genmKeijoFl.Sumi Then
                ' Unlike the IkkatuZei routines, this routine always takes the customer lock, with
                ' no option to skip it. The rule for passing SIME_YMD on posted slips is the same.
                iRtn = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, PI_HdStruct.SIME_YMD)
            Else
                iRtn = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, "")
            End If
            If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                Return iRtn
            End If
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            '締後調整で解消日の入っている売上伝票を削除する場合は、
            '得意先の金額フィールドを更新しない。
            If PI_HdStruct.SIME_TYPE <> FKDef.genmSimeType.Tudo AndAlso PI_HdStruct.KESSAN_SETL_YMD.Trim = "" Then
                ' Customer amounts are updated only when SIME_TYPE is not Tudo and KESSAN_SETL_YMD
                ' is blank. A slip carrying a settlement date leaves the customer row as it is,
                ' although the row was still locked above.
                iRtn = Update_M32_TOKSK_SimegoOnly(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD, PI_MntYmd, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If


            '売上ヘッダーレコードのロックと更新
            iRtn = Lock_D11_URI_HD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, PI_HdStruct.CNTER, False)
            ' The header is only locked here, not rewritten. The counter check catches a
            ' concurrent change before anything is logged or deleted.
            If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                Return iRtn
            End If
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            'ログを取るかどうか。
            If FK01.gunyRIREKI_KBN = FKDef.genmRirekiKbn.Yes Then
                '履歴データのインサート
                iRtn = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Delete, PI_MntYmd, PO_ErrMsg)
                ' The log calls take only company and DATA_NO, so they run while the header and
                ' body rows still exist.
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
                iRtn = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Delete, PI_MntYmd, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            '受注データに設定された出荷済みフラグを元に戻す
            If PI_AutoUpdate_JyuSyukkaFl Then
                Dim iJyuSyukkaFlZei As FKDef.genmSyukkaFl
                ' This loop covers every body line, whatever PI_JyuLock is. Only non-rental lines
                ' (RENTAL_FL <> 1) with JMEI_SEQ above 0 have their order shipped flag recomputed.
                For i As Integer = 0 To PI_HdStruct.Bd.Count - 1
                    w_Sr = PI_HdStruct.Bd(i)
                    If w_Sr.RENTAL_FL <> 1 AndAlso w_Sr.JMEI_SEQ > 0 Then       'レンタル品なのか通常商品なのか、通常商品なら受注由来かで処理を分ける

                        Dim A_syukka_cnt As Integer
                        Dim A_syukka_Suryo As Decimal

                        ' Returns the count and total quantity of shipments on other sales data
                        ' for this order line, leaving out this DATA_NO.
                        iRtn = GetSyukkaSur_OtherDataNo(
                                PI_HdStruct.KAISYA_CD,
                                w_Sr.JDATA_NO,
                                PI_HdStruct.Bd(i).JMEI_SEQ,
                                PI_HdStruct.DATA_NO,
                                A_syukka_cnt,
                                A_syukka_Suryo,
                                PO_ErrMsg)
                        If iRtn <> PUBCOM_NORMAL Then
                            Exit Function
                        End If

                        '他に売上伝票がある場合(A_syukka_cnt > 0)は、その売上データを除いた出荷数量が
                        '受注数量以上なら、出荷済みフラグは１：全て)
                        If A_syukka_cnt > 0 Then
                            ' Example: JyuSur 10 with other slips totalling 6 gives Itibu, and a
                            ' total of 10 or more gives All. A count of 0 gives Mi whatever the
                            ' quantity.
                            If A_syukka_Suryo >= w_Sr.JyuSur Then
                                iJyuSyukkaFlZei = FKDef.genmSyukkaFl.All
                            Else
                                iJyuSyukkaFlZei = FKDef.genmSyukkaFl.Itibu
                            End If
                        Else
                            iJyuSyukkaFlZei = FKDef.genmSyukkaFl.Mi
                        End If

                        '出荷済みフラグをセット
                        iRtn = Update_D07_JYU_BD(PI_HdStruct.KAISYA_CD, PI_HdStruct.Bd(i).JDATA_NO, PI_HdStruct.Bd(i).JMEI_SEQ,
                                                 iJyuSyukkaFlZei, PI_MntYmd, PO_ErrMsg)
                        ' The recomputed flag is written to the order body line, and then the
                        ' order header's all-shipped flag is refreshed. When several lines belong
                        ' to one order, the header call repeats once per line.
                        If iRtn <> PUBCOM_NORMAL Then
                            Exit Function
                        End If
                        '受注ヘッダの完納フラグを下す
                        iRtn = Update_D06_JYU_HD_SyukkaAllFl(PI_HdStruct.KAISYA_CD, w_Sr.JDATA_NO, PI_MntYmd, PO_ErrMsg)
                        If iRtn <> PUBCOM_NORMAL Then
                            Exit Function
                        End If
                    End If
                Next
            End If

            '売上ヘッダーレコード・同明細・まわりの削除
            iRtn = Delete_D11_URI_HD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
            ' Header and body are removed first. The -1, -1 arguments to Delete_D12_URI_BD are
            ' passed the same way by every routine here.
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            iRtn = Delete_D12_URI_BD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, -1, -1)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            '出荷明細も消す(通常でも)
            If PI_HdStruct.KEIZOKU_FL = 0 And PI_HdStruct.RENTAL_FL = 0 Then
                ' Shipping rows for this DATA_NO are removed only when both header flags,
                ' KEIZOKU_FL and RENTAL_FL, are 0.
                iRtn = Delete_D08_JYU_SYUKKA_by_UriDataNo(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, -1)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            ' Here False is passed, where the IkkatuZei routines pass True to the same R11 and R12
            ' deletes.
            iRtn = Delete_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, False, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            iRtn = Delete_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, False, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            iRtn = Delete_R31_SOUKO_HIN_Hanbai(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
            ' R31 rows and then D16 rows for this DATA_NO are removed in turn. Any failure stops
            ' the method and leaves the work done so far to the rollback.
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            iRtn = Delete_D16_URI_KESI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, -1)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            '返却伝票の削除  2011.02.18
            If PI_HdStruct.HENK_YMD.Trim <> "" Then
                ' The returned-slip row is deleted only when HENK_YMD is non-blank, and it is
                ' keyed by HENK_DATA_NO rather than the slip's own DATA_NO.
                iRtn = Delete_D13_URI_HENKYAK(PI_HdStruct.KAISYA_CD, PI_HdStruct.HENK_DATA_NO, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            '単品マスタの更新  2011.02.18
            iRtn = FK01.FK01_Update_M57_TANPIN_SoukoNow("", "", PO_ErrMsg, "売上", PI_HdStruct.DATA_NO)
            ' Called after the related rows are gone, with the first two arguments blank and the
            ' literal "売上" together with DATA_NO as the last two.
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            ' R13 is deleted unconditionally here, whereas the update routine decides through
            ' AutoMake_KaisyuYoteiData.
            iRtn = Delete_R13_KAISYU_YOTEI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If


            '現場チェック
            If PI_HdStruct.GENBA_CD.Trim <> "" Then
                ' This site check runs after all deletions but before commit. With PI_CanCommit
                ' True, a missing or unused site makes Finally roll everything back; with False,
                ' the caller must roll back. A search result of 15 is reported as a site that has
                ' already been deleted.
                iRtn = FK02.FK02_Search_Genba(PI_HdStruct.TOKSK_CD, PI_HdStruct.GENBA_CD, False, FK02.FK02Siyokbn.SiyoAll)
                If iRtn <> PUBCOM_NORMAL Then
                    If iRtn = 15 Then
                        PO_ErrMsg = "現場が既に削除されています。得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    Else
                        PO_ErrMsg = "現場マスタの存在チェックに失敗しました。得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    End If
                    Exit Function
                End If
                ' The search leaves its record in the shared FK02.gusrFK02_Genba, which is read
                ' here. Deletion goes ahead only while SIYO_KBN is SiyoOn.
                If FK02.gusrFK02_Genba.SIYO_KBN <> FKDef.genmSiyoKbn.SiyoOn Then
                    PO_ErrMsg = "現場の使用区分が「使用する」ではないため、売上伝票を変更（削除）できません。得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    Exit Function
                End If
            End If

            'コミット
            If PI_CanCommit Then
                ' Commit is reached only after the site check has passed, and clearing CommitFlg
                ' stops Finally from undoing it.
                m_Com01.Commit()
                CommitFlg = False
            End If

            DeleteOneDenpyo = PUBCOM_NORMAL

        Catch ex As Exception
            ' Same error formatting as in the update routine. The result stays -255, and Finally
            ' rolls back when this method owns the transaction.
            Dim trace As New System.Diagnostics.StackTrace()
            Dim frame As System.Diagnostics.StackFrame = trace.GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod.ReflectedType.ToString & vbCrLf & frame.GetMethod.Name

        Finally
            If PI_CanCommit Then
                If CommitFlg Then
                    m_Com01.RollBack()
                    CommitFlg = False
                End If
            End If
        End Try
    End Function

#End Region

#Region "一伝票物理削除（決算用）"
    '================================================================================
    'NAME         : DeleteOneDenpyo_Kessan
    'Parameter    : PI_KaisyaCd    !(INP)会社コード
    '               PI_DataNo      !(INP)売上データNo
    '               PI_MntYmd      !(INP)保守日
    '               PO_ErrMsg      !(OUT)エラーの場合のエラーメッセージ
    'Effect       : 決算処理用
    '               １売上データを物理削除(DELETE文により物理削除)
    'Value        : 0     = 正常
    '               -255  = 異常終了
    'History      : 2011.03.16
    '             : 2011.03.17
    '              　　前渡金額・前受金額には、当月に削除された受注に付随する分もあるため、
    '               　R11_URINYUKN, R12_SEIQは削除数を少なくする必要はない
    '               　ただし、← ではR11_URINYUKN, R12_SEIQ のみ更新なしなのは不具合と思う
    '                 　かつ現在は計上済みのデータの削除はできないため、決算項目は大丈夫だと思う
    '             : 2015.08.05
    '                 売上ヘッダの削除に失敗するバグを修正(マルチライン参照だったため)
    '================================================================================
    Public Function DeleteOneDenpyo_Kessan(ByVal PI_KaisyaCd As String, _
                                ByVal PI_DataNo As Integer, _
                                ByVal PI_MntYmd As String, _
                                ByRef PO_ErrMsg As String) As Integer
        Const proc As String = "CLS_D11_Uri.DeleteOneDenpyo_Kessan"

        ' This routine has no date-range, DEN_NO or lock checks, no BeginTrans, Commit or
        ' RollBack, and no Finally. The caller owns the transaction and must undo partial deletes
        ' when the result is not 0.
        DeleteOneDenpyo_Kessan = -255

        Try
            PO_ErrMsg = ""

            'ログを取るかどうか。
            If FK01.gunyRIREKI_KBN = FKDef.genmRirekiKbn.Yes Then
                '履歴データのインサート
                If Insert_DR11_URI_HD_LOG(PI_KaisyaCd, PI_DataNo, FKDef.genmLogKbn.Delete, PI_MntYmd, PO_ErrMsg) <> PUBCOM_NORMAL Then
                    ' Header and body are logged as Delete before removal, under the same global
                    ' logging switch.
                    Exit Function
                End If
                If Insert_DR12_URI_BD_LOG_All(PI_KaisyaCd, PI_DataNo, FKDef.genmLogKbn.Delete, PI_MntYmd, PO_ErrMsg) <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            '売上ヘッダーレコード・同明細・まわりの削除

            If Delete_D11_URI_HD(PI_KaisyaCd, PI_DataNo, PO_ErrMsg) <> PUBCOM_NORMAL Then
                ' Only D11, D12 and R11 rows are removed here; none of the other tables handled by
                ' DeleteOneDenpyo are touched.
                Exit Function
            End If
            If Delete_D12_URI_BD(PI_KaisyaCd, PI_DataNo, PO_ErrMsg, -1, -1) <> PUBCOM_NORMAL Then
                Exit Function
            End If

            ' Passes False, as DeleteOneDenpyo does.
            If Delete_R11_URINYUKN(PI_KaisyaCd, PI_DataNo, False, PO_ErrMsg) <> PUBCOM_NORMAL Then
                Exit Function
            End If


            'コミットは下位では行わない。
            DeleteOneDenpyo_Kessan = PUBCOM_NORMAL

        Catch ex As Exception
            Dim trace As New System.Diagnostics.StackTrace()
            Dim frame As System.Diagnostics.StackFrame = trace.GetFrame(0)
            ' The exception text goes to PO_ErrMsg and the result stays -255. Nothing is rolled
            ' back here, because this method opens no transaction.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod.ReflectedType.ToString & vbCrLf & frame.GetMethod.Name

        End Try
    End Function

    '================================================================================
    'NAME         : DeleteOneDenpyo_IkkatuZei
    'Parameter    : PI_HdStruct       !(INP)売上の1伝票の構造体    !(セットされること)
    '               PI_MntYmd        !(INP)保守日
    '               PI_CanCommit     !(INP)Commitをこの関数内で行うかどうか。
    '                                    !    True  :この関数内でBeginTrans, RrowBack, Commitを行う
    '                                    !    False :この関数内ではBeginTrans, RrowBack, Commitは行わない
    '               PO_ErrMsg        !(OUT)エラーの場合のエラーメッセージ
    '               PI_NeedTokskLock !(INP)省略可。True=得意先のロックと更新をする(デフォルト)
    '                                !                                     False=しない(呼び出し前に既にロックしている場合など)
    '                                !    ※自行バッチからは省略。
    'Effect       : １売上データを削除(請求時一括消費税伝票専用)
    'History      : 2016.04.22
    '               請求時一括消費税用(1伝票更新(UpdateOneDenpyo()を参照)
    '================================================================================
    Public Function DeleteOneDenpyo_IkkatuZei(ByRef PI_HdStruct As gtypUriHd, ByVal PI_MntYmd As String, _
                                    ByVal PI_CanCommit As Boolean, ByRef PO_ErrMsg As String, _
                                    Optional PI_NeedTokskLock As Boolean = True) As Integer
        Const proc As String = "CLS_D11_URI.DeleteOneDenpyo_IkkatuZei"

        ' Follows UpdateOneDenpyo_IkkatuZei up to the header lock, but without the date-range and
        ' body-count checks.
        DeleteOneDenpyo_IkkatuZei = -255

        Dim CommitFlg As Boolean = False

        Try
            PO_ErrMsg = ""

            '請求時一括消費税伝票でない場合エラー（通常伝票の処理には適用不可）
            If PI_HdStruct.DEN_NO <> 999999999 Then
                ' Any DEN_NO other than 999999999 is refused before a transaction is opened.
                PO_ErrMsg = "通常伝票の削除処理をこの関数で行うことはできません。" & vbCrLf & _
                            "DeleteOneDenpyo関数の方を利用してください。" & vbCrLf & _
                            "（PI_HdStruct.DATA_NO = " & PI_HdStruct.DATA_NO & "、PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf & _
                            vbCrLf & "<CLS_D11_Uri.DeleteOneDenpyo_IkkatuZei関数>"
                Exit Function
            End If

            'トランザクション開始
            If PI_CanCommit Then
                If m_Com01.BeginTrans() <> PUBCOM_NORMAL Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Exit Function
                End If
                CommitFlg = True
            End If

            Dim iRtn As Integer

            '得意先マスタのロックと更新
            If PI_NeedTokskLock Then
                If PI_HdStruct.KEIJO_FL = FKDef.genmKeijoFl.Sumi Then
                    ' The customer lock is taken only when PI_NeedTokskLock is True. It passes
                    ' SIME_YMD for posted slips and an empty string otherwise.
                    iRtn = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, PI_HdStruct.SIME_YMD)
                Else
                    iRtn = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD, True, PI_HdStruct.SIME_TYPE, PO_ErrMsg, PI_HdStruct.M32_CNTER, "")
                End If
                If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                    Return iRtn
                End If
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If
            ' Runs even when PI_NeedTokskLock is False; the caller is then expected to hold the
            ' customer lock already.
            iRtn = Update_M32_TOKSK_SimegoOnly(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD, PI_HdStruct.SIME_YMD, PI_MntYmd, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            '削除対象売上ヘッダーレコードのロック
            iRtn = Lock_D11_URI_HD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, PI_HdStruct.CNTER, False)
            ' The header is only locked, not rewritten, so a concurrent change is caught before
            ' logging and deletion.
            If iRtn = -150 OrElse iRtn = -100 Then  '他セッションにより更新されている
                Return iRtn
            End If
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            'ログを取るかどうか。
            If FK01.gunyRIREKI_KBN = FKDef.genmRirekiKbn.Yes Then
                '履歴データのインサート
                iRtn = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Delete, PI_MntYmd, PO_ErrMsg)
                ' Logging happens while the header and body rows still exist, with kind Delete.
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If

                iRtn = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, FKDef.genmLogKbn.Delete, PI_MntYmd, PO_ErrMsg)
                If iRtn <> PUBCOM_NORMAL Then
                    Exit Function
                End If
            End If

            ' Removes the header, then the body, R11 and R12 (with True), D16 and R13. No order,
            ' shipping or site handling is done for this slip.
            iRtn = Delete_D11_URI_HD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            iRtn = Delete_D12_URI_BD(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, -1, -1)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            iRtn = Delete_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, True, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If
            iRtn = Delete_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, True, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            iRtn = Delete_D16_URI_KESI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg, -1)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            ' R13 is deleted unconditionally; AutoMake_KaisyuYoteiData is not read in this
            ' routine.
            iRtn = Delete_R13_KAISYU_YOTEI(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PO_ErrMsg)
            If iRtn <> PUBCOM_NORMAL Then
                Exit Function
            End If

            'コミット
            If PI_CanCommit Then
                ' CommitFlg is cleared after Commit so that Finally does not roll the deletion
                ' back.
                m_Com01.Commit()
                CommitFlg = False
            End If

            ' Success is reported only after every delete has passed.
            DeleteOneDenpyo_IkkatuZei = PUBCOM_NORMAL

        Catch ex As Exception
            Dim trace As New System.Diagnostics.StackTrace()
            Dim frame As System.Diagnostics.StackFrame = trace.GetFrame(0)
            ' Same error formatting as the other routines. The result stays -255, and Finally
            ' rolls back when PI_CanCommit is True.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & frame.GetMethod.ReflectedType.ToString & vbCrLf & frame.GetMethod.Name

        Finally
            ' Runs on every exit, including a Return of -150 or -100 from a lock; with
            ' PI_CanCommit False nothing is rolled back here.
            If PI_CanCommit Then
                If CommitFlg Then
                    m_Com01.RollBack()
                    CommitFlg = False
                End If
            End If
        End Try
    End Function
#End Region

End Class
