' Provides the sales-slip helpers that delete collection schedule rows in R13_KAISYU_YOTEI, flag
' rows in M32_TOKSK, query D12_URI_BD joined to M52_HIN, rebuild the consumption tax lines of a
' slip, and prepare collection-method data for per-invoice billing. The database methods share one
' pattern. Each clears PO_ErrMsg, starts its result at -255 and builds SQL by concatenation with
' single quotes doubled. It runs the SQL through m_Com01 or gcnnMain and sets the result to 0 only
' when every step succeeded, so any Exit Try returns -255 with a message. SetBdList_DenpyoZei
' works only on the in-memory slip: it numbers new rows, totals tax through FK22, applies rounding
' differences, and appends tax lines marked Add, Upd or Del, using SetBd_DenSotoLine to fill each
' one.
Option Strict Off
Option Explicit On

Imports CASTCommon
Imports System.Data.SqlClient
Imports FKCommon
Imports FKCommon.Util


Partial Public Class CLS_D11_Uri

    '''=========================================================================================
    ''' <summary>
    ''' 回収予定データ削除
    ''' </summary>
    ''' <param name="PI_KaisyaCd">(INput)会社コード</param>
    ''' <param name="PI_DataNo">(INput)売上データNO</param>
    ''' <param name="PO_ErrMsg">(Output)エラーメッセージ</param>
    ''' <returns>0=正常終了、0以外=異常終了</returns>
    ''' <remarks></remarks>
    ''' <History>
    ''' </History>
    ''' <create>2011/08/17</create>
    ''' <update></update>
    '''=========================================================================================
    Public Function Delete_R13_KAISYU_YOTEI(ByVal PI_KaisyaCd As String, ByVal PI_DataNo As Integer, ByRef PO_ErrMsg As String) As Integer
        ' The result starts at -255 and becomes 0 only after the delete reports success, so both
        ' Exit Try paths and the catch return -255 with PO_ErrMsg set. Callers test for 0.
        Dim rtn As Integer = -255
        Dim RtnCode As Com01Def.Com01Err

        Try
            PO_ErrMsg = ""

            Dim strSql As String = ""

            'DELETESQL
            strSql = ""
            ' Deletes every collection schedule row for one sales data number within the company.
            ' PI_DataNo is an Integer and is concatenated without quotes, while the company code
            ' has its single quotes doubled so the literal stays well formed.
            strSql = strSql & "DELETE FROM R13_KAISYU_YOTEI "
            strSql = strSql & "WHERE "
            strSql = strSql & " DATA_NO = " & PI_DataNo & " AND "
            strSql = strSql & " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            'SQL文実行()
            RtnCode = m_Com01.RunSql(strSql, 0)

            ' A lock conflict gets its own message so the user knows another process holds the
            ' rows. Any other non-success code gets the generic failure message, and both messages
            ' carry the data number.
            If RtnCode = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
                            "(回収予定データ　売上データNo[" & PI_DataNo & "])"
                Exit Try
            ElseIf RtnCode <> Com01Def.Com01Err.Suc Then
                PO_ErrMsg = "回収予定データの更新に失敗しました。" & vbCrLf & _
                            "(回収予定データ　売上データNo[" & PI_DataNo & "])"
                Exit Try
            End If
            '
            rtn = 0


        Catch ex As Exception
            ' A StackTrace built inside the catch has the current method as frame 0. The message
            ' therefore ends with this class and method name after the exception text, and the
            ' result stays -255.
            Dim objSt As New StackTrace()
            Dim objStFm As StackFrame = objSt.GetFrame(0)

            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        objStFm.GetMethod.ReflectedType.ToString & vbCrLf & _
                        objStFm.GetMethod.Name
        Finally

        End Try

        Return rtn
    End Function

    '''=========================================================================================
    ''' <summary>
    ''' 回収予定データ削除
    ''' </summary>
    ''' <param name="PI_KaisyaCd">(INput)会社コード</param>
    ''' <param name="PI_SeqskCd">(INput)請求先コード</param>
    ''' <param name="PI_SimeYmd">(INput)請求締日</param>
    ''' <param name="PI_PreSimeYmd">(INput)前回請求締日</param>
    ''' <param name="PO_ErrMsg">(Output)エラーメッセージ</param>
    ''' <returns>0=正常終了、0以外=異常終了</returns>
    ''' <remarks></remarks>
    ''' <History>
    ''' </History>
    ''' <create>2011/08/17</create>
    ''' <update></update>
    '''=========================================================================================
    Public Function Delete_R13_KAISYU_YOTEI_SIMEHANI(ByVal PI_KaisyaCd As String, _
                                                    ByVal PI_SeqskCd As String, _
                                                    ByVal PI_SimeYmd As String, _
                                                    ByVal PI_PreSimeYmd As String, _
                                                    ByRef PO_ErrMsg As String) As Integer
        ' Same return convention as the single-slip delete: -255 unless the delete succeeds.
        Dim rtn As Integer = -255
        Dim RtnCode As Com01Def.Com01Err

        Try
            PO_ErrMsg = ""

            Dim strSql As String = ""

            'DELETESQL
            strSql = ""
            ' Removes one billing customer's schedule rows whose closing date is after the
            ' previous close and up to and including the current close, a half-open range. Both
            ' dates pass through Com06_DDto99 and are compared as strings, so the stored column
            ' and the converted values must share one format. Example: with previous close P and
            ' current close C, a row at P is kept and a row at C is deleted.
            strSql = strSql & "DELETE FROM R13_KAISYU_YOTEI "
            strSql = strSql & "WHERE "
            strSql = strSql & " SEQSK_CD = '" & Replace(PI_SeqskCd, "'", "''") & "' AND "
            strSql = strSql & " SIME_YMD > '" & Replace(Com06_DDto99(PI_PreSimeYmd), "'", "''") & "' AND "
            strSql = strSql & " SIME_YMD <= '" & Replace(Com06_DDto99(PI_SimeYmd), "'", "''") & "' AND "
            strSql = strSql & " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            'SQL文実行()
            RtnCode = m_Com01.RunSql(strSql, 0)

            ' Both messages name the billing customer and the current closing date so the failing
            ' range can be identified.
            If RtnCode = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
                            "(回収予定データ　請求先コード[" & PI_SeqskCd & "]　請求締日[" & PI_SimeYmd & "])"
                Exit Try
            ElseIf RtnCode <> Com01Def.Com01Err.Suc Then
                PO_ErrMsg = "回収予定データの更新に失敗しました。" & vbCrLf & _
                            "(回収予定データ　請求先コード[" & PI_SeqskCd & "]　請求締日[" & PI_SimeYmd & "])"
                Exit Try
            End If
            '
            rtn = 0


        Catch ex As Exception
            Dim objSt As New StackTrace()
            Dim objStFm As StackFrame = objSt.GetFrame(0)

            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        objStFm.GetMethod.ReflectedType.ToString & vbCrLf & _
                        objStFm.GetMethod.Name
        Finally

        End Try

        Return rtn
    End Function

    '''=========================================================================================
    ''' <summary>
    ''' 得意先マスタの締後変更フラグ更新 [締後印字専用]
    ''' </summary>
    ''' <param name="PI_KaisyaCd">(INput)会社コード</param>
    ''' <param name="PI_SeqskCd">(INput)請求先コード</param>
    ''' <param name="PI_SimeYmd">(INput)請求締日</param>
    ''' <param name="PI_MntYmd">(INput)変更年月日</param>
    ''' <param name="PO_ErrMsg">(Output)エラーメッセージ</param>
    ''' <returns>0=正常終了、0以外=異常終了</returns>
    ''' <remarks></remarks>
    ''' <History>
    ''' </History>
    ''' <create>2011/08/17</create>
    ''' <update></update>
    '''=========================================================================================
    Public Function Update_M32_TOKSK_SimegoOnly(ByVal PI_KaisyaCd As String, _
                                                ByVal PI_SeqskCd As String, _
                                                ByVal PI_SimeYmd As String, _
                                                ByVal PI_MntYmd As String, _
                                                ByRef PO_ErrMsg As String) As Integer
        ' Returns -255 for lock conflicts, other failures and exceptions, and 0 only when the
        ' update succeeds.
        Dim rtn As Integer = -255
        Dim RtnCode As Com01Def.Com01Err

        Try
            PO_ErrMsg = ""

            Dim strSql As String = ""

            'UPDATESQL
            strSql = ""
            ' Sets SIME_GO_HENKO_FL to 1 on customer rows whose SEIQ_SIM_YMD equals PI_SimeYmd
            ' exactly. Unlike the range delete, the date is used as passed, without Com06_DDto99.
            strSql = strSql & "UPDATE M32_TOKSK SET "
            strSql = strSql & " SIME_GO_HENKO_FL = 1 "
            strSql = strSql & "WHERE "
            strSql = strSql & " SEQSK_CD = '" & Replace(PI_SeqskCd, "'", "''") & "' AND "
            strSql = strSql & " SEIQ_SIM_YMD = '" & Replace(PI_SimeYmd, "'", "''") & "' AND "
            strSql = strSql & " KAISYA_CD = '" & Replace(PI_KaisyaCd, "'", "''") & "' "

            'SQL文実行()
            RtnCode = m_Com01.RunSql(strSql, 0)

            ' Errors identify the row only by billing customer code; the closing date is not
            ' included in the message.
            If RtnCode = Com01Def.Com01Err.LockErr Then
                PO_ErrMsg = "他で処理中のため、更新処理ができませんでした。" & vbCrLf & _
                            "(得意先マスタ　請求先コード[" & PI_SeqskCd & "])"
                Exit Try
            ElseIf RtnCode <> Com01Def.Com01Err.Suc Then
                PO_ErrMsg = "得意先マスタの更新に失敗しました。" & vbCrLf & _
                            "(得意先マスタ　請求先コード[" & PI_SeqskCd & "])"
                Exit Try
            End If
            '
            rtn = 0


        Catch ex As Exception
            Dim objSt As New StackTrace()
            Dim objStFm As StackFrame = objSt.GetFrame(0)

            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        objStFm.GetMethod.ReflectedType.ToString & vbCrLf & _
                        objStFm.GetMethod.Name
        Finally

        End Try

        Return rtn
    End Function

    '''=========================================================================================
    ''' <summary>
    ''' 売上データBD から掛け売上分の掛け売上総額取得
    ''' </summary>
    ''' <param name="PI_DataNo">(INput)売上データNo</param>
    ''' <returns></returns>
    '''=========================================================================================
    '''<Histry>
    ''' </Histry>
    ''' <create>2011/08/19</create>
    ''' <update></update>
    Public Function Seek_D12_URI_BD_for_KasiwatasiSokuden(ByVal PI_DataNo As Integer, ByRef PO_ErrMsg As String) As Integer

        ' Returns 0 when the query runs, 15 when ExecuteAdapter reports Inv, and -255 for other
        ' read failures or exceptions.
        Dim RtnSts As Integer = -255
        Dim Rtn As Com01Def.Com01Err
        Dim strSQL As String
        Dim RecData As DataSet = Nothing

        Try
            PO_ErrMsg = ""

            strSQL = ""
            ' Selects detail rows of the given slip whose DENKU_CD is 510 or 520 and whose item
            ' has NOUHIN_PRIN_FL = 1. The company code comes from gstrKaiCd, not from a parameter,
            ' and filters both the join and the detail table.
            strSQL = strSQL & "SELECT "
            strSQL = strSQL & " D12.DATA_NO "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & " D12_URI_BD AS D12 "
            strSQL = strSQL & " INNER JOIN M52_HIN AS M52 ON "
            strSQL = strSQL & "  (D12.HIN_CD = M52.HIN_CD AND "
            strSQL = strSQL & "   M52.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "') "
            strSQL = strSQL & "WHERE "
            strSQL = strSQL & " D12.DATA_NO = " & PI_DataNo & " AND "
            strSQL = strSQL & " D12.DENKU_CD IN ('510', '520') AND "
            strSQL = strSQL & " M52.NOUHIN_PRIN_FL = 1 AND "
            strSQL = strSQL & " D12.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' "

            RecData = New DataSet
            ' This query runs through gcnnMain, while the update and delete methods use m_Com01.
            Rtn = gcnnMain.ExecuteAdapter(strSQL, RecData, "")
            If Rtn <> Com01Def.Com01Err.Suc Then
                ' Inv is kept apart from other failures. It yields 15 with PO_ErrMsg left empty,
                ' so the caller can distinguish it from a real read error, which gets a message
                ' and -255.
                If Rtn = Com01Def.Com01Err.Inv Then
                    RtnSts = 15
                    Exit Try
                End If
                PO_ErrMsg = "売上データ、商品マスタの読み込みに失敗しました。"
                Exit Try
            End If

            RtnSts = 0

        Catch ex As Exception
            ' The catch reports the exception text plus this class and method name, as in the
            ' methods above.
            Dim objSt As New StackTrace()
            Dim objStFm As StackFrame = objSt.GetFrame(0)

            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                         objStFm.GetMethod.ReflectedType.ToString & vbCrLf & _
                         objStFm.GetMethod.Name
        Finally
            ' Disposal runs on every path. Any exception it throws is swallowed, so it cannot
            ' replace the status already chosen.
            Try
                If RecData IsNot Nothing Then
                    RecData.Dispose()
                    RecData = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try
        Return RtnSts
    End Function
    '''=========================================================================================
    ''' <summary>
    ''' 課税です更新行追加処理
    ''' </summary>
    ''' <param name="PI_TaxProcFl">(INPUT)税処理区分</param>
    ''' <param name="PI_TaxHsuFl">(INPUT)税計算方式</param>
    ''' <param name="PI_TotalByZeirit">(INPUT)課税率毎集計List</param>
    ''' <param name="PI_ZeiCyoseiAri">(INOUTPUT)事前調整有Flag</param>
    ''' <param name="PO_Hd_old">(OUTPUT)更新後売上データHDレコード</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <History>
    ''' </History>
    ''' <create>2012/04/04</create>
    ''' <update></update>
    '''=========================================================================================
    Public Function SetBdList_DenpyoZei(ByVal PI_TaxProcFl As genmTaxProcFl, _
                                        ByVal PI_TaxHsuFl As genmTaxHsuFl, _
                                        ByVal PI_GenKakeFl As genmGenKakeFl, _
                                        ByRef PI_ZeiCyoseiAri As Boolean, _
                                        ByRef PI_TotalByZeirit As List(Of gtypTotalByZeirit), _
                                        ByRef PO_Hd As gtypUriHd, _
                                        ByRef PO_Hd_old As gtypUriHd, _
                                        ByRef PO_ErrMsg As String) As Integer

        ' The result is 0 only when the whole rebuild finishes. PO_Hd.Bd is changed in place, and
        ' the totals list is handed back through the ByRef parameter.
        Dim rtn As Integer = -255
        Dim MeisaiSeq_idx As Integer
        Dim UriBd_wk As gtypUriBd
        ' Tax lines are numbered upward from gunyTAX_LAST_LINE_NO. The first tax line built takes
        ' this number and each later one adds 1.
        Dim taxLineNo_lastzeimeisai As Integer = gunyTAX_LAST_LINE_NO
        ' Holds the old slip's saved tax lines so each can be reused as an update or appended
        ' again for deletion.
        Dim taxBdLst As List(Of gtypUriBd) = New List(Of gtypUriBd) 'ver.1.06 2015/02/27 変数宣言追加
        Try
            PO_ErrMsg = ""

            ' MeisaiSeq_idx ends as the largest MEI_SEQ among old and current rows, so newly
            ' assigned numbers cannot collide with saved ones.
            MeisaiSeq_idx = 0
            '明細SEQの最大値を求める
            If Not PO_Hd_old.DATA_NO = 0 Then
                For i As Integer = 0 To PO_Hd_old.Bd.Count - 1
                    If MeisaiSeq_idx < PO_Hd_old.Bd(i).MEI_SEQ Then
                        MeisaiSeq_idx = PO_Hd_old.Bd(i).MEI_SEQ
                    End If

                    ' Any old row with LINE_NO at or beyond gunyTAX_LAST_LINE_NO is treated as a
                    ' tax line.
                    If PO_Hd_old.Bd(i).LINE_NO >= gunyTAX_LAST_LINE_NO Then
                        Dim taxBd_workX As New gtypUriBd
                        taxBd_workX = PO_Hd_old.Bd(i)
                        taxBdLst.Add(taxBd_workX)
                    End If
                Next
            End If

            ' Current rows are scanned as well, because they may carry MEI_SEQ values higher than
            ' any old row.
            For i As Integer = 0 To PO_Hd.Bd.Count - 1
                If MeisaiSeq_idx < PO_Hd.Bd(i).MEI_SEQ Then
                    MeisaiSeq_idx = PO_Hd.Bd(i).MEI_SEQ
                End If
            Next

            '既存明細を全て名寄せする
            For i As Integer = 0 To PO_Hd.Bd.Count - 1
                ' Non-deleted rows still without a MEI_SEQ get the next free number. Example: old
                ' rows numbered 1, 2, 5 and current rows 3, 0, 0 give a maximum of 5, so the two
                ' new rows become 6 and 7. Each row is read into UriBd_wk, changed, and written
                ' back to the same index.
                If PO_Hd.Bd(i).DelChk = False Then
                    UriBd_wk = PO_Hd.Bd(i)
                    If UriBd_wk.MEI_SEQ = 0 Then
                        MeisaiSeq_idx = MeisaiSeq_idx + 1
                        UriBd_wk.MEI_SEQ = MeisaiSeq_idx
                    End If
                    PO_Hd.Bd(i) = UriBd_wk
                End If
            Next
            '伝票消費税学の自動計算が不要の時の消費税行作成
            If PI_ZeiCyoseiAri = False Then
                ' When PI_ZeiCyoseiAri is False, the caller's totals are replaced by a list
                ' rebuilt from each row's main line, KihonLine and HosyoLine, and
                ' FK22_CalcDenpyoZei then runs with False. When it is True, the list passed in is
                ' used as is. In both cases FK22_CalcDenpyoZei is then called with True.
                PI_TotalByZeirit = New List(Of gtypTotalByZeirit)
                For i As Integer = 0 To PO_Hd.Bd.Count - 1
                    With PO_Hd.Bd(i)
                        FK22.FK22_AddToTotalByZeirit(PI_TotalByZeirit, .KAZEI_CD, .KAZEI_RM, _
                                                     .ZEIRIT, .KIN, .ZEIOFF, .ZEI)
                    End With
                    With PO_Hd.Bd(i).KihonLine
                        FK22.FK22_AddToTotalByZeirit(PI_TotalByZeirit, .KAZEI_CD, .KAZEI_RM, _
                                                     .ZEIRIT, .KIN, .ZEIOFF, .ZEI)
                    End With
                    With PO_Hd.Bd(i).HosyoLine
                        FK22.FK22_AddToTotalByZeirit(PI_TotalByZeirit, .KAZEI_CD, .KAZEI_RM, _
                                                     .ZEIRIT, .KIN, .ZEIOFF, .ZEI)
                    End With
                Next
                Call FK22.FK22_CalcDenpyoZei(PI_TaxProcFl, PI_TaxHsuFl, PI_TotalByZeirit, False)
            End If
            '税関連の項目を集計する
            Call FK22.FK22_CalcDenpyoZei(PI_TaxProcFl, PI_TaxHsuFl, PI_TotalByZeirit, True)

            '端数処理区分が1(伝票毎転嫁)の時は消費税をこの時点で設定する
            If PI_TaxProcFl = genmTaxProcFl.DenSoto OrElse PI_TaxProcFl = genmTaxProcFl.DenUti OrElse PI_TaxProcFl = genmTaxProcFl.DenMeisaiSoto Then
                ' For the slip-level modes, each total entry's HasuuZei is added to one row. That
                ' row is the first non-deleted row whose main line, or failing that whose
                ' HosyoLine, has the same KAZEI_CD and ZEIRIT. Exit For leaves only the row loop,
                ' so each total entry adjusts at most one row.
                If PI_TotalByZeirit.Count > 0 Then
                    For i As Integer = 0 To PI_TotalByZeirit.Count - 1
                        For j As Integer = 0 To PO_Hd.Bd.Count - 1
                            If PO_Hd.Bd(j).DelChk = False Then
                                UriBd_wk = PO_Hd.Bd(j)
                                If PI_TotalByZeirit(i).KAZEI_CD = UriBd_wk.KAZEI_CD AndAlso _
                                   PI_TotalByZeirit(i).ZEIRIT = UriBd_wk.ZEIRIT Then
                                    '基本行で一致した時
                                    If PI_TaxProcFl = genmTaxProcFl.DenUti Then
                                        ' For DenUti the amount moves from ZEIOFF into ZEI, so
                                        ' ZEIOFF + ZEI is unchanged, and IKKATUZEI is copied from
                                        ' the total. Example: HasuuZei 1 on a row with ZEIOFF 1080
                                        ' and ZEI 80 gives 1079 and 81. The other modes only add
                                        ' to ZEI.
                                        UriBd_wk.ZEIOFF -= PI_TotalByZeirit(i).HasuuZei
                                        UriBd_wk.ZEI += PI_TotalByZeirit(i).HasuuZei
                                        UriBd_wk.IKKATUZEI = PI_TotalByZeirit(i).IKKATUZEI
                                    Else
                                        UriBd_wk.ZEI += PI_TotalByZeirit(i).HasuuZei
                                    End If
                                    PO_Hd.Bd(j) = UriBd_wk
                                    Exit For
                                ElseIf PI_TotalByZeirit(i).KAZEI_CD = UriBd_wk.HosyoLine.KAZEI_CD AndAlso _
                                       PI_TotalByZeirit(i).ZEIRIT = UriBd_wk.HosyoLine.ZEIRIT Then
                                    '追加行で一致した時
                                    If PI_TaxProcFl = genmTaxProcFl.DenUti Then
                                        ' The same adjustment is applied to the HosyoLine when
                                        ' that is the matching line.
                                        UriBd_wk.HosyoLine.ZEIOFF -= PI_TotalByZeirit(i).HasuuZei
                                        UriBd_wk.HosyoLine.ZEI += PI_TotalByZeirit(i).HasuuZei
                                        UriBd_wk.HosyoLine.IKKATUZEI = PI_TotalByZeirit(i).IKKATUZEI
                                    Else
                                        UriBd_wk.HosyoLine.ZEI += PI_TotalByZeirit(i).HasuuZei
                                    End If
                                    PO_Hd.Bd(j) = UriBd_wk
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                End If
            End If
            ' Separate tax lines are built only for DenSoto and DenMeisaiSoto. DenUti receives the
            ' rounding adjustment above, but its old tax lines are all deleted in the Else branch.
            If PI_TaxProcFl = genmTaxProcFl.DenSoto OrElse PI_TaxProcFl = genmTaxProcFl.DenMeisaiSoto Then
                Dim denCd As String = ""
                ' Cash slips put DENKU_CD 971 on their tax lines; every other GenKake value uses
                ' 961.
                Select Case PI_GenKakeFl
                    Case genmGenKakeFl.Cash
                        denCd = "971"
                    Case Else
                        denCd = "961"
                End Select
                Dim bHasGyou As Boolean = False
                If PI_TotalByZeirit.Count > 0 Then
                    ' Totals are sorted by KAZEI_CD, then ZEIRIT, so line numbers follow that
                    ' order from one run to the next.
                    Dim ary = (From p In PI_TotalByZeirit
                               Order By p.KAZEI_CD Ascending, p.ZEIRIT Ascending).ToArray()
                    For i As Integer = 0 To ary.Count - 1
                        bHasGyou = False
                        ' A total with a zero rate produces no tax line.
                        If ary(i).ZEIRIT <> 0 Then
                            '-----------------------------
                            '最終行の次に作成
                            '-----------------------------
                            UriBd_wk = New gtypUriBd
                            UriBd_wk.Initialize()

                            ' An old tax line with the same KAZEI_CD and ZEIRIT is reused and
                            ' keeps its MEI_SEQ and other saved values. Otherwise the freshly
                            ' initialized row is used.
                            For j As Integer = 0 To taxBdLst.Count - 1
                                If taxBdLst(j).KAZEI_CD = ary(i).KAZEI_CD AndAlso _
                                   taxBdLst(j).ZEIRIT = ary(i).ZEIRIT Then
                                    UriBd_wk = taxBdLst(j)
                                    bHasGyou = True
                                    Exit For
                                End If

                            Next
                            ' Line numbers advance for each nonzero-rate entry except the one at
                            ' index 0. Example: rates 8 and 10 under one KAZEI_CD become lines
                            ' gunyTAX_LAST_LINE_NO and gunyTAX_LAST_LINE_NO + 1.
                            If i <> 0 Then
                                '2行目以降
                                taxLineNo_lastzeimeisai += 1
                            End If
                            ' A reused line is marked Upd. A new one takes the next MEI_SEQ after
                            ' all existing rows and is marked Add. bHasGyou can be True only when
                            ' taxBdLst has entries, which requires a saved old slip.
                            If PO_Hd_old.DATA_NO <> 0 AndAlso _
                               bHasGyou <> False Then
                                UriBd_wk.KousinSiji = enmKouSiji.Upd
                                Call Me.SetBd_DenSotoLine(denCd, taxLineNo_lastzeimeisai, ary(i), UriBd_wk)
                            Else
                                MeisaiSeq_idx += 1
                                UriBd_wk.MEI_SEQ = MeisaiSeq_idx
                                UriBd_wk.KousinSiji = enmKouSiji.Add
                                Call Me.SetBd_DenSotoLine(denCd, taxLineNo_lastzeimeisai, ary(i), UriBd_wk)
                            End If
                            ' Each tax line is appended after the rows already in PO_Hd.Bd,
                            ' including previously appended ones.
                            PO_Hd.Bd.Add(UriBd_wk)
                        End If
                    Next
                End If
                ' Any old tax line whose MEI_SEQ no longer appears in PO_Hd.Bd was not reused by
                ' any current total, so it is appended again marked Del. Example: old lines for
                ' rates 8 and 10 with only a rate-10 total now give an updated rate-10 line plus
                ' the rate-8 line as Del.
                For cntrs As Integer = 0 To taxBdLst.Count - 1
                    bHasGyou = True
                    UriBd_wk = taxBdLst(cntrs)
                    For n As Integer = 0 To PO_Hd.Bd.Count - 1
                        If UriBd_wk.MEI_SEQ = PO_Hd.Bd(n).MEI_SEQ Then
                            bHasGyou = False
                            Exit For
                        End If
                    Next
                    If bHasGyou = True Then
                        UriBd_wk.KousinSiji = enmKouSiji.Del
                        PO_Hd.Bd.Add(UriBd_wk)
                    End If
                Next
            Else
                ' In every other tax mode no tax lines are kept, and each old tax line is appended
                ' marked Del.
                If taxBdLst.Count > 0 Then
                    For cntrn As Integer = 0 To taxBdLst.Count - 1
                        UriBd_wk = taxBdLst(cntrn)
                        UriBd_wk.KousinSiji = enmKouSiji.Del
                        PO_Hd.Bd.Add(UriBd_wk)
                    Next
                End If
            End If
            '
            rtn = 0

        Catch ex As Exception
            Dim objSt As New StackTrace()
            Dim objStFm As StackFrame = objSt.GetFrame(0)

            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        objStFm.GetMethod.ReflectedType.ToString & vbCrLf & _
                        objStFm.GetMethod.Name
        End Try

        Return rtn
    End Function

    '''=========================================================================================
    ''' <summary>
    ''' 消費税行更新処理
    ''' </summary>
    ''' <param name="PI_denkuCd">(INPUT)伝区コード</param>
    ''' <param name="PI_taxLineNo">(INPUT)行番号</param>
    ''' <param name="PI_totalZeirit">(INPUT)集計処理したレコード</param>
    ''' <param name="PO_bd">(INPUT)更新する明細レコード</param>
    '''=========================================================================================
    '''<Histry>
    ''' </Histry>
    ''' <create>2012/04/22</create>
    ''' <update></update>
    Private Sub SetBd_DenSotoLine(ByVal PI_denkuCd As String, _
                                  ByVal PI_taxLineNo As Integer, _
                                  ByRef PI_totalZeirit As gtypTotalByZeirit, _
                                  ByRef PO_bd As gtypUriBd)

        ' Fills only the identifying fields of a tax line: line number, DENKU_CD, the item code
        ' gunyZEI_CD with the name 消費税, the rate key and IKKATUZEI from the total, and the input
        ' user. MEI_SEQ, KousinSiji and the amount fields keep what the caller set or what the
        ' reused old line held.
        PO_bd.LINE_NO = PI_taxLineNo
        PO_bd.DENKU_CD = PI_denkuCd
        PO_bd.HIN_CD = gunyZEI_CD
        PO_bd.HIN_NM1 = "消費税"
        PO_bd.HIN_SYU_CD = ""
        PO_bd.KAZEI_CD = PI_totalZeirit.KAZEI_CD
        PO_bd.ZEIRIT = PI_totalZeirit.ZEIRIT
        PO_bd.IKKATUZEI = PI_totalZeirit.IKKATUZEI
        PO_bd.INPMAN = gstrInpMan
    End Sub

    '''=========================================================================================
    ''' <summary>
    ''' 売上データ都度請求専用の回収方法コードを元に回収方法マスタの情報を設定
    ''' </summary>
    ''' <param name="PI_KaisyuCd_Tudo">(INput)回収方法コード</param>
    ''' <param name="PO_Hd">(Output)伝票ヘッダ（売上データ）</param>
    ''' <param name="PO_ErrMsg">(Output)エラーメッセージ</param>
    ''' <returns>0=正常終了、0以外=異常終了</returns>
    ''' <remarks></remarks>
    ''' <History>
    ''' </History>
    ''' <create>2012/12/14</create>
    ''' <update></update>
    '''=========================================================================================
    Public Function SetHd_KaisyuKin(ByVal PI_KaisyuCd_Tudo As String, _
                                        ByRef PO_Hd As gtypUriHd, _
                                        ByRef PO_ErrMsg As String _
                                        ) As Integer
        ' Returns 0 when no lookup is needed or the lookup succeeds. Otherwise it returns -255,
        ' with PO_ErrMsg written by this method or by GetOneKaisyu.
        Dim rtn As Integer = -255
        Dim Rtn_Sec As Integer
        Try
            PO_ErrMsg = ""
            Dim almKaisyu As CLS_M23_Kaisyu = New CLS_M23_Kaisyu(m_Com01)

            'マスタ値でのチェック
            If PI_KaisyuCd_Tudo.Trim() = "" Then
                PO_ErrMsg = "都度請求の回収方法コードが指定されていません"
                Exit Try
            End If
            '都度請求書締切の場合は、回収予定データの自動作成が必要
            '   末締め 又は 都度請求書締切
            If PO_Hd.GENKAKE_FL = genmGenKakeFl.Kake AndAlso _
               PO_Hd.KEIJO_FL = genmKeijoFl.Sumi Then
                ' Only slips with GENKAKE_FL Kake and KEIJO_FL Sumi need collection data. All
                ' others return 0 without touching PO_Hd.
                Dim GokeiKin As Decimal
                '対象金額算出
                GokeiKin = 0
                ' The target amount is ZEIOFF + ZEI of the main line, KihonLine and HosyoLine of
                ' each non-deleted row. Example: one row with main 1000 + 100 and HosyoLine 200 +
                ' 20 gives 1320.
                For i As Integer = 0 To PO_Hd.Bd.Count - 1
                    If PO_Hd.Bd(i).DelChk = False Then
                        GokeiKin += PO_Hd.Bd(i).ZEIOFF + PO_Hd.Bd(i).ZEI
                        GokeiKin += PO_Hd.Bd(i).KihonLine.ZEIOFF + PO_Hd.Bd(i).KihonLine.ZEI
                        GokeiKin += PO_Hd.Bd(i).HosyoLine.ZEIOFF + PO_Hd.Bd(i).HosyoLine.ZEI
                    End If
                Next
                ' Marks the header for rebuilding its collection schedule and stores the amount
                ' used for the lookup. KaisyuMstRec is cleared first, so values from an earlier
                ' lookup do not remain if GetOneKaisyu fails.
                PO_Hd.AutoMake_KaisyuYoteiData = enmAutoMakeKaisyuYotei.ReMake
                PO_Hd.GokeiKin_for_KaisyuYoteiData = GokeiKin
                PO_Hd.KaisyuMstRec.Initialize()
                Rtn_Sec = almKaisyu.GetOneKaisyu(PI_KaisyuCd_Tudo, _
                                                 PO_Hd.GokeiKin_for_KaisyuYoteiData, _
                                                 PO_Hd.KaisyuMstRec, _
                                                 PO_ErrMsg)
                If Rtn_Sec <> 0 Then
                    ' A result of 15 is replaced by a guidance message naming the header's
                    ' M32_KAISYU_CD_TUDO and the amount. Any other non-zero result keeps whatever
                    ' GetOneKaisyu wrote into PO_ErrMsg.
                    If Rtn_Sec = 15 Then
                        PO_ErrMsg = "回収・支払方法マスタのデータが不足しているため、" & vbCrLf & _
                                    "都度締切の回収予定データを作成できません。" & vbCrLf & _
                                    "（回収方法コード[" & PO_Hd.M32_KAISYU_CD_TUDO & "]　対象金額[" & PO_Hd.GokeiKin_for_KaisyuYoteiData & "]）" & vbCrLf & vbCrLf & _
                                    "一旦、この画面を終了し、[メニュー]→[回収・支払方法登録]で" & vbCrLf & _
                                    "回収・支払方法登録画面を開き、この回収方法コードでこの対象金額が" & vbCrLf & _
                                    "範囲内になるデータが登録されているか確認して下さい。"
                    End If
                    Exit Try
                End If
            End If
            '
            rtn = 0

        Catch ex As Exception
            ' Reports the exception text with this class and method name; the result stays -255.
            Dim objSt As New StackTrace()
            Dim objStFm As StackFrame = objSt.GetFrame(0)

            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & _
                        objStFm.GetMethod.ReflectedType.ToString & vbCrLf & _
                        objStFm.GetMethod.Name
        End Try
        Return rtn
    End Function

#Region "Structure定義"

    ''' <summary>
    ''' Carries one row linking order, shipment and sales numbers with quantities, amounts and item
    ''' data. Structure defaults leave the string fields and OFF_YMD_Lst as Nothing, so Initialize
    ''' sets empty strings, zeros and a new list.
    ''' </summary>
    Public Structure gtypJyuSyukka
        Public KAISYA_CD As String      '会社コード
        Public SYUKKA_DATA_NO As Integer    '出荷データNO
        Public JDATA_NO As Integer      '受注データNO
        Public JYU_NO As String         '受注番号
        Public JMEI_SEQ As Integer      '受注明細SEQ
        Public URI_DATA_NO As Integer   '売上データNO
        Public MEI_SEQ As Integer       '明細SEQ
        Public URI_SUR As Decimal       '数量
        Public URI_KIN As Decimal       '金額
        Public START_YMD As String      '開始日付
        Public HAIT_YMD As String       '配達日付
        Public TOKSK_CD As String       '請求先コード
        Public GENBA_CD As String       '現場コード
        Public DENKU_CD As String       '伝区コード
        Public SOUKO_CD As String       '倉庫コード
        Public HIN_CD As String         '品コード
        Public HIN_NM1 As String        '品名１
        Public KIKAKU As String         '規格
        Public HIN_SYU_CD As String     '品種コード
        Public TANKA As Decimal         '単価
        Public GENTANKA As Decimal      '原単価
        Public HEN_SUMI_FL As Integer   '返品済フラグ
        Public HEN_SUMI_SUR As Decimal  '返品済数量
        Public OFF_YMD As String        '取消日付
        Public OFF_YMD_Lst As List(Of String)  '取消日付

        Public SOKUDEN_MARK As Decimal  '速算
        Public DEN_FL As Integer        '伝票発行FLAG
        Public ODOMETER_START As Integer    '始動時メーター

