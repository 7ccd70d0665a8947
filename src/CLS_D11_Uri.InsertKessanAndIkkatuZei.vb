Option Explicit On
Option Strict On

Imports MiteRio.FKDef

Partial Public Class CLS_D11_Uri

    '*********************************************************************************************
    '処  理  名 :計算済データの新規追加
    '
    '関  数  名 :InsertOneDenpyo_Kessan
    '
    '戻      値 : -1 = 新規登録失敗
    '             -100 = 新規登録失敗（重複）
    '           : -255 = メッセージあり
    '           :    0 = 正常
    '
    '引      数 :　(INP)PI_HdStruct = ヘッダレコード＋ボディの行レコード
    '             (INP)PI_MntYmd = 処理日
    '             (OUT)PO_ErrMsg = エラーメッセージ
    '			  (OUT)PO_SaiWrnMsg	= 採番警告メッセージ
    '
    '機      能 : 計算済データ(ヘッダ・ボディ)をRecordに追加する
    '             請求時一括消費税のデータはこの関数で登録しない
    '
    '備      考 :
    '*********************************************************************************************
    Public Function InsertOneDenpyo_Kessan(ByRef PI_HdStruct As gtypUriHd, _
                                           ByVal PI_MntYmd As String, _
                                           ByRef PO_ErrMsg As String, _
                                           ByRef PO_SaiWrnMsg As String) As Integer

        ' Filled by FK01_GetSaiban. Its DATA_NO becomes the slip key, and its MAX_NO and DATA_NO
        ' are read again at the end for the remaining-numbers warning.
        Dim w_Saiban As typSaiban

        ' Stays -255 on every GoTo Exit_Function and on any exception. It becomes C_NORMAL only
        ' after the last check passes, so 0 is returned only when every step succeeded.
        Dim L_RET As Integer = -255
        ' Holds each callee's result for the check that follows it. It is never returned, so
        ' callee codes such as -100 are reported to the caller as -255.
        Dim L_FUNC_RET As Integer

        ' This function never begins, commits or rolls back a transaction, so the caller owns it.
        ' On any non-zero return, rows written before the failing step are left inside the
        ' caller's transaction.
        Try
            ' Both outputs are cleared first, so text left from an earlier call is not reported
            ' for this slip.
            PO_ErrMsg = ""
            PO_SaiWrnMsg = ""

            '引数・計算済データチェック
            '     PI_HdStruct.DEN_NO = 999999999（請求時一括消費税以外のデータであること）
            If PI_HdStruct.DEN_NO = 999999999 Then
                PO_ErrMsg = "請求時一括消費税伝票の追加処理をこの関数で行うことはできません。" & vbCrLf & _
                            "InsertOneDenpyo_IkkatuZei関数の方を利用してください。" & vbCrLf & _
                            "（PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf & vbCrLf & _
                            "<CLS_D11_Uri.InsertOneDenpyo関数>"
                ' Leaves before numbering, so no DATA_NO is taken and nothing is written for a
                ' lump-tax slip.
                GoTo Exit_Function
            End If

            '入力可能年月日（自）のチェック
            If Trim(gunyINP_MIN_YMD) <> "" Then
                ' Compares dates as strings, which orders them correctly only when both are in the
                ' same fixed-width year-month-day form. A blank bound skips the check.
                If (gunyINP_MIN_YMD) > PI_HdStruct.DEN_YMD Then
                    PO_ErrMsg = "伝票日付には、入力可能年月日自(" & ToYMDFormat(gunyINP_MIN_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & ")以降の日付のみ指定可能です。"
                    GoTo Exit_Function
                End If
            End If
            '入力可能年月日（至）のチェック
            If Trim(gunyINP_MAX_YMD) <> "" Then
                ' Only a DEN_YMD strictly later than the maximum is rejected, so a slip dated on
                ' the limit passes.
                If PI_HdStruct.DEN_YMD > (gunyINP_MAX_YMD) Then
                    PO_ErrMsg = "伝票日付には、入力可能年月日至(" & ToYMDFormat(gunyINP_MAX_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & ")以下の日付のみ指定可能です。"
                    GoTo Exit_Function
                End If
            End If

            '計算済データの採番処理
            L_FUNC_RET = FK01_GetSaiban(True, "5", PI_HdStruct.DEN_YMD, _
                                        w_Saiban.SAIBANHOU, w_Saiban.DATA_NO, w_Saiban.DEN_NO, PO_ErrMsg, _
                                        w_Saiban.MIN_NO, w_Saiban.MAX_NO)
            ' On failure, PO_ErrMsg keeps the numbering routine's message, and no row has been
            ' written yet.
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If
            ' PI_HdStruct is ByRef, so the caller sees the new DATA_NO and any replaced DEN_NO
            ' even if a later step fails.
            PI_HdStruct.DATA_NO = w_Saiban.DATA_NO
            ' DATA_NO always comes from numbering. With the Nyuryoku numbering method, the slip
            ' number typed by the user is kept.
            If w_Saiban.SAIBANHOU <> genmSaibanHou.Nyuryoku Then
                PI_HdStruct.DEN_NO = w_Saiban.DEN_NO
            End If

            'D11_URI_HDのInsert文作成
            L_FUNC_RET = Insert_D11_URI_HD(PI_HdStruct, PI_MntYmd, PO_ErrMsg)
            ' In this path the header is inserted before its lines. All the rows below are keyed
            ' by the same KAISYA_CD and DATA_NO.
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If

            'D12_URI_BDのInsert文作成
            'ループチェック
            For ii As Integer = 0 To PI_HdStruct.Bd.Count - 1
                '更新指示がAddの時だけ

                Select Case PI_HdStruct.Bd(ii).KousinSiji
                    ' Only lines flagged Add are inserted. The basic and auxiliary sub-lines are
                    ' checked only inside this branch, so they are never inserted under a line
                    ' that is not Add.
                    Case enmKouSiji.Add
                        'D12_URI_BDのInsert文作成
                        '★注意★計算済データの挿入関数では、通常行はこれでいい。
                        L_FUNC_RET = Insert_D12_URI_BD_NrmLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_HdStruct.Bd(ii), _
                                                            PI_MntYmd, PO_ErrMsg)
                        ' A failure here leaves the header and any earlier lines written. Undoing
                        ' them depends on the caller's transaction.
                        If L_FUNC_RET <> C_NORMAL Then
                            GoTo Exit_Function
                        End If
                        '【追加】基本行に更新があるなら、標準行以外のINSERT
                        '        加えて、スポット品名があるなら、スポット追加行を1行Insert
                        If PI_HdStruct.Bd(ii).KihonLine.KousinSiji = enmKouSiji.Add Then
                            '基本行
                            L_FUNC_RET = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_HdStruct.Bd(ii), _
                                                                        genmGyoSyuFl.Kihon, PI_HdStruct.Bd(ii).KihonLine, _
                                                                        PI_MntYmd, PO_ErrMsg)
                            ' The sub-line insert gets the whole parent line together with its
                            ' KihonLine, tagged genmGyoSyuFl.Kihon. The HosyoLine insert below
                            ' gets genmGyoSyuFl.Hosyo.
                            If L_FUNC_RET <> C_NORMAL Then
                                GoTo Exit_Function
                            End If
                        End If

                        '【追加】補助行に更新があるなら、標準行以外のINSERT
                        If PI_HdStruct.Bd(ii).HosyoLine.KousinSiji = enmKouSiji.Add Then
                            '補助行
                            L_FUNC_RET = Insert_D12_URI_BD_SubLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_HdStruct.Bd(ii), _
                                                                        genmGyoSyuFl.Hosyo, PI_HdStruct.Bd(ii).HosyoLine, _
                                                                        PI_MntYmd, PO_ErrMsg)
                            If L_FUNC_RET <> C_NORMAL Then
                                GoTo Exit_Function
                            End If
                        End If
                End Select
            Next

            'R11_GENYUKN(現場に有効な品名)のInsert
            L_FUNC_RET = Insert_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            ' This path writes no order-header lock, no customer lock, no shipment record, no
            ' billing record, no stock record and no collection schedule. It writes only the
            ' header, lines, R11 rows and history.
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If

            'データログへInsert
            If gunyRIREKI_KBN = genmRirekiKbn.Yes Then
                'DR11_URI_HD_LOGへInsert
                L_FUNC_RET = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, _
                                                    genmLogKbn.Insert, PI_MntYmd, PO_ErrMsg)
                ' History rows are written only when gunyRIREKI_KBN is Yes. Both the header log
                ' and the all-lines log must succeed.
                If L_FUNC_RET <> C_NORMAL Then
                    GoTo Exit_Function
                End If

                'DR12_URI_BD_LOGへInsert
                L_FUNC_RET = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, _
                                    genmLogKbn.Insert, PI_MntYmd, PO_ErrMsg)
                If L_FUNC_RET <> C_NORMAL Then
                    GoTo Exit_Function
                End If
            End If

            '採番警告メッセージの編集
            If w_Saiban.MAX_NO <> 0 Then
                ' Example: MAX_NO 100000 and DATA_NO 60000 leave 40000, shown as "40,000". The
                ' message is built before the site check, so it stays set even if that check then
                ' returns -255.
                If (w_Saiban.MAX_NO - w_Saiban.DATA_NO) < 50000 Then
                    PO_SaiWrnMsg = "*** 警告 ***" & vbCrLf & vbCrLf & _
                                    "伝票分類＝売上のデータNoが、" & vbCrLf & _
                                    "あと " & Format((w_Saiban.MAX_NO - w_Saiban.DATA_NO), "#,##0") & " 件で採番範囲の上限に達します。" & vbCrLf & _
                                    vbCrLf & _
                                    "システム担当者に連絡して下さい。"
                End If
            End If

            '現場使用区分チェック
            If PI_HdStruct.GENBA_CD.Trim() <> "" Then
                ' The search fills gusrFK02_Genba, and the usage check below reads it. The check
                ' therefore has to stay after this call.
                L_FUNC_RET = FK02_Search_Genba(PI_HdStruct.TOKSK_CD, PI_HdStruct.GENBA_CD, False, FK02Siyokbn.SiyoAll)

                If L_FUNC_RET <> C_NORMAL Then
                    ' A return of 15 is reported as the site already being deleted. Any other
                    ' non-zero return is reported as a failed lookup.
                    If L_FUNC_RET = 15 Then
                        PO_ErrMsg = "現場が既に削除されています。" & "得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    Else
                        PO_ErrMsg = "現場マスタの存在チェックに失敗しました。" & "得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                    End If
                    GoTo Exit_Function
                Else
                    ' The site must exist and be flagged for use. Any other usage setting blocks
                    ' registration.
                    If gusrFK02_Genba.SIYO_KBN <> genmSiyoKbn.SiyoOn Then
                        PO_ErrMsg = "現場の使用区分が「使用する」ではないため、売上伝票を登録できません。" & "得意先コード[" & PI_HdStruct.TOKSK_CD & "]、現場コード[" & PI_HdStruct.GENBA_CD & "]"
                        GoTo Exit_Function
                    End If
                End If
            End If

            ' The only assignment of success. Every branch above either jumps past it or falls
            ' through to it.
            L_RET = C_NORMAL

        Catch ex As Exception
            ' Frame 0 is this method, so the message names this class and this function. L_RET
            ' stays -255.
            Dim sf As StackFrame = New StackTrace().GetFrame(0)
            ' L_RET is still -255 here. Control then continues to Exit_Function.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString + vbCrLf & sf.GetMethod.Name
        End Try

