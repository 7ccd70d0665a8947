' Reads sales slips from the database as header structures with lists of detail lines, using the
' shared Com01 object for every query. The constructor stores Com01, resets the search conditions
' and loads the 伝区 and product-category masters, showing any failure in a message box.
' GetOneDenpyo fixes m_Joken to one slip number, while GetDenpyoLst uses m_Joken as the caller
' left it. Both build SQL with MakeSqlRead, run it through ExecuteAdapter and fold the flat rows
' into structures grouped by DATA_NO and MEI_SEQ. They return 0 on success, 15 when ExecuteAdapter
' reports Inv, and -255 otherwise, with the text in PO_ErrMsg.
Imports GrapeCity.Win.Editors

''' <summary>
''' 売上データ関連処理
''' </summary>
''' <remarks>COM01クラスオブジェクトが必要</remarks>
Partial Public Class CLS_D11_Uri
    Private Const C_CLASS_NAME As String = "CLS_D11_Uri"

    Private Const C_BIKOU_SUMI_TOKSK_KESSAN As String = "前回計上済み"
    ''' <summary>
    ''' Set only by the constructor. If the constructor got Nothing, this stays Nothing, and each
    ''' read method fails inside its Try and returns -255 with the exception text.
    ''' </summary>
    Private m_Com01 As Com01