#Region "Initialize"
        Public Sub Initialize()
            Me.KAISYA_CD = ""               '会社コード
            Me.SYUKKA_DATA_NO = 0           '出荷データNO
            Me.JDATA_NO = 0                 '受注データNO
            Me.JYU_NO = ""                  '受注番号
            Me.JMEI_SEQ = 0                 '受注明細SEQ
            Me.URI_DATA_NO = 0              '売上データNO
            Me.MEI_SEQ = 0                  '明細SEQ
            Me.URI_SUR = 0                  '数量
            Me.URI_KIN = 0                  '金額
            Me.START_YMD = ""               '開始日付
            Me.HAIT_YMD = ""                '配達日付
            Me.TOKSK_CD = ""                '請求先コード
            Me.GENBA_CD = ""                '現場コード
            ' DENKU_CD is the only string field that does not reset to empty; it defaults to B10.
            Me.DENKU_CD = "B10"              '伝区コード
            Me.SOUKO_CD = ""                '倉庫コード
            Me.HIN_CD = ""                  '品コード
            Me.HIN_NM1 = ""                 '品名１
            Me.KIKAKU = ""                  '規格
            Me.HIN_SYU_CD = ""              '品種コード
            Me.TANKA = 0                    '単価
            Me.GENTANKA = 0                 '原単価
            Me.HEN_SUMI_FL = 0              '返品済フラグ
            Me.HEN_SUMI_SUR = 0             '返品済数量
            Me.OFF_YMD = ""                 '取消日付
            ' Initialize replaces any previous list with a new empty one.
            Me.OFF_YMD_Lst = New List(Of String)
            Me.OFF_YMD_Lst.Clear()
            Me.SOKUDEN_MARK = 0             '速算マーク
            Me.DEN_FL = 0                   '伝票発行フラグ
            Me.ODOMETER_START = 0           '始動時メーター
        End Sub