' Every GoTo lands here with L_RET still -255, except the lock conflicts in
' InsertOneDenpyo_IkkatuZei, which pass through -150 or -100.
Exit_Function:
        ' Outside the Try, so every GoTo from inside the Try arrives here after leaving the Try
        ' block.
        Return L_RET
    End Function

    '*********************************************************************************************
    '処  理  名 :請求時一括消費税伝票の追加
    '
    '関  数  名 :InsertOneDenpyo_IkkatuZei
    '
    '戻      値 : -1 = 新規登録失敗
    '             -100 = 新規登録失敗（重複）
    '           : -150 = 更新・削除失敗（排他エラー）
    '           : -255 = メッセージあり
    '           :    0 = 正常
    '
    '引      数 :　(INP)PI_HdStruct = ヘッダレコード＋ボディの行レコード
    '             (INP)PI_MntYmd = 処理日
    '             (INP)PI_CanCommit = Commit・Rollbackを関数内で行う場合、True
    '             (OUT)PO_ErrMsg = エラーメッセージ
    '			  (OUT)PO_SaiWrnMsg	= 採番警告メッセージ
    '             (IN)PI_NeedTokskLock = 得意先ロックをかける必要があるならTrue
    '
    '機      能 : 請求時一括消費税(ヘッダ・ボディ)をRecordに追加する
    '
    '備      考 :
    '*********************************************************************************************
    Public Function InsertOneDenpyo_IkkatuZei(ByRef PI_HdStruct As gtypUriHd, _
                                           ByVal PI_MntYmd As String, _
                                           ByVal PI_CanCommit As Boolean, _
                                           ByRef PO_ErrMsg As String, _
                                           ByRef PO_SaiWrnMsg As String, _
                                           Optional ByVal PI_NeedTokskLock As Boolean = True) As Integer

        ' Numbering result. DATA_NO goes onto the header and MAX_NO feeds the warning after the
        ' commit.
        Dim w_Saiban As typSaiban

        ' -255 unless the lock step passes through -150 or -100, or every step succeeds and
        ' C_NORMAL is set.
        Dim L_RET As Integer = -255
        Dim L_FUNC_RET As Integer

        ' True only while a transaction begun by this call is open and not yet committed. Finally
        ' rolls back only when it is set.
        Dim canRollback As Boolean = False

        Try
            ' Cleared first so neither output carries text from an earlier call.
            PO_ErrMsg = ""
            PO_SaiWrnMsg = ""

            '引数・請求時一括消費税データチェック
            '     PI_HdStruct.DEN_NO = 999999999（請求時一括消費税データであること）
            If PI_HdStruct.DEN_NO <> 999999999 Then
                PO_ErrMsg = "通常伝票の追加処理をこの関数で行うことはできません。" & vbCrLf & _
                            "InsertOneDenpyo関数の方を利用してください。" & vbCrLf & _
                            "（PI_HdStruct.DEN_NO = '" & PI_HdStruct.DEN_NO & "'）" & vbCrLf & vbCrLf & _
                            "<CLS_D11_Uri.InsertOneDenpyo_IkkatuZei関数>"
                ' A normal slip is refused before any transaction or numbering, so Finally has
                ' nothing to roll back.
                GoTo Exit_Function
            End If
            '伝票行の数チェック
            If PI_HdStruct.Bd.Count < 1 Then
                PO_ErrMsg = "ボディのリストの件数が不正です。" & vbCrLf & _
                            "（PI_HdStruct.Bd.Count = " & PI_HdStruct.Bd.Count & "'）" & vbCrLf & vbCrLf & _
                            "<CLS_D11_Uri.InsertOneDenpyo_IkkatuZei関数>"
                ' At least one line is required. The count check runs before the transaction
                ' opens.
                GoTo Exit_Function
            End If

            '入力可能年月日（自）のチェック
            If Trim(gunyINP_MIN_YMD) <> "" Then
                ' Same inclusive string-compared date window as the other insert paths. A blank
                ' bound disables it.
                If (gunyINP_MIN_YMD) > PI_HdStruct.DEN_YMD Then
                    PO_ErrMsg = "伝票日付には、入力可能年月日自(" & ToYMDFormat(gunyINP_MIN_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & ")以降の日付のみ指定可能です。"
                    GoTo Exit_Function
                End If
            End If
            '入力可能年月日（至）のチェック
            If Trim(gunyINP_MAX_YMD) <> "" Then
                If PI_HdStruct.DEN_YMD > (gunyINP_MAX_YMD) Then
                    PO_ErrMsg = "伝票日付には、入力可能年月日至(" & ToYMDFormat(gunyINP_MAX_YMD, FORMAT_DATE_TYPE.SLASH_YMD) & ")以下の日付のみ指定可能です。"
                    ' Still before BeginTrans, so a date failure leaves no transaction to undo.
                    GoTo Exit_Function
                End If
            End If


            '追加なので、先にBegintransする
            If PI_CanCommit Then
                ' Opened after all validation and before numbering. When PI_CanCommit is True,
                ' every write from numbering onward is therefore inside it.
                If m_Com01.BeginTrans() <> C_NORMAL Then
                    PO_ErrMsg = "トランザクションの開始に失敗しました。"
                    ' canRollback is still False, so Finally does not roll back a transaction that
                    ' never opened.
                    GoTo Exit_Function
                End If
                ' Set only after BeginTrans succeeds, so Finally never rolls back a transaction
                ' that was not opened.
                canRollback = True
            End If

            '請求時一括消費税データの採番処理
            L_FUNC_RET = FK01_GetSaiban(True, "5", PI_HdStruct.DEN_YMD, _
                                        w_Saiban.SAIBANHOU, w_Saiban.DATA_NO, w_Saiban.DEN_NO, PO_ErrMsg, _
                                        w_Saiban.MIN_NO, w_Saiban.MAX_NO)
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If
            ' Only DATA_NO is taken from numbering. DEN_NO is not replaced, so it stays 999999999,
            ' which marks this header as a lump-tax slip for the Upd and Del dispatch in
            ' WriteFromList.
            PI_HdStruct.DATA_NO = w_Saiban.DATA_NO


            ' When the caller already holds the customer lock, both the lock call and its result
            ' check are skipped. The closing-date update below still runs.
            If Not PI_NeedTokskLock Then GoTo ROCK_Success_Label    '呼出し側で得意先ロック済み
            '計上済み指定の場合
            If PI_HdStruct.KEIJO_FL = FKDef.genmKeijoFl.Sumi Then
                'ここで引数「締区分　＝　締処理」に伴うロックを掛けている（各関数内で、IF文により制御）
                L_FUNC_RET = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD _
                                            , True _
                                            , PI_HdStruct.SIME_TYPE _
                                            , PO_ErrMsg _
                                            , PI_HdStruct.M32_CNTER _
                                            , PI_HdStruct.SIME_YMD)
            Else
                'ここで引数「締区分　＝　締処理」ではない場合のロックを掛ける
                L_FUNC_RET = Lock_M32_TOKSK(PI_HdStruct.KAISYA_CD, PI_HdStruct.TOKSK_CD _
                                            , True _
                                            , PI_HdStruct.SIME_TYPE _
                                            , PO_ErrMsg _
                                            , PI_HdStruct.M32_CNTER _
                                            , "")
            End If
            ' -150 (lock conflict) and -100 (duplicate) are returned as they are so the caller can
            ' tell them apart. Other failures return -255 with the message.
            Select Case L_FUNC_RET
                Case -150, -100
                    ' The only path that returns a code other than -255 or 0. Finally still rolls
                    ' back when this call opened the transaction.
                    L_RET = L_FUNC_RET
                    GoTo Exit_Function
                Case C_NORMAL
                    GoTo ROCK_Success_Label
                Case Else
                    GoTo Exit_Function
            End Select

