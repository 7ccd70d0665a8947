' Function-key handlers for this form: F7 uploads, F10 prints and F11 writes PDFs of the invoice
' rows selected in the grid, while F8 and F9 do nothing. The three active handlers follow one
' sequence. They check the selection and the template file, copy the selected rows of
' gdtFK26_Seqsk into m_dtPrintOn with an added Sumi column, and show m_frmSyori while
' CheckSimeGoKousin and GetData_Seiqsyo run. They then log the operation and produce their output.
' Each failing step only sets strMsg and exits, and the Finally block restores the form, cursor
' and progress form and shows strMsg when it is set.
Imports GrapeCity.Win.Editors
Imports GrapeCity.Win.Editors.Design

Partial Public Class FRM_DL18_001
    Inherits MiteRio.FRM_COM01_001

    '*---------------------------------------------------------------------------
    '*  定数定義
    '*---------------------------------------------------------------------------

    '*---------------------------------------------------------------------------
    '*  変数定義
    '*---------------------------------------------------------------------------

    '*****************************************************************************
    '*			Excelファイル名称
    '*****************************************************************************

    '*-------------------------------------------------------------------------------
    '*  [アップロード]ボタンF7押下処理
    '*-------------------------------------------------------------------------------
    Protected Overrides Sub SubF7Syori()
        ' strMsg collects error or guidance text; the Finally block shows it, so each Exit Sub
        ' below only has to set it.
        Dim strMsg As String = ""
        Dim arrShtNm() As String = {C_XLS_SHEET_NM_SEI}
        ' intDoc is passed to Upload_WR_Denpyo, and the success message appears only when it reads
        ' 1 after that call.
        Dim intDoc As Integer = 0
        Dim rng() As FarPoint.Win.Spread.Model.CellRange 'セル範囲
        Dim strTmpOutPath As String

        Try
            ' Each CellRange is one selected block, where Row is its first row and RowCount its
            ' height.
            rng = spdBody_Sheet1.GetSelections

            '一覧で一件もデータが選択されていない時
            If rng.Length = 0 Then
                strMsg = "アップロード対象データが選択されていません　一覧からアップロードしたいデータを選択してください"
                ' Exit Sub here still runs Finally, which shows the message and sets Enabled back
                ' to True even though it was never cleared.
                Exit Sub
            End If

            '砂時計
            Me.Enabled = False
            ' The form stays disabled with a wait cursor until Finally reverses both.
            Cursor = Cursors.WaitCursor

            'デザインファイルの存在チェック
            If Com05_CheckFileExist(gstrXlsDirNm & "\" & m_ExcelTemplateNm, False) <> 0 Then
                ' A nonzero result from Com05_CheckFileExist stops before any folder or data work.
                strMsg = "デザインファイルがありません" & vbCrLf & "(" & gstrXlsDirNm & "\" & m_ExcelTemplateNm & ")"
                Exit Sub
            End If

            '作業用フォルダを作成
            strTmpOutPath = gstrMyTmpDirNm & "\WRUploadTemp"
            'フォルダが存在したらファイルを削除して、なければ作成
            If System.IO.Directory.Exists(strTmpOutPath) Then
                ' Only top-level files of an existing WRUploadTemp folder are deleted, and a file
                ' that cannot be deleted throws to the Catch below.
                Dim files() As String
                files = System.IO.Directory.GetFiles(strTmpOutPath)
                For Each file As String In files
                    System.IO.File.Delete(file)
                Next
            Else
                System.IO.Directory.CreateDirectory(strTmpOutPath)
            End If

            '処理対象リスト作成
            m_dtPrintOn = gdtFK26_Seqsk.Clone
            ' DataTable.Clone copies only the schema, so m_dtPrintOn starts empty and gets each
            ' selected row in selection order; for example, a block with Row 3 and RowCount 2
            ' imports rows 3 and 4, and overlapping blocks import the same row twice.
            For i As Integer = 0 To rng.Length - 1
                For j As Integer = 0 To rng(i).RowCount - 1
                    ' The grid row index is used directly as a row index into gdtFK26_Seqsk, so
                    ' the grid rows must stay in the same order as that table.
                    Dim intRowIndex As Integer = rng(i).Row + j
                    m_dtPrintOn.ImportRow(gdtFK26_Seqsk.Rows(intRowIndex))
                Next
            Next
            '送信済用フラグ追加
            m_dtPrintOn.Columns.Add("Sumi", Type.GetType("System.Int32"))

            ' The progress form is created before the database steps; if they exit early it is
            ' still open and Finally closes it.
            m_frmSyori = New FRM_COM09_001(Me, True, New String() {"データ取得中"})

            '締日DBに今日を保存する
            If CheckSimeGoKousin(strMsg) < 0 Then Exit Sub

            '請求データ取得
            If GetData_Seiqsyo(strMsg) < 0 Then Exit Sub

            '操作ログ
            FK01_WriteOpeLog("ｱｯﾌﾟﾛｰﾄﾞ", "締切日: " & txtSimeDate.Text & ", 1行目の請求先コード: " & CStr(m_dtPrintOn.Rows(0)("SEQSK_CD")) & ", 指定伝票件数: " & m_dtPrintOn.Rows.Count)

            Try
                ' Failures while closing the progress form are swallowed so the upload still goes
                ' ahead.
                Call FK01_FncToTopGamen(Me.Handle, "")
                m_frmSyori.Close()
                m_frmSyori = Nothing
            Catch ex As Exception

            End Try

            '全処理数数字初期化
            m_nowDocNm = arrShtNm(0)
            ' A column added to a table that already has rows leaves them DBNull, so every row's
            ' Sumi is set to 0 before the upload.
            For i As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                m_dtPrintOn.Rows(i)("Sumi") = 0
            Next

            'アップロード実行
            If Upload_WR_Denpyo(strTmpOutPath, intDoc, strMsg) <> 0 Then
                Exit Sub
            End If

            If intDoc = 1 Then

                MessageBox.Show("電子帳簿「請求書（正）」をアップロードしました", C_XLS_SHEET_NM_SEI, _
                  MessageBoxButtons.OK, _
                  MessageBoxIcon.Exclamation)

            End If

        Catch ex As Exception
            ' A new StackTrace describes the current call, so frame 0 is this handler, and the
            ' message gives the exception text plus this form's type and method name.
            Dim st As New StackTrace()              'スタックトレースオブジェクトを取得
            Dim sf As StackFrame = st.GetFrame(0)   '一番上のフレームを取得する

            strMsg = ex.Message & Constants.vbCrLf & vbCrLf & _
            sf.GetMethod.ReflectedType.ToString & Constants.vbCrLf & _
            sf.GetMethod.Name

            Exit Sub
        Finally
            ' Finally runs after every Exit Sub and after the Catch, so this cleanup and the
            ' message box happen once per key press.
            Try
                '最前面画面に戻る
                Call FK01_FncToTopGamen(Me.Handle, "")

                If Not m_frmSyori Is Nothing Then
                    m_frmSyori.Close()
                    m_frmSyori = Nothing
                End If
            Catch ex As Exception

            End Try

            '砂時計戻す
            Me.Enabled = True
            Cursor = Cursors.Default

            ' An empty strMsg, as after a successful run, shows no box.
            If Not strMsg = "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, _
                  MessageBoxButtons.OK, _
                  MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    '*-------------------------------------------------------------------------------
    '*  []ボタンF8押下処理
    '*-------------------------------------------------------------------------------
    Protected Overrides Sub SubF8Syori()


    End Sub


    '*-------------------------------------------------------------------------------
    '*  []ボタンF9押下処理
    '*-------------------------------------------------------------------------------
    Protected Overrides Sub SubF9Syori()

    End Sub

    ''*-------------------------------------------------------------------------------
    ''*  [印刷]ボタンF10押下処理
    ''*-------------------------------------------------------------------------------
    Protected Overrides Sub SubF10Syori()
        'メッセージ
        Dim strMsg As String = ""

        ' Index 0 is for the original and 1 for the copy, matching arrShtNm; the array is passed
        ' to CheckZenkaiPritner, and a name still empty at the loop skips that pass.
        Dim arrPrinterNm() As String = {"", ""} 'プリンター名称(正, 控)
        Dim arrShtNm() As String = {C_XLS_SHEET_NM_SEI, "請求書 控"}

        Dim rng() As FarPoint.Win.Spread.Model.CellRange 'セル範囲

        Try
            'チェック
            rng = spdBody_Sheet1.GetSelections

            '一覧で一件もデータが選択されていない時
            If rng.Length = 0 Then
                strMsg = "出力対象データが選択されていません　一覧から出力したいデータを選択してください"
                Exit Sub
            End If


            'チェックONがあるか
            If Me.m_chkInsatuOn(0).Checked = False AndAlso _
               Me.m_chkInsatuOn(1).Checked = False Then
                ' At least one of original or copy must be checked, otherwise nothing is printed.
                strMsg = "出力で「正」か「控」のどちらかをチェックONにしてください"
                Exit Sub
            End If

            '砂時計
            Me.Enabled = False
            Cursor = Cursors.WaitCursor

            'デザインファイルの存在チェック
            If Com05_CheckFileExist(gstrXlsDirNm & "\" & m_ExcelTemplateNm, False) <> 0 Then
                strMsg = "デザインファイルがありません" & vbCrLf & "(" & gstrXlsDirNm & "\" & m_ExcelTemplateNm & ")"
                Exit Sub
            End If

            '前回のプリンター取得
            If CheckZenkaiPritner(arrPrinterNm, strMsg) < 0 Then Exit Sub

            '処理対象リスト作成
            m_dtPrintOn = gdtFK26_Seqsk.Clone
            ' Same selection copy as in F7: rows are imported block by block, and grid row indices
            ' address gdtFK26_Seqsk directly.
            For i As Integer = 0 To rng.Length - 1
                For j As Integer = 0 To rng(i).RowCount - 1
                    Dim intRowIndex As Integer = rng(i).Row + j
                    m_dtPrintOn.ImportRow(gdtFK26_Seqsk.Rows(intRowIndex))
                Next
            Next
            '送信済用フラグ追加
            m_dtPrintOn.Columns.Add("Sumi", Type.GetType("System.Int32"))

            m_frmSyori = New FRM_COM09_001(Me, True, New String() {"データ取得中"})

            '締日DBに今日を保存する
            If CheckSimeGoKousin(strMsg) < 0 Then Exit Sub

            '請求データ取得
            If GetData_Seiqsyo(strMsg) < 0 Then Exit Sub

            '操作ログ
            FK01_WriteOpeLog("発行", "締切日: " & txtSimeDate.Text & ", 1行目の請求先コード: " & CStr(m_dtPrintOn.Rows(0)("SEQSK_CD")).Trim() & ", 指定請求先件数: " & m_dtPrintOn.Rows.Count)

            ' Failures while closing the progress form are ignored so printing continues.
            Try
                Call FK01_FncToTopGamen(Me.Handle, "")
                m_frmSyori.Close()
                m_frmSyori = Nothing
            Catch ex As Exception

            End Try


            '処理(正、控)
            For i As Integer = 0 To 1

                '全処理数数字初期化
                For j As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                    m_dtPrintOn.Rows(j)("Sumi") = 0
                Next

                ' Only passes whose printer name is nonempty print; the checkboxes are not read
                ' inside this loop.
                If Not (arrPrinterNm(i) = "") Then
                    'プリンター名称
                    m_nowDocNm = arrShtNm(i)

                    ' The chosen printer becomes the default for PrintData and the preview, and
                    ' Finally puts gstrDefaultPrinterNm back afterwards.
                    FK01_SetDefaultPrinter(arrPrinterNm(i))

                    '印刷
                    If PrintData(strMsg, "") < 0 Then Exit Sub

                    'プレビュー表示(複数文書出力されたときの対応)
                    Dim PrevForm As New FRM_COM01_Preview(m_nowDocNm, gstrMyTmpDirNm & "\" & m_nowDocNm, arrPrinterNm(i))
                    Try
                        '印刷データセット
                        PrevForm.SetDocument(XlsxReport1.GetDocument(m_nowDocNm))

                        ' With preview off the pass goes straight to the printer without a dialog.
                        If chkPreview.Checked = True Then
                            ''プレビュー画面OPEN
                            PrevForm.ShowDialog(Me)
                        Else
                            'プリンター画面 直接印刷
                            PrevForm.PrintDirect()
                        End If
                    Finally
                        ' Disposing in Finally releases the preview form even if showing or
                        ' printing throws.
                        PrevForm.Dispose()
                        PrevForm = Nothing
                    End Try

                    ' UpdateFl_SEIQ_FL runs only after the original (i = 0) pass, so printing only
                    ' the copy never calls it, and a negative result skips the copy pass.
                    If i = 0 Then
                        If UpdateFl_SEIQ_FL(strMsg) < 0 Then Exit Sub
                    End If

                End If
            Next i

        Catch ex As Exception
            Dim st As New StackTrace()              'スタックトレースオブジェクトを取得
            Dim sf As StackFrame = st.GetFrame(0)   '一番上のフレームを取得する

            strMsg = ex.Message & Constants.vbCrLf & vbCrLf & _
            sf.GetMethod.ReflectedType.ToString & Constants.vbCrLf & _
            sf.GetMethod.Name

            Exit Sub
        Finally

            ' This runs first in Finally so the default printer is restored even when printing
            ' failed or exited early.
            Call FK01_SetDefaultPrinter(gstrDefaultPrinterNm)

            Try
                '最前面画面に戻る
                Call FK01_FncToTopGamen(Me.Handle, "")

                If Not m_frmSyori Is Nothing Then
                    m_frmSyori.Close()
                    m_frmSyori = Nothing
                End If
            Catch ex As Exception

            End Try

            '砂時計戻す
            Me.Enabled = True
            Cursor = Cursors.Default

            If Not strMsg = "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, _
                  MessageBoxButtons.OK, _
                  MessageBoxIcon.Exclamation)

            End If
        End Try

    End Sub

    '*-------------------------------------------------------------------------------
    '*  [PDF発行]ボタンF11押下処理
    '*-------------------------------------------------------------------------------
    Protected Overrides Sub SubF11Syori()
        Dim strMsg As String = ""

        Dim arrShtNm() As String = {C_XLS_SHEET_NM_SEI, "請求書 控"}

        Dim rng() As FarPoint.Win.Spread.Model.CellRange 'セル範囲

        Try
            '一覧で一件もデータが選択されていない時
            rng = spdBody_Sheet1.GetSelections
            If rng.Length = 0 Then
                strMsg = "出力対象データが選択されていません　一覧から出力したいデータを選択してください"
                Exit Sub
            End If

            'チェックONがあるか
            If Me.m_chkInsatuOn(0).Checked = False AndAlso _
               Me.m_chkInsatuOn(1).Checked = False Then
                strMsg = "出力で「正」か「控」のどちらかをチェックONにしてください"
                Exit Sub
            End If

            '砂時計
            Me.Enabled = False
            ' The form stays disabled until Finally re-enables it.
            Cursor = Cursors.WaitCursor

            'デザインファイルの存在チェック
            If Com05_CheckFileExist(gstrXlsDirNm & "\" & m_ExcelTemplateNm, False) <> 0 Then
                strMsg = "デザインファイルがありません" & vbCrLf & "(" & gstrXlsDirNm & "\" & m_ExcelTemplateNm & ")"
                Exit Sub
            End If

            'フォルダ選択ダイアログを表示する
            With fbd
                .Description = "保存先を指定してください。"
                .RootFolder = Environment.SpecialFolder.Desktop

                Dim strPdfPath As String = ""
                ' The last folder saved in the INI under this form's name and the key PDFPath is
                ' offered as the start; And evaluates both sides, and a failed read or empty value
                ' leaves the path blank.
                If Com05_IniGet(gstrMyPgIniFullPath, Me.Name, "PDFPath", strPdfPath) = 0 And _
                    strPdfPath <> "" Then
                    .SelectedPath = strPdfPath
                Else
                    .SelectedPath = ""
                End If

                .ShowNewFolderButton = True

                ' The chosen folder is saved back only on OK; Cancel exits with strMsg empty, so
                ' no message is shown.
                If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    Com05_IniSet(gstrMyPgIniFullPath, Me.Name, "PDFPath", .SelectedPath)

                Else
                    '「キャンセル」をクリックしたときの処理
                    Exit Sub
                End If
            End With

            '処理対象リスト作成
            m_dtPrintOn = gdtFK26_Seqsk.Clone
            ' Same selection copy as in F7 and F10: DataTable.Clone gives an empty table, and rows
            ' are imported block by block by grid index.
            For i As Integer = 0 To rng.Length - 1
                For j As Integer = 0 To rng(i).RowCount - 1
                    Dim intRowIndex As Integer = rng(i).Row + j
                    m_dtPrintOn.ImportRow(gdtFK26_Seqsk.Rows(intRowIndex))
                Next
            Next
            '送信済用フラグ追加
            m_dtPrintOn.Columns.Add("Sumi", Type.GetType("System.Int32"))

            ' The progress form stays open through the date update and the data fetch, and is
            ' closed after the log entry.
            m_frmSyori = New FRM_COM09_001(Me, True, New String() {"データ取得中"})

            '締日DBに今日を保存する
            If CheckSimeGoKousin(strMsg) < 0 Then Exit Sub

            '請求データ取得
            If GetData_Seiqsyo(strMsg) < 0 Then Exit Sub

            '操作ログ
            FK01_WriteOpeLog("PDF発行", "締切日: " & txtSimeDate.Text & ", 1行目の請求先コード: " & CStr(m_dtPrintOn.Rows(0)("SEQSK_CD")) & ", 指定伝票件数: " & m_dtPrintOn.Rows.Count)

            Try
                Call FK01_FncToTopGamen(Me.Handle, "")
                m_frmSyori.Close()
                m_frmSyori = Nothing
            Catch ex As Exception

            End Try

            '処理(正、控)
            For i As Integer = 0 To 1

                '全処理数数字初期化
                For j As Integer = 0 To m_dtPrintOn.Rows.Count - 1
                    ' Sumi is reset before each pass so each document starts with every row at 0.
                    m_dtPrintOn.Rows(j)("Sumi") = 0
                Next
                ' Unlike F10, the checkboxes decide here which of original (i = 0) and copy (i =
                ' 1) is written. Both unchecked is stopped earlier with a message.
                If Not (Not m_chkInsatuOn(0).Checked And i = 0) AndAlso Not (Not m_chkInsatuOn(1).Checked And i = 1) Then
                    '印刷物名称
                    m_nowDocNm = arrShtNm(i)

                    'PDF印刷
                    If PrintData(strMsg, fbd.SelectedPath) < 0 Then Exit Sub

                    ' As in F10, the flag update follows only the original pass.
                    If i = 0 Then
                        If UpdateFl_SEIQ_FL(strMsg) < 0 Then Exit Sub
                    End If

                End If
            Next i

        Catch ex As Exception
            Dim st As New StackTrace()              'スタックトレースオブジェクトを取得
            Dim sf As StackFrame = st.GetFrame(0)   '一番上のフレームを取得する

            strMsg = ex.Message & Constants.vbCrLf & vbCrLf & _
            sf.GetMethod.ReflectedType.ToString & Constants.vbCrLf & _
            sf.GetMethod.Name

            Exit Sub
        Finally
            Try
                '最前面画面に戻る
                Call FK01_FncToTopGamen(Me.Handle, "")

                ' Any exception from closing here, including when m_frmSyori is already Nothing,
                ' is caught and ignored so the form is still re-enabled below.
                m_frmSyori.Close()
                m_frmSyori = Nothing
            Catch ex As Exception

            End Try

            '砂時計戻す
            Me.Enabled = True
            Cursor = Cursors.Default

            ' Errors, validation messages and step failures all reach the user only through this
            ' box.
            If Not strMsg = "" Then
                MessageBox.Show(strMsg, C_XLS_SHEET_NM_SEI, _
                  MessageBoxButtons.OK, _
                  MessageBoxIcon.Exclamation)

            End If
        End Try


    End Sub

End Class