#Region "データクラス"
    ''' <summary>
    ''' 検索条件
    ''' </summary>
    Public m_Joken As gtypSearch
    ''' <summary>
    ''' 伝区マスタデータ（すべて）
    ''' </summary>
    Private m_denkuUriAll() As FK07.gtypFK07Denku
    ''' <summary>
    ''' 商品分類マスタデータ
    ''' </summary>
    Private m_hinsyuAll() As FK07.gtypFK07Hinsyu
#End Region

    ''' <summary>
    ''' コンストラクタ（初期化）
    ''' </summary>
    Public Sub New(ByRef PI_Com01 As Com01)
        Dim open_ret As Integer
        Dim errMsg As String
        errMsg = ""
        ' Any failure is shown once, as a message box in the Finally. An exception shows its own
        ' message unless errMsg was already set. After a failure the master arrays may
        ' stay unset.
        Try
            ' Checked before anything else, so no master is loaded and m_Joken is not initialised
            ' when Com01 is missing.
            If (PI_Com01 Is Nothing) Then
                errMsg = "初期化エラー  PI_Com01がNothingです"
                Exit Try
            End If
            m_Com01 = PI_Com01
            m_Joken.Initialize()

            '伝区マスタデータのすべて取得
            open_ret = FK07.FK07_SetDenkuLst("5", m_denkuUriAll, Nothing, errMsg, 1, "", False)
            ' Return code 15 gets a specific shortage message. For any other nonzero code, the
            ' errMsg passed to the call is what the Finally shows, if it was set.
            If (open_ret <> 0) Then
                If (open_ret = 15) Then
                    errMsg = "システムエラーです。" & vbCrLf &
                        "（伝区マスタのデータが不足しています。）"
                End If
                Exit Try
            End If

            '商品分類マスタデータの取得
            open_ret = FK07.FK07_SetHinsyuLst(True, m_hinsyuAll, Nothing, errMsg, True, False)
            If (open_ret <> 0) Then
                If (open_ret = 15) Then
                    errMsg = "システムエラーです。" & vbCrLf &
                        "（商品分類マスタのデータが不足しています）"
                End If
                Exit Try
            End If

        Catch ex As Exception
            If errMsg = "" Then
                errMsg = ex.Message
            End If
        Finally
            If errMsg <> "" Then
                MessageBox.Show(errMsg, C_CLASS_NAME,
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 売上データ１件を読み取る
    ''' </summary>
    ''' <param name="PI_DataNo">読み込む売上データno</param>
    ''' <param name="PO_Struct">読み込んだ売上データ</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <param name="PI_GetHdOnly">True: ヘッダーデータのみ取得</param>
    Public Function GetOneDenpyo(ByVal PI_DataNo As Integer, ByRef PO_Struct As gtypUriHd, ByRef PO_ErrMsg As String,
                                 Optional ByVal PI_GetHdOnly As Boolean = False) As Integer
        ' Stays -255 for every exit except the Inv case (15) and full success (0).
        Dim rtn As Integer = -255
        Dim dsAdapter As DataSet = Nothing

        Try
            PO_ErrMsg = ""

            ' Overwrites the shared search conditions, so any range a caller set for GetDenpyoLst
            ' is lost after this call.
            With m_Joken
                .Initialize()
                .DataNo_Fr = PI_DataNo
                .DataNo_To = PI_DataNo
            End With

            Dim sql As String

            sql = MakeSqlRead(PI_GetHdOnly)

            dsAdapter = New DataSet
            Dim comErr As Com01Def.Com01Err = m_Com01.ExecuteAdapter(sql, dsAdapter, "")

            If (comErr <> 0) Then
                ' Inv returns 15 and leaves PO_ErrMsg empty; every other error code returns -255
                ' with a generic message.
                If (comErr = Com01Def.Com01Err.Inv) Then
                    rtn = 15
                    Exit Try
                Else
                    PO_ErrMsg = "売上データの読み込みに失敗しました。"
                    Exit Try
                End If
            End If

            Dim dtAdapter As DataTable = dsAdapter.Tables(0)

            Dim drAdapter As DataRow
            Dim iRowCnt As Integer

            ' The header is taken from the first row. With no rows, Rows(0) throws, and the Catch
            ' turns this into -255 with the exception message.
            drAdapter = dtAdapter.Rows(0)
            SetToStructHd(drAdapter, PO_Struct)

            If (PI_GetHdOnly = False) Then
                Dim ucBd1Row As gtypUriBd
                ucBd1Row = New gtypUriBd

                ' -255 means no detail has been started yet, so the first row does not flush an
                ' empty detail.
                Dim iMeiSeq As Integer = -255

                For iRowCnt = 0 To dtAdapter.Rows.Count - 1
                    drAdapter = dtAdapter.Rows(iRowCnt)
                    ' A new MEI_SEQ starts a new detail, so rows of one detail must be adjacent.
                    ' For example, rows with MEI_SEQ 1 (flag 0), 1 (Kihon) and 2 (flag 0) give two
                    ' Bd entries, and Max_MEI_SEQ is 2.
                    If (CInt(drAdapter.Item("MEI_SEQ")) <> iMeiSeq) Then
                        If (iMeiSeq <> -255) Then
                            ' Max_MEI_SEQ records the largest sequence seen among the finished
                            ' details, not a count of them.
                            If (PO_Struct.Max_MEI_SEQ < ucBd1Row.MEI_SEQ) Then
                                PO_Struct.Max_MEI_SEQ = ucBd1Row.MEI_SEQ
                            End If
                            PO_Struct.Bd.Add(ucBd1Row)
                        End If

                        iMeiSeq = CInt(drAdapter("MEI_SEQ"))

                        '１行目が通常行でない場合エラー
                        If (CInt(drAdapter("GYO_SYU_FL")) <> 0) Then
                            PO_ErrMsg = "システムエラーです。" & vbCrLf & vbCrLf &
                                "行種類フラグが「0：通常行」のレコードがありません。" & vbCrLf &
                                "（売上データボディ　売上データNo[" & CInt(drAdapter("DATA_NO")) &
                                "]　売上明細SEQ[" & CInt(drAdapter("MEI_SEQ")) & "]）"
                            Exit Try

                        End If
                        ' The normal line fills the main detail fields. Later rows with the same
                        ' MEI_SEQ only add to its KihonLine or HosyoLine.
                        SetToStructBd(drAdapter, ucBd1Row)
                    Else
                        '2行目以降 保証行がある時は保証行

                        '行種類フラグによって処理を分岐
                        Select Case CType(drAdapter("GYO_SYU_FL"), FKDef.genmGyoSyuFl)
                            ' Any flag other than these two, including a second normal line,
                            ' aborts the read with -255.
                            Case FKDef.genmGyoSyuFl.KihonLine
                                SetToStructBd2(drAdapter, ucBd1Row.KihonLine)
                            Case FKDef.genmGyoSyuFl.HosyoLine
                                SetToStructBd2(drAdapter, ucBd1Row.HosyoLine)
                            Case Else
                                PO_ErrMsg = "システムエラーです。" & vbCrLf & vbCrLf &
                                    "行種類フラグが不正なレコードが存在しています。" & vbCrLf &
                                    "（売上データボディ　売上データNo[" & CInt(drAdapter("DATA_NO")) &
                                    "]　売上明細SEQ[" & CInt(drAdapter("MEI_SEQ")) & "]）"
                                Exit Try
                        End Select
                    End If
                Next
                ' The loop only flushes a detail when the next one starts, so the last detail is
                ' added here.
                If (iMeiSeq <> -255) Then
                    If (PO_Struct.Max_MEI_SEQ < ucBd1Row.MEI_SEQ) Then
                        PO_Struct.Max_MEI_SEQ = ucBd1Row.MEI_SEQ
                    End If
                    PO_Struct.Bd.Add(ucBd1Row)
                End If
            End If


            dtAdapter = Nothing

            rtn = 0

        Catch ex As Exception
            ' Frame 0 is this method, so the message carries the class and method name of the
            ' failure point.
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString & vbCrLf & st.GetMethod().Name
        Finally
            ' A failure while disposing is swallowed so it cannot replace the result already
            ' decided.
            Try
                If (dsAdapter IsNot Nothing) Then
                    dsAdapter.Dispose()
                    dsAdapter = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

        Return rtn

    End Function

    ''' <summary>
    ''' 売上データの一覧を読み取る
    ''' </summary>
    ''' <param name="PO_DataList">売上データリスト</param>
    ''' <param name="PO_ErrMsg">エラーメッセージ</param>
    ''' <param name="PI_GetHdOnly">True: ヘッダーデータのみ取得</param>
    Public Function GetDenpyoLst(ByRef PO_DataList As List(Of gtypUriHd), ByRef PO_ErrMsg As String,
                                 Optional ByVal PI_GetHdOnly As Boolean = False) As Integer
        Dim rtn As Integer = -255
        Dim dsAdapter As DataSet = Nothing

        Try
            PO_ErrMsg = ""
            ' Without a list to fill, the method returns -255 before any query runs.
            If (PO_DataList Is Nothing) Then
                PO_ErrMsg = "売上データを設定するリストがNothingです"
                Exit Try
            End If

            ' Results from an earlier call are discarded even if this read later fails.
            PO_DataList.Clear()

            Dim sql As String

            ' The rows read depend on whatever conditions are in m_Joken at this point.
            sql = MakeSqlRead(PI_GetHdOnly)

            dsAdapter = New DataSet
            Dim comErr As Com01Def.Com01Err = m_Com01.ExecuteAdapter(sql, dsAdapter, "")

            If (comErr <> 0) Then
                If (comErr = Com01Def.Com01Err.Inv) Then
                    rtn = 15
                    Exit Try
                Else
                    PO_ErrMsg = "売上データの読み込みに失敗しました。"
                    Exit Try
                End If
            End If

            Dim dtAdapter As DataTable = dsAdapter.Tables(0)

            Dim drAdapter As DataRow
            Dim iRowCnt As Integer

            ' The header-only branch keeps one entry per DATA_NO and ignores MEI_SEQ. For example,
            ' DATA_NO rows 5, 5, 7 give two headers, 5 and 7. An empty result makes Rows(0) throw
            ' and returns -255.
            If (PI_GetHdOnly = True) Then


                Dim ucHead1Row As gtypUriHd
                ucHead1Row = New gtypUriHd

                drAdapter = dtAdapter.Rows(0)
                ' The seed header already holds row 0's DATA_NO, so the loop does not add it again
                ' at row 0.
                SetToStructHd(drAdapter, ucHead1Row)
                For iRowCnt = 0 To dtAdapter.Rows.Count - 1
                    drAdapter = dtAdapter.Rows(iRowCnt)
                    If (CInt(drAdapter.Item("DATA_NO")) <> ucHead1Row.DATA_NO) Then
                        PO_DataList.Add(ucHead1Row)
                        SetToStructHd(drAdapter, ucHead1Row)
                    End If
                Next

                ' The last slip is never followed by a change of DATA_NO, so it is added after the
                ' loop.
                PO_DataList.Add(ucHead1Row)

            Else
                Dim ucHeadRows As gtypUriHd
                ucHeadRows = New gtypUriHd
                Dim ucBodyRows As gtypUriBd
                ucBodyRows = New gtypUriBd

                Dim iMeiSeq As Integer = -255
                ' Both keys start at -255, so the first row always opens both a header and a
                ' detail.
                Dim iDataNo As Integer = -255

                For iRowCnt = 0 To dtAdapter.Rows.Count - 1
                    drAdapter = dtAdapter.Rows(iRowCnt)
                    ' The test includes DATA_NO, so MEI_SEQ 1 of slip 5 and MEI_SEQ 1 of slip 7
                    ' stay separate details.
                    If ((CInt(drAdapter.Item("DATA_NO")) <> iDataNo) OrElse (CInt(drAdapter.Item("MEI_SEQ")) <> iMeiSeq)) Then
                        ' The finished detail is added to the current header before that header
                        ' can be replaced below.
                        If (iMeiSeq <> -255) Then
                            If (ucHeadRows.Max_MEI_SEQ < ucBodyRows.MEI_SEQ) Then
                                ucHeadRows.Max_MEI_SEQ = ucBodyRows.MEI_SEQ
                            End If
                            ucHeadRows.Bd.Add(ucBodyRows)
                        End If

                        If (CInt(drAdapter.Item("DATA_NO")) <> iDataNo) Then
                            If (iDataNo <> -255) Then
                                ' The previous slip is added to the list only once all its details
                                ' have been flushed into it.
                                PO_DataList.Add(ucHeadRows)
                            End If
                            SetToStructHd(drAdapter, ucHeadRows)
                            iDataNo = CInt(drAdapter.Item("DATA_NO"))
                        End If

                        iMeiSeq = CInt(drAdapter("MEI_SEQ"))

                        '１行目が通常行でない場合エラー
                        If (CInt(drAdapter("GYO_SYU_FL")) <> 0) Then
                            PO_ErrMsg = "システムエラーです。" & vbCrLf & vbCrLf &
                                "行種類フラグが「0：通常行」のレコードがありません。" & vbCrLf &
                                "（売上データボディ　売上データNo[" & CInt(drAdapter("DATA_NO")) &
                                "]　売上明細SEQ[" & CInt(drAdapter("MEI_SEQ")) & "]）"
                            Exit Try

                        End If
                        ' As in GetOneDenpyo, every detail must begin with a flag-0 row. A slip or
                        ' detail that starts otherwise aborts the whole list with -255.
                        SetToStructBd(drAdapter, ucBodyRows)
                    Else
                        '2行目以降 保証行がある時は保証行

                        '行種類フラグによって処理を分岐
                        Select Case CType(drAdapter("GYO_SYU_FL"), FKDef.genmGyoSyuFl)
                            Case FKDef.genmGyoSyuFl.KihonLine
                                SetToStructBd2(drAdapter, ucBodyRows.KihonLine)
                            Case FKDef.genmGyoSyuFl.HosyoLine
                                SetToStructBd2(drAdapter, ucBodyRows.HosyoLine)
                            Case Else
                                PO_ErrMsg = "システムエラーです。" & vbCrLf & vbCrLf &
                                    "行種類フラグが不正なレコードが存在しています。" & vbCrLf &
                                    "（売上データボディ　売上データNo[" & CInt(drAdapter("DATA_NO")) &
                                    "]　売上明細SEQ[" & CInt(drAdapter("MEI_SEQ")) & "]）"
                                Exit Try
                        End Select
                    End If
                Next
                ' Adds the last detail and then the last slip. With no rows, neither runs, and the
                ' method returns 0 with an empty list.
                If (iMeiSeq <> -255) Then
                    If (ucHeadRows.Max_MEI_SEQ < ucBodyRows.MEI_SEQ) Then
                        ucHeadRows.Max_MEI_SEQ = ucBodyRows.MEI_SEQ
                    End If
                    ucHeadRows.Bd.Add(ucBodyRows)
                End If
                If (iDataNo <> -255) Then
                    PO_DataList.Add(ucHeadRows)
                End If
            End If

            dtAdapter = Nothing

            rtn = 0

        Catch ex As Exception
            ' Any partially filled list is left as it is. Only the message and the -255 return
            ' report the failure.
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod().ReflectedType.ToString & vbCrLf & st.GetMethod().Name
        Finally
            Try
                If (dsAdapter IsNot Nothing) Then
                    dsAdapter.Dispose()
                    dsAdapter = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

        Return rtn

    End Function

End Class