' Reached both with a successful lock and with the lock skipped. From here, every step runs the
' same way.
ROCK_Success_Label:

            'M32_TOKSKの更新（締日のみ）
            L_FUNC_RET = Update_M32_TOKSK_SimegoOnly(PI_HdStruct.KAISYA_CD, PI_HdStruct.SEQSK_CD _
                                                , PI_HdStruct.SIME_YMD, PI_MntYmd, PO_ErrMsg)
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If

            'D11_URI_HDのInsert文作成
            L_FUNC_RET = Insert_D11_URI_HD(PI_HdStruct, PI_MntYmd, PO_ErrMsg)
            ' As in InsertOneDenpyo_Kessan, the header row goes in before the detail rows.
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If

            'D12_URI_BDのInsert文作成
            '★注意★ここでは、更新指示のif文は存在しない。
            '        なぜならば、存在しない行は引数の時点で無いため。
            If PI_HdStruct.Bd.Count > 0 Then
                '存在する行すべてを処理するためFor文を使用する
                For ii As Integer = 0 To PI_HdStruct.Bd.Count - 1
                    'D12_URI_BDのInsert文作成
                    L_FUNC_RET = Insert_D12_URI_BD_NrmLine(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_HdStruct.Bd(ii), _
                                                        PI_MntYmd, PO_ErrMsg)
                    ' Every line is inserted as a normal line regardless of its KousinSiji, and no
                    ' basic or auxiliary sub-lines are written for lump-tax slips.
                    If L_FUNC_RET <> C_NORMAL Then
                        GoTo Exit_Function
                    End If
                Next
            End If
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If

            'R11_GENYUKN(現場に有効な品名)のInsert
            L_FUNC_RET = Insert_R11_URINYUKN(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, PI_MntYmd, PO_ErrMsg)
            ' Written after the header and all lines, keyed by DATA_NO.
            If L_FUNC_RET <> C_NORMAL Then
                GoTo Exit_Function
            End If

            'R12_SEIQへINSERT
            If PI_HdStruct.SIME_TYPE = genmSimeType.SimeSyori Then
                ' Written only when SIME_TYPE is SimeSyori. InsertOneDenpyo tests for Tuki
                ' instead.
                L_FUNC_RET = Insert_R12_SEIQ(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, _
                                                PI_MntYmd, PO_ErrMsg)
                If L_FUNC_RET <> C_NORMAL Then
                    GoTo Exit_Function
                End If
            End If

            '回収予定データ自動作成がReMakeの時
            If PI_HdStruct.AutoMake_KaisyuYoteiData = enmAutoMakeKaisyuYotei.ReMake Then
                '請求時一括消費税は請求書として確定するので、必ず数量0で考える
                L_FUNC_RET = InsertKaisyuYoteiDataToDB(PI_HdStruct.KAISYA_CD, _
                                                        PI_HdStruct.SEQSK_CD, _
                                                        PI_HdStruct.SIME_YMD, _
                                                        PI_HdStruct.GokeiKin_for_KaisyuYoteiData, _
                                                        PI_HdStruct.KaisyuMstRec, _
                                                        PI_MntYmd, False, PO_ErrMsg, _
                                                        PI_HdStruct.DATA_NO, _
                                                        Decimal.Zero)
                ' On failure, Finally undoes the header, lines and R11 rows when this call owns
                ' the transaction.
                If L_FUNC_RET <> C_NORMAL Then
                    GoTo Exit_Function
                End If
            End If

            'データログへInsert
            If gunyRIREKI_KBN = genmRirekiKbn.Yes Then
                'DR11_URI_HD_LOGへInsert
                L_FUNC_RET = Insert_DR11_URI_HD_LOG(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, _
                                                    genmLogKbn.Insert, PI_MntYmd, PO_ErrMsg)
                ' History is written only when gunyRIREKI_KBN is Yes. It runs before the commit,
                ' so a logging failure undoes the whole slip.
                If L_FUNC_RET <> C_NORMAL Then
                    GoTo Exit_Function
                End If

                'DR12_URI_BD_LOGへInsert
                L_FUNC_RET = Insert_DR12_URI_BD_LOG_All(PI_HdStruct.KAISYA_CD, PI_HdStruct.DATA_NO, _
                                    genmLogKbn.Insert, PI_MntYmd, PO_ErrMsg)
                ' The last write before the commit. The warning and the return value are set after
                ' it.
                If L_FUNC_RET <> C_NORMAL Then
                    GoTo Exit_Function
                End If
            End If

            'コミット（Insert完了）
            If PI_CanCommit Then
                ' When PI_CanCommit is False, nothing is committed here and the caller decides the
                ' outcome.
                m_Com01.Commit()
                ' Cleared right after Commit so that Finally does not roll back a committed slip.
                canRollback = False
            End If

            '採番警告メッセージの編集
            If w_Saiban.MAX_NO <> 0 Then
                ' Checked after the Commit, so the warning only informs the user and never affects
                ' the stored data or the return value.
                If (w_Saiban.MAX_NO - w_Saiban.DATA_NO) < 50000 Then
                    ' Example: MAX_NO 500000 and DATA_NO 470000 leave 30000, shown as "30,000".
                    ' The warning never changes the return value of 0.
                    PO_SaiWrnMsg = "*** 警告 ***" & vbCrLf & vbCrLf & _
                                    "伝票分類＝売上のデータNoが、" & vbCrLf & _
                                    "あと " & Format((w_Saiban.MAX_NO - w_Saiban.DATA_NO), "#,##0") & " 件で採番範囲の上限に達します。" & vbCrLf & _
                                    vbCrLf & _
                                    "システム担当者に連絡して下さい。"
                End If
            End If

            ' Set only after the commit and the warning, so 0 means every write succeeded.
            L_RET = C_NORMAL

        Catch ex As Exception
            ' Frame 0 is this method, so the message names this class and this function. The
            ' Finally below still rolls back.
            Dim sf As StackFrame = New StackTrace().GetFrame(0)
            ' L_RET keeps its value at this point, normally -255.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & sf.GetMethod().ReflectedType.ToString + vbCrLf & sf.GetMethod.Name
        Finally
            ' Leaving the Try by GoTo Exit_Function also runs this Finally. Any early exit after
            ' BeginTrans therefore rolls back, while a successful Commit has already cleared
            ' canRollback.
            If PI_CanCommit Then
                ' False after a successful Commit and when BeginTrans failed, so this rolls back
                ' only an open transaction that this call began.
                If canRollback Then
                    m_Com01.RollBack()
                    canRollback = False
                End If
            End If
        End Try

Exit_Function:
        ' Returns 0 on success, -150 or -100 from the lock step, and -255 for every other failure.
        Return L_RET
    End Function

End Class
