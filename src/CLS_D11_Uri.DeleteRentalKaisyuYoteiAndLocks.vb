' Deletes a group of rental sales slips, rebuilds collection-schedule rows for a billing customer,
' and takes row locks on order headers, the customer master and sales headers. Each method reports
' an Integer code and fills PO_ErrMsg. DeleteOneDenpyo_IkkatuRental checks the slip date, can open
' a transaction and calls MakeJyuUpdList to collect the order headers the slip refers to. It then
' locks and updates each of those headers with Lock_D06_JYU_HD and Update_D06_JYU_HD, and finally
' deletes every listed slip. The lock methods read CNTER with UPDLOCK, so the lock only lasts if
' the caller's transaction is open. Every method starts its result at -255 and replaces it only on
' success or on a specific conflict, not-found or closed-period case, so any other early exit
' reports a generic failure.
Option Strict Off
Option Explicit On

Imports FKCom.FKDef
Imports FKCom.Validate(Of FKCom.Com08Def.INPmode)
Imports MiteRio.FkLornefenLib

Imports RitsGrapes

Partial Public Class CLS_D11_Uri

#Region "売上伝票削除処理関連"
    ''=============================================================================
    ''=============================================================================
    ''機能:売上データを選択された伝票コードを基に削除する
    ''
    ''返り値:  0  削除成功
    ''        -100 データが他処理より更新されていた
    ''        -150 すでに処理対象のデータが削除されていた
    ''        -255 エラー発生
    ''
    ''=============================================================================
    Public Function DeleteOneDenpyo_IkkatuRental(
                                           ByRef PI_HdStruct As gtypUriHd,
                                           ByRef PI_DeleteUriDenLst As List(Of gtypUriHd),
                                           ByVal PI_MntYmd As String,
                                           ByVal PI_CanCommit As Boolean,
                                           ByRef PO_ErrMsg As String,
                                           Optional ByVal PI_AutoUpdate_JyuSyukkaFl As Boolean = True,
                                           Optional ByVal PI_JyuLock As Boolean = True _
                                           ) As Integer

        ' The result stays -255 on every path that jumps to PROC_RTN without setting it. This
        ' covers date-range errors, transaction failures and most lower-level errors, so the
        ' caller cannot tell them apart by code and must read PO_ErrMsg.
        DeleteOneDenpyo_IkkatuRental = -255
        Dim wRtn As Integer
        ' This flag tracks whether this method opened a transaction that is not yet committed. The
        ' Finally block reads it to decide whether to roll back, so it must be set right after
        ' BeginTrans succeeds and cleared right after Commit.
        Dim wInTrans As Boolean = False
        ' This list is filled by MakeJyuUpdList with one entry per distinct order data number,
        ' together with the counter the caller last saw for it. It stays empty when PI_JyuLock is
        ' False.
        Dim wJyuUpdList As New List(Of typJyuUpd)
        ' This is a working copy for each slip to be deleted. Its counters and update mode are
        ' overwritten before the delete call.
        Dim Struct_to4 As gtypUriHd = New gtypUriHd

        ' The date checks and the transaction start come before any lock is taken. A slip outside
        ' the allowed range is therefore rejected without any database work or rollback.
        Try
            '========================
            '入力チェック(処理区分無関係)
            '========================
            PO_ErrMsg = ""

            '入力可能年月日自チェック
            If Trim(FK01.gunyINP_MIN_YMD) <> "" Then
                ' The dates are compared as strings, so this only orders them correctly when both
                ' sides use the same fixed-width year-month-day form. A blank lower bound skips
                ' the check entirely.
                If FK01.gunyINP_MIN_YMD > PI_HdStruct.DEN_YMD Then
                    PO_ErrMsg = "指定されたデータは、入力可能年月日自(" & Com06.ToYMDFormat(FK01.gunyINP_MIN_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) & ")未満のため、削除できません。"
                    GoTo PROC_RTN
                End If
            End If

            '入力可能年月日至チェック
            If Trim(FK01.gunyINP_MAX_YMD) <> "" Then
                ' This is the same string comparison against the upper bound. A slip dated exactly
                ' on the bound passes, because only a strictly later date is rejected.
                If PI_HdStruct.DEN_YMD > FK01.gunyINP_MAX_YMD Then
                    PO_ErrMsg = "指定されたデータは、入力可能年月日至(" & Com06.ToYMDFormat(FK01.gunyINP_MAX_YMD, Com06.FORMAT_DATE_TYPE.SLASH_YMD) & ")超のため、削除できません。"
                    GoTo PROC_RTN
                End If
            End If
            '========================
            'トランザクション開始
            '========================
            If PI_CanCommit Then

                ' The transaction is only opened when the caller lets this method commit.
                ' Otherwise the caller's own transaction holds the locks and deletes, and the
                ' caller decides whether to commit or roll back.
                If m_Com01.BeginTrans() <> 0 Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    GoTo PROC_RTN
                End If
                wInTrans = True
            End If

            '========================
            'ロック
            '========================
            '受注ヘッダのロックと更新
            If PI_JyuLock Then
                ' The list is built in Del mode, so MakeJyuUpdList treats every body row as a
                ' target. If two rows point to the same order with different counters, the
                ' conflict code is passed straight through to the caller.
                wRtn = MakeJyuUpdList(enmKouSiji.Del, PI_HdStruct, wJyuUpdList, PO_ErrMsg)
                If wRtn = C_ERR_CONFLICT Then
                    DeleteOneDenpyo_IkkatuRental = wRtn
                    GoTo PROC_RTN
                ElseIf wRtn <> 0 Then
                    GoTo PROC_RTN
                End If

                ' Locking and updating are done one order at a time. A conflict or not-found on
                ' any order stops the loop, and the rollback in Finally undoes any order header
                ' already updated in this transaction.
                For wIX As Integer = 0 To wJyuUpdList.Count - 1
                    ' The counter saved in the list is passed on, so Lock_D06_JYU_HD reports a
                    ' conflict if the order header changed after the caller read it.
                    wRtn = Lock_D06_JYU_HD(PI_HdStruct.KAISYA_CD, wJyuUpdList(wIX).JDATA_NO, PO_ErrMsg, wJyuUpdList(wIX).CNTER)
                    If wRtn = C_ERR_CONFLICT Or
                        wRtn = C_ERR_NOTFOUND Then
                        DeleteOneDenpyo_IkkatuRental = wRtn
                        GoTo PROC_RTN
                    ElseIf wRtn <> 0 Then
                        GoTo PROC_RTN
                    End If

                    ' The header is updated only after its lock has succeeded, within the same
                    ' transaction. Any failure here leaves the result at -255.
                    wRtn = Update_D06_JYU_HD(PI_HdStruct.KAISYA_CD, wJyuUpdList(wIX).JDATA_NO, PO_ErrMsg)
                    If wRtn <> 0 Then
                        GoTo PROC_RTN
                    End If
                Next
            End If

            '========================
            '伝票デリート
            '========================
            For ix As Integer = 0 To PI_DeleteUriDenLst.Count - 1

                ' The delete list is separate from PI_HdStruct. Order locking only used
                ' PI_HdStruct, so the slips in this list are deleted without their own
                ' order-header lock step.
                Struct_to4 = PI_DeleteUriDenLst(ix)

                '売上削除時に使っていた処理を適用
                Struct_to4.CNTER = -1
                ' Each counter is set to -1, which is the value the Lock_ methods in this class
                ' treat as "skip the counter comparison". This fits the fact that the order
                ' headers were already locked and checked above.
                Struct_to4.CNTER_Jyu = -1
                Struct_to4.M32_CNTER = -1
                Struct_to4.KousinSiji = enmKouSiji.Del
                ' Every delete runs between this method's BeginTrans and Commit. If any slip
                ' fails, control goes to PROC_RTN and Finally rolls back all earlier deletes and
                ' order-header updates together.
                wRtn = DeleteOneDenpyo(Struct_to4, PI_MntYmd, False, PO_ErrMsg, True, False)
                If wRtn <> 0 Then
                    GoTo PROC_RTN
                End If
            Next

            'コミット
            If PI_CanCommit Then
                ' After Commit the flag is cleared, so the Finally block does not roll back work
                ' that has already been committed.
                m_Com01.Commit()
                wInTrans = False
            End If

            DeleteOneDenpyo_IkkatuRental = C_RTN_NORMAL

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the current method, so the message always names this
            ' class and method rather than the place where the exception was thrown. The result
            ' stays -255.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().ReflectedType.ToString() & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().Name
        Finally
            'ロールバック
            If PI_CanCommit Then
                ' Finally also runs when a GoTo PROC_RTN leaves the Try block. So any early exit
                ' after BeginTrans rolls back, while a successful run has already cleared the
                ' flag.
                If wInTrans Then
                    m_Com01.RollBack()
                    wInTrans = False
                End If
            End If
        End Try