#End Region


    End Structure

    ''' <summary>
    ''' Holds one sub line with its own tax key, rate, amounts, cost and period. ExistLine and
    ''' KousinSiji record whether the line exists and how it is to be saved.
    ''' </summary>
    Public Structure gtypUriBd2
        Public ExistLine As Boolean     '行存在フラグ
        Public KAZEI_CD As String       '課税区分
        Public KAZEI_RM As String       '課税区分名
        Public ZEIRIT As Integer        '税率
        Public TANKA As Decimal         '単価
        Public KIN As Decimal            '金額
        Public ZEIOFF As Decimal        '外税額
        Public ZEI As Decimal           '内消費税額
        Public IKKATUZEI As Decimal     '一括税額
        Public GENTANKA As Decimal       '原単価
        Public GENKA As Decimal          '原価
        Public GEN_ZEIOFF As Decimal     '原価外税額
        Public GEN_ZEI As Decimal       '内原価消費税額
        Public KIKAN_FROM As String
        Public KIKAN_TO As String
        Public NISSU As Decimal
        Public CNTER As Integer         '非表示用システムカウンター
        Public KousinSiji As enmKouSiji '更新区分


        Public Sub Initialize()
            Me.ExistLine = False        '行存在フラグ
            Me.KAZEI_CD = ""
            Me.KAZEI_RM = ""
            Me.ZEIRIT = 0
            Me.TANKA = 0
            Me.KIN = 0
            Me.ZEIOFF = 0
            Me.ZEI = 0
            Me.IKKATUZEI = 0
            Me.GENTANKA = 0
            Me.GENKA = 0
            Me.GEN_ZEIOFF = 0
            Me.GEN_ZEI = 0
            Me.KIKAN_FROM = ""
            Me.KIKAN_TO = ""
            Me.NISSU = 0
            ' CNTER -1 and KousinSiji Skip are the reset values here, unlike the zeros and empty
            ' strings of the other fields.
            Me.CNTER = -1               '非表示用システムカウンター
            Me.KousinSiji = enmKouSiji.Skip  '更新区分
        End Sub
    End Structure


#End Region

End Class