PROC_RTN:
    End Function

    ''' <summary>
    ''' 受注関連情報を配列に追加します。
    ''' </summary>
    Private Function MakeJyuUpdList(
                                    ByVal PI_DenpyoSyori As enmKouSiji,
                                    ByRef PI_HdStruct As gtypUriHd,
                                    ByRef PO_JyuUpdList As List(Of typJyuUpd),
                                    ByRef PO_ErrMsg As String
                                   ) As Integer

        ' The result stays -255 for header or body rows whose order fields do not agree with each
        ' other. The conflict code is returned only when two body rows disagree on the counter for
        ' the same order.
        MakeJyuUpdList = -255
        Dim wAddStruct As typJyuUpd = New typJyuUpd

        Try
            '========================
            '初期処理
            '========================
            PO_ErrMsg = ""
            ' The output list is cleared first. A list the caller reuses therefore never carries
            ' entries from an earlier slip.
            PO_JyuUpdList.Clear()

            '------------------------
            '売上データヘッダの受注関連情報の追加
            '------------------------
            If PI_HdStruct.JDATA_NO <> 0 And Trim(PI_HdStruct.JYU_NO) <> "" Then
                '正常

                'データNoごとにプリセットレコードを作り、動的配列に追加する
                wAddStruct.Initialize()
                ' The header entry is added first, so body rows that refer to the same order find
                ' it and must match the header's CNTER_Jyu.
                wAddStruct.JDATA_NO = PI_HdStruct.JDATA_NO

                'CNTERは売上ヘッダと共通のものを採用
                wAddStruct.CNTER = PI_HdStruct.CNTER_Jyu

                ' When the header has both an order data number and an order number, it becomes
                ' the first entry. When it has neither, no entry is added. Having only one of the
                ' two is treated as an error.
                PO_JyuUpdList.Add(wAddStruct)
            ElseIf PI_HdStruct.JDATA_NO = 0 And Trim(PI_HdStruct.JYU_NO) = "" Then
                '売上データヘッダ.受注No.が入っておらず、売上ボディに受注No.が入っている場合でも、
                '受注関連情報は売上ボディには持たないため何もしない
            Else
                PO_ErrMsg = "売上ヘッダ更新用構造体の設定に矛盾があります。" & vbCrLf &
                                "（PI_HdStruct.JDATA_NO = " & PI_HdStruct.JDATA_NO & "、" &
                                  "PI_HdStruct.JYU_NO = '" & PI_HdStruct.JYU_NO & "'）" & vbCrLf &
                                vbCrLf & "<CLS_D11_Uri.MakeJyuUpdList関数>"
                ' A header with an order data number but no order number, or the reverse, stops
                ' the build. The result is -255 and the message shows both values.
                GoTo PROC_RTN
            End If

            '------------------------
            '売上データボディの受注関連情報の追加
            '------------------------
            Dim wTarget As Boolean
            ' The body rows are filtered by the slip operation. Add mode only takes rows marked
            ' Add. Upd mode takes rows marked Upd, Add or Del. Any other mode, such as the Del
            ' used by the bulk delete, takes every row.
            For wIX As Integer = 0 To PI_HdStruct.Bd.Count - 1

                '処理対象かを判断
                wTarget = False

                Select Case PI_DenpyoSyori
                    Case enmKouSiji.Add
                        If PI_HdStruct.Bd(wIX).KousinSiji = enmKouSiji.Add Then
                            wTarget = True
                        End If
                    Case enmKouSiji.Upd
                        Select Case PI_HdStruct.Bd(wIX).KousinSiji
                            Case enmKouSiji.Upd, enmKouSiji.Add, enmKouSiji.Del
                                wTarget = True
                        End Select
                    Case Else
                        wTarget = True
                End Select

                If wTarget Then
                    ' Rows with a non-zero detail sequence must name both the order data number
                    ' and the order number. Rows with sequence zero only need those two fields to
                    ' agree with each other, and they add nothing to the list.
                    If PI_HdStruct.Bd(wIX).JMEI_SEQ <> 0 Then
                        '正常
                        If PI_HdStruct.Bd(wIX).JDATA_NO <> 0 And Trim(PI_HdStruct.Bd(wIX).JYU_NO) <> "" Then
                            '受注データNoが同じものがすでに追加されているか
                            Dim wHitJDATA_NO As Integer = -1
                            Dim wHitJMEI_SEQ As Integer = -1
                            ' This is a linear search by order data number, so each order appears
                            ' only once in the list no matter how many body rows refer to it.
                            For ix As Integer = 0 To PO_JyuUpdList.Count - 1
                                If PO_JyuUpdList(ix).JDATA_NO = PI_HdStruct.Bd(wIX).JDATA_NO Then
                                    wHitJDATA_NO = ix
                                    Exit For
                                End If
                            Next

                            If wHitJDATA_NO = -1 Then
                                'データNoごとにプリセットレコードを作り、動的配列に追加する
                                wAddStruct.Initialize()
                                wAddStruct.JDATA_NO = PI_HdStruct.Bd(wIX).JDATA_NO

                                'CNTERは売上ヘッダと共通のものを採用する
                                wAddStruct.CNTER = PI_HdStruct.Bd(wIX).CNTER_Jyu

                                PO_JyuUpdList.Add(wAddStruct)
                                wHitJDATA_NO = PO_JyuUpdList.Count - 1
                            Else
                                'CNTER整合性チェック
                                If PO_JyuUpdList(wHitJDATA_NO).CNTER <> PI_HdStruct.Bd(wIX).CNTER_Jyu Then
                                    ' This check stops one slip from carrying two different views
                                    ' of the same order. Example: one row has order 10 with
                                    ' counter 3 and another has order 10 with counter 4, so the
                                    ' conflict code is returned.
                                    MakeJyuUpdList = C_ERR_CONFLICT
                                    PO_ErrMsg = "対象の受注データに対して、他処理から更新が行われています。" & vbCrLf &
                                                "(受注データヘッダ　データNo[" & PI_HdStruct.Bd(wIX).JDATA_NO & "])"
                                    GoTo PROC_RTN
                                End If
                            End If

                            '"受注データNo"+"受注明細SEQ"が同じものがすでに追加されているか
                            For ix As Integer = 0 To PO_JyuUpdList(wHitJDATA_NO).JMEI_SEQ.Count - 1
                                ' Detail sequences are kept unique within each order. Example:
                                ' rows (10,1), (10,2), (10,1) and (20,1) give order 10 with
                                ' sequences {1,2} and order 20 with {1}.
                                If PO_JyuUpdList(wHitJDATA_NO).JMEI_SEQ(ix) = PI_HdStruct.Bd(wIX).JMEI_SEQ Then
                                    wHitJMEI_SEQ = ix
                                    Exit For
                                End If
                            Next

                            If wHitJMEI_SEQ = -1 Then
                                '受注明細SEQを追加
                                PO_JyuUpdList(wHitJDATA_NO).JMEI_SEQ.Add(PI_HdStruct.Bd(wIX).JMEI_SEQ)
                                wHitJMEI_SEQ = PO_JyuUpdList(wHitJDATA_NO).JMEI_SEQ.Count - 1
                            End If

                        Else
                            PO_ErrMsg = "売上ボディ更新用構造体の設定に矛盾があります。" & vbCrLf &
                                            "（PI_HdStruct.Bd(" & wIX & ").JDATA_NO = " & PI_HdStruct.Bd(wIX).JDATA_NO & "、" & vbCrLf &
                                              "  PI_HdStruct.Bd(" & wIX & ").JYU_NO = '" & PI_HdStruct.Bd(wIX).JYU_NO & "、" & vbCrLf &
                                              "  PI_HdStruct.Bd(" & wIX & ").JMEI_SEQ = " & PI_HdStruct.Bd(wIX).JMEI_SEQ & "）" & vbCrLf &
                                            vbCrLf & "<CLS_D11_Uri.MakeJyuUpdList関数>"
                            GoTo PROC_RTN
                        End If
                    Else
                        ' A row without a detail sequence may have both order fields set or both
                        ' empty. Having exactly one of them set is rejected.
                        If (PI_HdStruct.Bd(wIX).JDATA_NO <> 0 And Trim(PI_HdStruct.Bd(wIX).JYU_NO) <> "") OrElse
                           (PI_HdStruct.Bd(wIX).JDATA_NO = 0 And Trim(PI_HdStruct.Bd(wIX).JYU_NO) = "") Then
                            'OK（受注No発番なし）
                        Else
                            PO_ErrMsg = "売上ボディ更新用構造体の設定に矛盾があります。" & vbCrLf &
                                        "（PI_HdStruct.Bd(" & wIX & ").JDATA_NO = " & PI_HdStruct.Bd(wIX).JDATA_NO & "、" & vbCrLf &
                                          "  PI_HdStruct.Bd(" & wIX & ").JYU_NO = '" & PI_HdStruct.Bd(wIX).JYU_NO & "、" & vbCrLf &
                                        vbCrLf & "<CLS_D11_Uri.MakeJyuUpdList関数>"
                            GoTo PROC_RTN
                        End If
                    End If
                End If
            Next

            '========================
            '終了処理
            '========================
            MakeJyuUpdList = C_RTN_NORMAL

        Catch ex As Exception
            ' As in the other methods, this message names the current method through frame 0 of a
            ' new StackTrace, and the result stays -255.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().ReflectedType.ToString() & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().Name
        End Try

PROC_RTN:
    End Function
#End Region

#Region "回収予定関連"
    ''' <summary>
    ''' 指定された値の伝票の、回収予定データを作成し、DBへInsertする
    ''' </summary>
    ''' <param name="PI_KaisyaCd"></param>回収予定データを作成する伝票の会社コード
    ''' <param name="PI_SeqskCd"></param>回収予定データを作成する伝票の請求先コード
    ''' <param name="PI_SimeYmd"></param>回収予定データを作成する伝票の請求締め日
    ''' <param name="PI_UriKin"></param>回収予定データを作成する伝票の請求金額（＝売上金額－売上額税金額－割戻金額）
    ''' <param name="PI_KaisyuMstRec"></param>PI_SeqskCdに対応する回収マスタレコード
    ''' <param name="PI_MntYmd"></param>登録ユーザーID兼対象伝票の削除者
    ''' <param name="PI_CanCommit"></param>コミットするかどうか trueの時コミットする
    ''' <param name="PO_ErrMsg"></param>エラーメッセージ
    ''' <param name="PI_DataNo"></param>R13からの取得元の請求データNo
    ''' <param name="PI_SeiqZan"></param>請求残額の上書き（現在の辞書仕様では負になりようがないため0以下の流入はないものとする）
    ''' <remarks>insert前のdelete処理がデフォルト有効なので呼び出し側では意識せず使えます</remarks>
    Public Function InsertKaisyuYoteiDataToDB(
                                               ByVal PI_KaisyaCd As String,
                                               ByVal PI_SeqskCd As String,
                                               ByVal PI_SimeYmd As String,
                                               ByVal PI_UriKin As Decimal,
                                               ByVal PI_KaisyuMstRec As CLS_M23_Kaisyu.gtypKaisyu,
                                               ByVal PI_MntYmd As String,
                                               ByVal PI_CanCommit As Boolean,
                                               ByRef PO_ErrMsg As String,
                                               Optional ByVal PI_DataNo As Integer = 0,
                                               Optional ByVal PI_SeiqZan As Decimal = 0
                                             ) As Integer

        ' Every failure path here leaves the result at -255. This includes a failed date
        ' calculation, a failed transaction start, and a failed delete or insert, each with
        ' PO_ErrMsg filled in where the shown code sets it.
        InsertKaisyuYoteiDataToDB = -255

        Dim wRtn As Integer                                 'サブルーチン・ファンクションの戻り値
        ' Up to two records are built in memory before any database call. A failed date
        ' calculation therefore exits before anything is deleted or inserted.
        Dim wKaisyuYoteiRec_Mem As New List(Of typKaisyuYotei) '回収予定データレコードのメモリ上での複製
        Dim wKaisyuYoteiRec As typKaisyuYotei               '回収予定データレコードの1つ
        ' This starts at the full amount and has the second record's share subtracted, so the two
        ' records always add up to PI_UriKin.
        Dim wRestUriKin As Decimal                          '回収予定A用売上金額の初期値
        Dim wInTrans As Boolean = False                     'ローカルトランザクション管理用　開始したか？

        Try
            '初期化
            PO_ErrMsg = ""
            wKaisyuYoteiRec_Mem.Clear()
            wRestUriKin = PI_UriKin

            '========================
            '回収予定日ｌレコード作成
            '========================
            '回収予定A(回収区分1で請求締め日＋回収加算月1、回収日1、請求残の初期値＝売上金額とする）
            wKaisyuYoteiRec.Initialize()
            wKaisyuYoteiRec.KAISYA_CD = PI_KaisyaCd
            wKaisyuYoteiRec.SEQSK_CD = PI_SeqskCd
            wKaisyuYoteiRec.DATA_NO = PI_DataNo
            ' The fields set here are shared by both records. Only the collection type, amount and
            ' collection date are replaced between the second record and the first.
            wKaisyuYoteiRec.SIME_YMD = Com06_DDto99(PI_SimeYmd)
            wKaisyuYoteiRec.SEIQ_ZAN = PI_SeiqZan

            '回収予定B(回収区分2で請求月＋回収加算月2、回収日2）
            Select Case PI_KaisyuMstRec.HAIBUN_HOU_FL
                Case genmHaibunHouFl.Over '割増　回収X　加算額　なので分更なし
                    ' In Over mode, a second record is only made when the amount is strictly above
                    ' the base amount. Example: sales 150000 with base 100000 gives the second
                    ' record 50000 and the first 100000. Sales of 100000 or less give only the
                    ' first record.
                    If PI_UriKin > PI_KaisyuMstRec.KIJUN_KIN Then
                        wKaisyuYoteiRec.KAISYU_SYU_FL = PI_KaisyuMstRec.KAISYU_SYU_FL_2
                        wKaisyuYoteiRec.KAISYU_KIN = PI_UriKin - PI_KaisyuMstRec.KIJUN_KIN '回収予定B用売額金額＝売上金額−基準額
                        wRtn = FK01.FK01_CalcYoteiYmd(PI_SimeYmd, PI_KaisyuMstRec.KAISYU_MON_2, PI_KaisyuMstRec.KAISYU_DAY_2, wKaisyuYoteiRec.KAISYU_YMD)
                        If wRtn <> FKCom.Com01Def.C_RTN_NORMAL Then
                            PO_ErrMsg = "回収予定日を算出できませんでした。" & vbCrLf &
                                        "(請求先コード[" & PI_SeqskCd & "]　" &
                                        "請求締日[" & PI_SimeYmd & "]　" &
                                        "回収加算月[" & PI_KaisyuMstRec.KAISYU_MON_2 & "]　" &
                                        "回収日[" & PI_KaisyuMstRec.KAISYU_DAY_2 & "])"
                            Exit Function
                        End If
                        'JG用形式に変換
                        wKaisyuYoteiRec.KAISYU_YMD = Com06_DDto99(wKaisyuYoteiRec.KAISYU_YMD)
                        wKaisyuYoteiRec_Mem.Add(wKaisyuYoteiRec)

                        '回収予定A用売額金額（＝売上金額−回収予定B用売額金額）
                        wRestUriKin -= wKaisyuYoteiRec.KAISYU_KIN

                    End If
                Case genmHaibunHouFl.Ritu   '率　常に分更あり
                    ' In Ritu mode, a rate of zero or less skips the second record, so the whole
                    ' amount goes to the first. Any other allocation mode also falls through with
                    ' a single record.
                    If PI_KaisyuMstRec.HAIBUN_RITU > 0 Then
                        wKaisyuYoteiRec.KAISYU_SYU_FL = PI_KaisyuMstRec.KAISYU_SYU_FL_2
                        '回収予定B用売額金額＝売上金額×分更率
                        '分更率は整数である前提で端数処理している
                        wKaisyuYoteiRec.KAISYU_KIN = COM07_RoundDecimal(PI_UriKin * PI_KaisyuMstRec.HAIBUN_RITU / 100, 0, Com07_RoundKbn.UpDown, False)

                        wRtn = FK01.FK01_CalcYoteiYmd(PI_SimeYmd, PI_KaisyuMstRec.KAISYU_MON_2, PI_KaisyuMstRec.KAISYU_DAY_2, wKaisyuYoteiRec.KAISYU_YMD)
                        If wRtn <> FKCom.Com01Def.C_RTN_NORMAL Then
                            PO_ErrMsg = "回収予定日を算出できませんでした。" & vbCrLf &
                                        "(請求先コード[" & PI_SeqskCd & "]　" &
                                        "請求締日[" & PI_SimeYmd & "]　" &
                                        "回収加算月[" & PI_KaisyuMstRec.KAISYU_MON_2 & "]　" &
                                        "回収日[" & PI_KaisyuMstRec.KAISYU_DAY_2 & "])"
                            Exit Function
                        End If
                        'JG用形式に変換
                        wKaisyuYoteiRec.KAISYU_YMD = Com06_DDto99(wKaisyuYoteiRec.KAISYU_YMD)
                        ' The second record is added before the first, so when both exist they are
                        ' inserted in that order.
                        wKaisyuYoteiRec_Mem.Add(wKaisyuYoteiRec)

                        '回収予定A用売額金額（＝売上金額−回収予定B用売額金額）
                        wRestUriKin -= wKaisyuYoteiRec.KAISYU_KIN
                    End If
            End Select

            '回収予定A用
            wKaisyuYoteiRec.KAISYU_SYU_FL = PI_KaisyuMstRec.KAISYU_SYU_FL_1
            ' The first record takes whatever is left after the second record's share. It is
            ' always added, even when no second record was made.
            wKaisyuYoteiRec.KAISYU_KIN = wRestUriKin
            wRtn = FK01.FK01_CalcYoteiYmd(PI_SimeYmd, PI_KaisyuMstRec.KAISYU_MON_1, PI_KaisyuMstRec.KAISYU_DAY_1, wKaisyuYoteiRec.KAISYU_YMD)
            If wRtn <> FKCom.Com01Def.C_RTN_NORMAL Then
                PO_ErrMsg = "回収予定日を算出できませんでした。" & vbCrLf &
                            "(請求先コード[" & PI_SeqskCd & "]　" &
                            "請求締日[" & PI_SimeYmd & "]　" &
                            "回収加算月[" & PI_KaisyuMstRec.KAISYU_MON_1 & "]　" &
                            "回収日[" & PI_KaisyuMstRec.KAISYU_DAY_1 & "])"
                Exit Function
            End If
            'JG用形式に変換
            wKaisyuYoteiRec.KAISYU_YMD = Com06_DDto99(wKaisyuYoteiRec.KAISYU_YMD)
            wKaisyuYoteiRec_Mem.Add(wKaisyuYoteiRec)

            '========================
            'DB関連処理
            '========================
            '-------------------------
            'トランザクション開始
            '-------------------------
            If PI_CanCommit Then
                ' The transaction is only opened here when this method may commit. Otherwise the
                ' delete and inserts join the caller's transaction.
                If m_Com01.BeginTrans() <> 0 Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    Exit Function
                End If
                wInTrans = True
            End If

            '回収予定データ削除
            '更新時、過去に発生したその請求先の回収予定データはすべて消す(実態と乖離するため)
            If PI_DataNo = 0 Then
                'キー＝請求先コード，請求締め日
                wRtn = Delete_R13_KAISYU_YOTEI(PI_KaisyaCd, PI_SeqskCd, PI_SimeYmd, PO_ErrMsg)
            Else
                'キー＝データNo
                wRtn = Delete_R13_KAISYU_YOTEI(PI_KaisyaCd, PI_DataNo, PO_ErrMsg)
            End If
            ' Old collection-schedule rows are removed before the new ones are inserted. They are
            ' keyed by customer code and closing date when no data number is given, and by data
            ' number otherwise. Calling this again for the same key therefore replaces the rows
            ' rather than adding to them.
            If wRtn <> FKCom.Com01Def.C_RTN_NORMAL Then
                Exit Function
            End If

            '回収予定データ追加
            '回収予定A(回収区分1で請求締め日＋回収加算月1、回収日1、請求残の初期値＝売上金額とする）
            '回収予定B(回収区分2で請求月＋回収加算月2、回収日2）
            For ix As Integer = 0 To wKaisyuYoteiRec_Mem.Count - 1
                ' If any insert fails, the method exits with -255 and Finally rolls back the
                ' delete and any earlier inserts, provided this method opened the transaction.
                wRtn = Insert_R13_KAISYU_YOTEI(wKaisyuYoteiRec_Mem(ix), PI_MntYmd, PO_ErrMsg)
                If wRtn <> FKCom.Com01Def.C_RTN_NORMAL Then
                    Exit Function
                End If
            Next


            '-------------------------
            'コミット
            '-------------------------
            If PI_CanCommit Then
                ' The commit happens only after the delete and every insert succeed. Clearing the
                ' flag stops the Finally block from rolling back.
                m_Com01.Commit()
                wInTrans = False
            End If

            InsertKaisyuYoteiDataToDB = C_RTN_NORMAL

        Catch ex As Exception
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().ReflectedType.ToString() & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().Name
        Finally
            'ロールバック
            If PI_CanCommit Then
                ' Exit Function inside the Try still runs Finally. So every early return after
                ' BeginTrans rolls back.
                If wInTrans Then
                    m_Com01.RollBack()
                    wInTrans = False
                End If
            End If
        End Try

    End Function
#End Region

#Region "ロック"
    ''' <summary>受注データヘッダー(D06)に対する排他処理</summary>
    ''' <param name="PI_JDataNo">受注No.(JDATA_NO相当)</param>
    ''' <param name="PO_ErrMsg">呼出し元に渡すエラーメッセージ</param>
    ''' <param name="PI_OldCnter">Sel時にユーザーが以前見てたvalue</param>
    ''' <returns> 0      :成功
    ''' <para>-100    :他処理で更新された</para>
    ''' <para>-150    :他処理で削除された</para>
    ''' <para>Other:SQLエラーにより失敗</para></returns>
    Public Function Lock_D06_JYU_HD(ByVal PI_KaisyaCd As String _
                                    , ByVal PI_JDataNo As Integer _
                                    , ByRef PO_ErrMsg As String _
                                    , Optional ByVal PI_OldCnter As Integer = -1 _
                                    ) As Integer

        ' The -255 result also covers a lock timeout, reported as LockErr, and any other
        ' unexpected result from ExecuteAdapter.
        Lock_D06_JYU_HD = -255

        Dim wRtn As Com01Def.Com01Err
        Dim wSQL As String
        Dim wDs As DataSet = Nothing

        Try
            PO_ErrMsg = ""
            wSQL = ""

            ' UPDLOCK on SQL Server holds an update lock on the row until the surrounding
            ' transaction ends, so this read only serialises writers while a transaction is open.
            ' The company code has its single quotes doubled before it is built into the SQL text.
            wSQL &= "SELECT CNTER FROM D06_JYU_HD WITH (UPDLOCK) "

            wSQL &= "WHERE "
            wSQL &= " JDATA_NO = " & PI_JDataNo & " AND "
            wSQL &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            wDs = New DataSet

            wRtn = m_Com01.ExecuteAdapter(wSQL, wDs, "")

            ' A lock timeout is reported separately from a missing row. The result stays -255
            ' rather than returning the conflict or not-found code.
            If wRtn = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他の処理で処理中のため更新できません。" & vbCrLf &
                            "(受注データヘッダ　データNo[" & PI_JDataNo & "])"
                GoTo PROC_RTN
            End If

            If wRtn = Com01Def.Com01Err.Ok Then
                If PI_OldCnter <> -1 Then
                    ' When the caller passes the counter it saw, a different stored counter means
                    ' another process changed the order header since then. The default of -1 skips
                    ' this comparison.
                    If CInt(wDs.Tables(0).Rows(0).Item("CNTER")) <> PI_OldCnter Then
                        'CNTER不一致（更新されている）
                        Lock_D06_JYU_HD = C_ERR_CONFLICT
                        PO_ErrMsg = "対象の受注データに対して、他処理から更新が行われています。" & vbCrLf &
                                    "(受注データヘッダ　データNo[" & PI_JDataNo & "])"
                        GoTo PROC_RTN
                    End If
                End If
            ElseIf wRtn = Com01Def.Com01Err.Inv Then
                ' The Inv result is reported as the order header already deleted, so the bulk
                ' delete passes this code straight back to its own caller.
                Lock_D06_JYU_HD = C_ERR_NOTFOUND
                PO_ErrMsg = "対象の受注データは既に削除されています。" & vbCrLf &
                            "(受注データヘッダ　データNo[" & PI_JDataNo & "])"
                GoTo PROC_RTN
            Else
                PO_ErrMsg = "対象の受注データのロックに失敗しました。" & vbCrLf &
                            "(受注データヘッダ　データNo[" & PI_JDataNo & "])"
                GoTo PROC_RTN
            End If

            '正常
            Lock_D06_JYU_HD = C_RTN_NORMAL

PROC_RTN:
        Catch ex As Exception
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().ReflectedType.ToString() & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().Name
        Finally
            ' The DataSet is disposed on every path, including GoTo exits and exceptions. Any
            ' error during disposal is swallowed so that it does not replace the result.
            Try
                If wDs IsNot Nothing Then
                    wDs.Dispose()
                    wDs = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try

    End Function
    ''' <summary>得意先マスタに対する排他処理</summary>
    ''' <param name="PI_TokskCd">得意先ｃｄ</param>
    ''' <param name="PI_NeedLock">ロックが必要かどうか</param>
    ''' <param name="PI_SimeType">締処理中の請求締処理である(対象マスタだけを更新する場合falseでよい)</param>
    ''' <param name="PO_ErrMsg">呼出し元に渡すエラーメッセージ</param>
    ''' <param name="PI_OldCnter">Sel時にユーザーが以前見てたvalue</param>
    ''' <returns> 0      :成功
    ''' <para>-100    :他処理で更新された</para>
    ''' <para>-150    :他処理で削除された</para>
    ''' <para>Other:SQLエラーにより失敗</para></returns>
    Public Function Lock_M32_TOKSK(ByVal PI_KaisyaCd As String _
                                    , ByVal PI_TokskCd As String _
                                    , ByVal PI_NeedLock As Boolean _
                                    , ByVal PI_SimeType As FKDef.genmSimeType _
                                    , ByRef PO_ErrMsg As String _
                                    , Optional ByVal PI_OldCnter As Integer = -1 _
                                    , Optional ByVal PI_DenSimeYmd As String = "" _
                                    ) As Integer

        ' The -255 result covers a lock timeout and unexpected database results. A separate -200
        ' marks a customer whose billing is already confirmed up to the slip's closing date.
        Lock_M32_TOKSK = -255

        Dim wRtn As Com01Def.Com01Err
        Dim wSQL As String
        Dim wDs As DataSet = Nothing

        Try
            PO_ErrMsg = ""
            wSQL = ""

            ' Without PI_NeedLock, the same row is read without UPDLOCK. The counter and
            ' confirmed-date checks still run, but no row lock is held.
            If PI_NeedLock Then
                wSQL &= "SELECT CNTER, TOKSK_RM,  SEIQ_KAKUTEI_YMD FROM M32_TOKSK WITH (UPDLOCK) "
            Else
                wSQL &= "SELECT CNTER, TOKSK_RM,  SEIQ_KAKUTEI_YMD FROM M32_TOKSK "
            End If

            wSQL &= "WHERE "
            wSQL &= " TOKSK_CD = '" & Replace(PI_TokskCd, "'", "''") & "' AND "
            wSQL &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            wDs = New DataSet

            wRtn = m_Com01.ExecuteAdapter(wSQL, wDs, "")

            If wRtn = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他の処理で処理中のため更新できません。" & vbCrLf &
                            "(得意先マスタ　得意先コード[" & PI_TokskCd & "])"
                GoTo PROC_RTN
            End If

            If wRtn = Com01Def.Com01Err.Ok Then
                If PI_OldCnter <> -1 Then
                    ' The counter comparison works as in Lock_D06_JYU_HD, and -1 skips it.
                    If CInt(wDs.Tables(0).Rows(0).Item("CNTER")) <> PI_OldCnter Then
                        'CNTER不一致（更新されている）
                        Lock_M32_TOKSK = C_ERR_CONFLICT
                        PO_ErrMsg = "対象の得意先マスタに対して、他処理から更新が行われています。" & vbCrLf &
                                    "(得意先マスタ　得意先コード[" & PI_TokskCd & "])"
                        GoTo PROC_RTN

                    End If
                End If
                ' The closing-period check only runs when a slip closing date is given and the
                ' closing type is not Tudo.
                If (PI_DenSimeYmd <> "") AndAlso (PI_SimeType <> FKDef.genmSimeType.Tudo) Then
                    '請求締め処理以外→請求確定済みの締め日の判定
                    Dim wYmd As String = Com06_99toDD(CStr(wDs.Tables(0).Rows(0).Item("SEIQ_KAKUTEI_YMD")).Trim)
                    Dim wDenSimeYmd As String = Com06_99toDD(PI_DenSimeYmd)
                    ' Both dates are converted with Com06_99toDD and compared as strings. A stored
                    ' confirmed date that is the same as or later than the slip's closing date
                    ' blocks the change, while a blank confirmed date never blocks it.
                    If (wYmd <> "") AndAlso (wYmd >= wDenSimeYmd) Then
                        '請求確定日が伝票締日以降の場合、すでに確定しているため
                        '更新できない
                        Lock_M32_TOKSK = -200
                        ' The message uses the customer's display name from the same locked row
                        ' along with its code, and shows the confirmed date twice.
                        PO_ErrMsg = CStr(wDs.Tables(0).Rows(0).Item("TOKSK_RM")).Trim & " [" & PI_TokskCd & "]　は " &
                                    Com06_DayFmt(wYmd) & " で請求確定済みです。" & vbCrLf &
                                    "請求締切日が " & Com06_DayFmt(wYmd) & " 以前の伝票は変更できません"
                        GoTo PROC_RTN

                    End If
                End If
            ElseIf wRtn = Com01Def.Com01Err.Inv Then
                ' A missing customer row maps to the not-found code with its own message. This
                ' matches the handling in the other lock methods.
                Lock_M32_TOKSK = C_ERR_NOTFOUND
                PO_ErrMsg = "対象の得意先マスタは既に削除されています。" & vbCrLf &
                            "(得意先マスタ　得意先コード[" & PI_TokskCd & "])"
                GoTo PROC_RTN
            Else
                PO_ErrMsg = "対象の得意先マスタのロックに失敗しました。" & vbCrLf &
                            "(得意先マスタ　得意先コード[" & PI_TokskCd & "])"
                GoTo PROC_RTN
            End If

            '正常
            Lock_M32_TOKSK = C_RTN_NORMAL

PROC_RTN:
        Catch ex As Exception
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().ReflectedType.ToString() & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().Name
        Finally
            ' The DataSet is disposed on every exit path, and errors raised during disposal are
            ' ignored.
            Try
                If wDs IsNot Nothing Then
                    wDs.Dispose()
                    wDs = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try

    End Function

    ''' <summary>売上データヘッダー(D11)に対する排他処理</summary>
    ''' <param name="PI_IsOyaData">PI_DataNo が 複数請求の親データの時 True</param>
    Public Function Lock_D11_URI_HD(ByVal PI_KaisyaCd As String _
                                 , ByVal PI_DataNo As Integer _
                                 , ByRef PO_ErrMsg As String _
                                 , Optional ByVal PI_OldCnter As Integer = -1 _
                                 , Optional ByVal PI_IsOyaData As Boolean = False _
                                 ) As Integer

        ' This follows the same result pattern as the other lock methods: -255 by default, the
        ' conflict code on a counter mismatch, the not-found code on Inv, and normal on success.
        Lock_D11_URI_HD = -255

        Dim wRtn As Com01Def.Com01Err
        Dim wSQL As String
        Dim wDs As DataSet = Nothing
        Dim wOyaWord As String = ""
        Try
            PO_ErrMsg = ""
            If PI_IsOyaData Then
                ' The prefix is inserted into each message when the data number refers to a parent
                ' record. This lets the user see which record of a multi-billing set failed.
                wOyaWord = "継続初回の"
            End If
            wSQL = ""

            ' The sales-header row is read with UPDLOCK, so the lock lasts until the caller's
            ' transaction ends. The data number is an Integer and is written into the SQL text
            ' directly.
            wSQL &= "SELECT CNTER FROM D11_URI_HD WITH (UPDLOCK) "

            wSQL &= "WHERE "
            wSQL &= " DATA_NO = " & PI_DataNo & " AND "
            wSQL &= " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            wDs = New DataSet

            wRtn = m_Com01.ExecuteAdapter(wSQL, wDs, "")

            If wRtn = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他の処理で処理中のため更新できません。" & vbCrLf &
                            "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                GoTo PROC_RTN
            End If

            If wRtn = Com01Def.Com01Err.Ok Then
                If PI_OldCnter <> -1 Then
                    ' When a counter is given, the stored value must equal it, or the conflict
                    ' code is returned with the prefixed message.
                    If CInt(wDs.Tables(0).Rows(0).Item("CNTER")) <> PI_OldCnter Then
                        'CNTER不一致（更新されている）
                        Lock_D11_URI_HD = C_ERR_CONFLICT
                        PO_ErrMsg = "対象の" & wOyaWord & "売上データに対して、他処理から更新が行われています。" & vbCrLf &
                                    "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                        GoTo PROC_RTN
                    End If
                End If
            ElseIf wRtn = Com01Def.Com01Err.Inv Then
                ' Inv is reported as the sales data already deleted, with the parent prefix when
                ' it applies.
                Lock_D11_URI_HD = C_ERR_NOTFOUND
                PO_ErrMsg = "対象の" & wOyaWord & "売上データは既に削除されています。" & vbCrLf &
                            "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                GoTo PROC_RTN
            Else
                PO_ErrMsg = "対象の" & wOyaWord & "売上データのロックに失敗しました。" & vbCrLf &
                            "(売上データヘッダ　データNo[" & PI_DataNo & "])"
                GoTo PROC_RTN
            End If

            '正常
            Lock_D11_URI_HD = C_RTN_NORMAL

PROC_RTN:
        Catch ex As Exception
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().ReflectedType.ToString() & vbCrLf &
                        New StackTrace().GetFrame(0).GetMethod().Name
        Finally
            ' The DataSet is disposed on every path, and any error during disposal is swallowed so
            ' that it does not change the result.
            Try
                If wDs IsNot Nothing Then
                    wDs.Dispose()
                    wDs = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try

    End Function

#End Region

End Class
