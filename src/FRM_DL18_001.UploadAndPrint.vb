' Builds invoice reports from the selected rows of m_dtPrintOn, either for printing and local PDF
' saving or for upload to the report database through gcnnWReport. Both main routines walk the
' rows in code order and keep the current row in m_drSeqsk. When chkGokeiSeiqsyo is on, rows
' sharing a NYUKIN_GRP_KBN value are printed together by Print_GokeiSeq at the group's first row.
' The Sumi column of each row is set to 1 once printed, and only rows with Sumi 0 are selected for
' a group. XlsxReport1 must be given a template, then Report.Start and File, pages, Report.End and
' SavePdf, in that order. The upload routine also opens a transaction per customer or group and
' commits it only after the PDF upload succeeds, while CheckZenkaiPritner separately resolves the
' printer names for the two print checkboxes.
Imports System.IO

Imports MiteRio.Com01
Imports MiteRio.Com02

Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001

    '帳票雛形シート名(請求書)

    ''' <summary>
    ''' Builds one PDF per customer or payment group, uploads it, and commits per customer. It
    ''' returns 0 even after the setup-failure messages, and -255 on exceptions, a cancel or a
    ''' failed flag update.
    ''' </summary>
    Protected Function Upload_WR_Denpyo(ByVal PI_WRTempDirectory As String,
                               ByRef PO_UploadFl As Integer,
                               ByRef PO_ErrMsg As String) As Integer

        Dim intRtn As Integer
        ' Holds the NYUKIN_GRP_KBN key of the row handled just before, so a change of key marks
        ' the start of a new group and of a new PDF.
        Dim strZenkaiCust As String = ""
        Dim strWrTorisho As String = ""
        Dim strPDFFileAddress As String = ""
        ' Set to 1 when the current customer fails at any step; the code after NextLoop3 uses it
        ' to roll back and then clears it for the next row.
        Dim OneSeqsk_UFileFl As Integer = 0
        ' Comma-joined codes of every row that goes into the current PDF, for example "A01,A02"
        ' for a two-row group; it is passed to the upload-flag update.
        Dim strNowUploadSeqsk As String = ""
        ' Set only on the early setup returns, before any report is opened, so the Finally block
        ' skips ending a report that was never started.
        Dim intErrEndFlg As Integer = 0

        ' Amount written into the file name and upload record in group mode: the row's own
        ' URI_KIN, or the sum over the group's unprinted rows.
        Dim decToksk_Kin As Decimal = 0D

        Try

            'エラーメッセージ
            PO_ErrMsg = ""

            ' The progress bar's maximum is the total row count, and it advances by one for each
            ' single-customer print.
            m_frmSyori = New FRM_COM09_001(Me, True, "データ出力中")
            m_frmSyori.SetBarValue(m_dtPrintOn.Rows.Count, 0, 0)

            'WebReport_契約者情報・ストレージ情報取得
            intRtn = ConnectToWebReportDB(PO_ErrMsg)
            ' Each of the three setup steps that fails shows a message and leaves at once; the
            ' Finally block still closes and disposes gcnnWReport.
            If intRtn <> 0 Then
                Call System.Windows.Forms.MessageBox.Show("WebReportデータベースに接続できません。" & vbNewLine &
                                                          "アップロード処理を終了します。",
                                                          C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)

                intErrEndFlg = 1
                Return 0
            End If
            intRtn = GetWRKeiyakuInfo(PO_ErrMsg)
            If intRtn <> 0 Then
                Call System.Windows.Forms.MessageBox.Show("WebReport契約者情報を取得できません。" & vbNewLine &
                                                          "アップロード処理を終了します。",
                                                          C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)

                intErrEndFlg = 1
                Return 0
            End If
            intRtn = GetWRAzureInfo(PO_ErrMsg)
            If intRtn <> 0 Then
                Call System.Windows.Forms.MessageBox.Show("WebReportストレージ情報を取得できません。" & vbNewLine &
                                                            "アップロード処理を終了します。",
                                                          C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)

                intErrEndFlg = 1
                Return 0
            End If

            'WebReportユーザ名のある取引先だけ選択されているか判定
            Dim drSeqsk() As DataRow
            ' All later grouping decisions compare a row's key only with the previous or next row
            ' in this SEQSK_CD order.
            drSeqsk = m_dtPrintOn.Select("", "SEQSK_CD ASC")
            Dim intUserMatch_Flg As Integer = 0
            For intLoop As Integer = 0 To CInt(drSeqsk.Length - 1)
                intRtn = GetWRUser(drSeqsk(intLoop)("WR_USER_NAME"), PO_ErrMsg)
                ' A return of 15 or any negative value counts as no linked user; the pre-scan
                ' needs just one linked row, so it stops at the first one found.
                If intRtn <> 15 AndAlso intRtn >= 0 Then        '既存ユーザと紐づいたならば
                    intUserMatch_Flg = 1
                    Exit For
                End If
            Next
            If intUserMatch_Flg = 0 Then
                Call System.Windows.Forms.MessageBox.Show("電子帳簿アップロードの対象となる請求先が選択されていません。" & vbNewLine &
                                                          "アップロード処理を終了します。",
                                                          C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)

                intErrEndFlg = 1
                Return 0
            End If

            With XlsxReport1

                'Excelテンプレセット
                .FileName = gstrXlsDirNm & "\" & m_ExcelTemplateNm

                Call Str(DateTime.Now.Ticks)

                ' PDF 変換時に埋め込むフォントをフォントプロパティで指定
                .Pdf.EmbedFonts = New String() {"メイリオ",
                                                "ＭＳ Ｐ明朝",
                                                "ＭＳ 明朝",
                                                "ＭＳ Ｐゴシック",
                                                "ＭＳ ゴシック"}

                .OverFit = True

                Dim trn_On As Boolean = False

                'データ出力
                For intRowLoop As Integer = 0 To CInt(drSeqsk.Length - 1)

                    ' The current row is kept in the shared field m_drSeqsk, which the rest of the
                    ' loop reads instead of the local array.
                    m_drSeqsk = drSeqsk(intRowLoop)

                    'WebReportユーザ名のある請求先だけデータ出力（それ以外の請求先は事前に選択チェックされ）
                    intRtn = GetWRUser(drSeqsk(intRowLoop)("WR_USER_NAME"), PO_ErrMsg)
                    ' Rows without a linked user are skipped whole, so they open no report and do
                    ' not update strZenkaiCust.
                    If intRtn <> 15 AndAlso intRtn >= 0 Then     '既存ユーザと紐づいたならば

                        'ファイル単位="0"Page file版
                        'グループの最初だけ
                        If Not m_Joken.chkGokeiSeiqsyo OrElse
                            String.Compare(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, "") = 0 OrElse
                            String.Compare(strZenkaiCust, CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim) <> 0 Then

                            .Report.Start(0, m_nowDocNm & CType(m_drSeqsk("SEQSK_CD"), String))
                            .Report.File()

                            strNowUploadSeqsk = ""
                            strNowUploadSeqsk = CType(m_drSeqsk("SEQSK_CD"), String).Trim()

                            'トランザクション開始
                            If gcnnWReport.BeginTrans() <> 0 Then
                                Call System.Windows.Forms.MessageBox.Show("トランザクションの開始に失敗しました。登録スキップして処理を継続します。",
                                                                          C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            End If

                            ' Marks an open transaction, so a later failure for this customer is
                            ' rolled back at NextLoop3.
                            trn_On = True

                            'エラーメッセージ
                            m_WRUploadTorihikiskCd = ""
                            ' These fields are cleared before the lookups so that no value left by
                            ' the previous customer reaches this customer's file name or upload
                            ' record.
                            m_WRUploadTorihikiskNm1 = ""
                            m_WRUploadTorihikiskNm2 = ""
                            strWrTorisho = ""

                            ' WR取引先ID求
                            intRtn = GetWRNmFromFKToksk(CType(m_drSeqsk("SEQSK_CD"), String), strWrTorisho, PO_ErrMsg)
                            ' A failed partner lookup shows the message only when one was
                            ' returned, then skips this customer with a rollback.
                            If intRtn <> 0 Then
                                If PO_ErrMsg <> "" Then
                                    Call System.Windows.Forms.MessageBox.Show(PO_ErrMsg,
                                                                              C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                                End If
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            End If

                            ' WR取引先ID直取得
                            intRtn = GetWRUser(strWrTorisho, PO_ErrMsg)
                            ' This check is stricter than the one at the row filter: anything
                            ' other than 0, including 15, skips the customer.
                            If intRtn <> 0 Then
                                If PO_ErrMsg <> "" Then
                                    Call System.Windows.Forms.MessageBox.Show(PO_ErrMsg,
                                                                              C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                                End If
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            End If


                            'チョボファイル履歴レコードの存在判定および新規登録
                            intRtn = ChoboRecordCheck("tk", strWrTorisho, m_PgTableInfo.PG_ID, "S" & m_Joken.SimeYmd, m_PgTableInfo.PG_NM, FK01.gstrInpMan, PO_ErrMsg, 0)
                            ' The record key uses "tk" and "S" plus the closing value, the same
                            ' values later set as TKbn and DataNo on the upload record.
                            If intRtn <> 0 Then
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            End If

                        Else
                            'ファイル単位="1"Book file版
                            strNowUploadSeqsk = strNowUploadSeqsk & "," & CType(m_drSeqsk("SEQSK_CD"), String).Trim()
                        End If
NextLoop:

                        ' Rows already marked in Sumi are not printed again but still go through
                        ' the save-and-upload step below.
                        If CInt(m_drSeqsk("Sumi")) <> 1 Then

                            '２．合計請求書対応
                            If (m_Joken.chkGokeiSeiqsyo = True) AndAlso
                                String.Compare(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, "") <> 0 AndAlso
                                String.Compare(strZenkaiCust, CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim) <> 0 Then

                                ' The group key is passed through Com06_ForSql before it is quoted
                                ' into the filter; only rows still at Sumi 0 are collected.
                                Dim drTarget() As DataRow = m_dtPrintOn.Select("Sumi = 0 AND " &
                                                                               "NYUKIN_GRP_KBN ='" & Com06_ForSql(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, False) & "'",
                                                                               "SEQSK_CD ASC")

                                ' The row's own amount is the default, so a group with a single
                                ' unprinted row uploads that row's URI_KIN.
                                decToksk_Kin = CType(m_drSeqsk("URI_KIN"), Decimal)
                                If drTarget.Length > 1 Then

                                    If m_Joken.chkGokeiSeiqsyo Then
                                        intRtn = Print_GokeiSeq(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, drTarget)
                                        If intRtn < 0 Then
                                            ' A failed group print ends the whole run with -255,
                                            ' whereas a failed single print only skips the
                                            ' customer.
                                            GoTo ERR_RTN
                                        End If
                                    End If

                                    ' The group total is the sum over the selected rows, for
                                    ' example 1000 + 2500 = 3500, and it is used for the file name
                                    ' and GokeiKin.
                                    decToksk_Kin = 0
                                    For intCnt As Integer = 0 To drTarget.Length - 1
                                        decToksk_Kin += CDec(drTarget(intCnt)("URI_KIN"))
                                    Next

                                    ' Jumping past the single print means this row is neither
                                    ' printed again nor counted on the progress bar here.
                                    GoTo NextLoop2
                                End If
                            End If

                            intRtn = Print_OneSeqsk()

                            'ERROR
                            If intRtn < 0 Then
                                ' The failure is confined to this customer: NextLoop3 rolls its
                                ' transaction back and the loop moves on.
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            End If

                            ' Marking the row keeps it out of any later group selection, which
                            ' filters on Sumi = 0.
                            m_drSeqsk("Sumi") = 1

                            m_frmSyori.CountUp(0)
                            ' DoEvents lets the progress form process a click on its cancel button
                            ' before the check below.
                            Application.DoEvents()

                            '中止指示？
                            If m_frmSyori.CancelClicked = True Then
                                PO_ErrMsg = "処理を中止しました。"
                                ' Cancel is handled as a customer failure so the open transaction
                                ' is rolled back; the cancel check after NextLoop3 then ends the
                                ' run.
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            End If
                        End If
NextLoop2:
                        ' This is updated before the test below, so the test compares the next
                        ' row's key with this row's.
                        strZenkaiCust = CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim


                        ' The file is closed and uploaded at the last row or before a change of
                        ' group. The last-row test comes before the next-row lookup so that OrElse
                        ' never indexes past the end.
                        If m_Joken.chkGokeiSeiqsyo = False Or
                        String.Compare(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, "") = 0 OrElse
                        drSeqsk.Length - 1 = intRowLoop OrElse
                        String.Compare(strZenkaiCust, CType(drSeqsk(intRowLoop + 1)("NYUKIN_GRP_KBN"), String).Trim) <> 0 Then

                            ' drSeqInfo(0) assumes SeqInfo holds the code; an empty result throws,
                            ' and the Catch turns that into -255.
                            Dim drSeqInfo() As DataRow = m_dsSeq.Tables("SeqInfo").Select("SEQSK_CD ='" & CType(m_drSeqsk("SEQSK_CD"), String) & "'", "")

                            'エクセルシートの終了宣言①
                            .Report.End()

                            '請求書PDFを保存
                            strPDFFileAddress = ""

                            If Not m_Joken.chkGokeiSeiqsyo Then

                                '１．請求書データ作成対象 （店所・直接）単体
                                'ファイル名、フォルダ名を[Chobo回収形態](例：tk) または [取引先名1](例：渋谷店所) で置き換える。
                                strPDFFileAddress = PI_WRTempDirectory & "\" & m_WRUploadTorihikiskCd.Trim _
                                                    & "__" & m_PgTableInfo.PG_NM _
                                                    & "__" & m_Joken.SimeYmd _
                                                    & "__" & CType(m_drSeqsk("URI_KIN"), String).Trim _
                                                    & "__" & CType(drSeqInfo(0)("KAISYA_NM"), String).Trim _
                                                    & ".pdf"

                            Else
                                'Book file版
                                If CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim = "" Then
                                    ' An ungrouped row in group mode resets the amount to its own
                                    ' value, since decToksk_Kin may still hold a previous group's
                                    ' sum.
                                    decToksk_Kin = CType(m_drSeqsk("URI_KIN"), Decimal)
                                End If

                                '２．合計請求書対応
                                'ファイル名、フォルダ名を[Chobo回収形態](例：tk) または [取引先名1](例：渋谷店所) で置き換える。
                                strPDFFileAddress = PI_WRTempDirectory & "\" & m_WRUploadTorihikiskCd.Trim _
                                                    & "__" & m_PgTableInfo.PG_NM _
                                                    & "__" & m_Joken.SimeYmd _
                                                    & "__" & CType(decToksk_Kin, String).Trim _
                                                    & "__" & CType(drSeqInfo(0)("KAISYA_NM"), String).Trim _
                                                    & ".pdf"

                            End If
                            ' The PDF is written into the temporary folder, which is deleted with
                            ' all its files only on the normal end path.
                            .Report.SavePdf(strPDFFileAddress)

                            'WebReport_アップロードファイル登録
                            Dim WRUploadData As gtypWRUploadData
                            ' The record is reset before filling, so fields not set below keep
                            ' their initialized values rather than any earlier ones.
                            WRUploadData.initialize()

                            WRUploadData.TKbn = "tk"
                            WRUploadData.DataNo = "S" & m_Joken.SimeYmd         'データＮｏ（締日）
                            WRUploadData.DenNo = ""          'チョボNoでMAX255byte
                            WRUploadData.DenYmd = m_Joken.SimeYmd
                            WRUploadData.TorihikiskCd = m_WRUploadTorihikiskCd.Trim
                            WRUploadData.TorihikiskNm1 = m_WRUploadTorihikiskNm1.Trim
                            WRUploadData.TorihikiskNm2 = m_WRUploadTorihikiskNm2.Trim
                            WRUploadData.FilePath = strPDFFileAddress
                            WRUploadData.PgId = m_PgTableInfo.PG_ID
                            WRUploadData.PgNm = m_PgTableInfo.PG_NM

                            ' The amount matches the one used in the file name: the row's own
                            ' URI_KIN, or decToksk_Kin in group mode.
                            If Not m_Joken.chkGokeiSeiqsyo Then
                                WRUploadData.GokeiKin = CType(m_drSeqsk("URI_KIN"), Decimal)
                            Else
                                WRUploadData.GokeiKin = decToksk_Kin
                            End If

                            WRUploadData.Inpman = FK01.gstrInpMan

                            ' The commit only happens after a successful upload; a nonzero result
                            ' rolls back everything done for this customer since BeginTrans.
                            intRtn = WRUploadProcess(WRUploadData, 0, strWrTorisho, PO_ErrMsg, 0)
                            If intRtn <> 0 Then
                                OneSeqsk_UFileFl = 1
                                GoTo NextLoop3
                            Else
                                'コミット
                                gcnnWReport.Commit()
                                trn_On = False
                                ' Once any customer commits, PO_UploadFl is set to 1; this method
                                ' never sets it back to 0.
                                PO_UploadFl = 1

                                'エラーメッセージ
                                m_WRUploadTorihikiskCd = ""
                                m_WRUploadTorihikiskNm1 = ""
                                m_WRUploadTorihikiskNm2 = ""

                                '請求DBにアップロード済FLG設定
                                intRtn = UpdateFl_SEIQ_FL_WRUpload(strNowUploadSeqsk, PO_ErrMsg)
                                If intRtn < 0 Then
                                    GoTo ERR_RTN
                                End If
                            End If
                        End If
                    End If
NextLoop3:
                    ' Rollback runs only for a failed customer with an open transaction. The flag
                    ' is reset after every row, also when no transaction was open, so the next
                    ' customer starts clean.
                    If trn_On = True And OneSeqsk_UFileFl = 1 Then
                        Call gcnnWReport.RollBack()
                        trn_On = False

                        'エラーメッセージ
                        m_WRUploadTorihikiskCd = ""
                        m_WRUploadTorihikiskNm1 = ""
                        m_WRUploadTorihikiskNm2 = ""
                    End If
                    'OneSeqsk_UFileFl = 0 で次の請求先へ
                    OneSeqsk_UFileFl = 0
                    ' A cancel ends the loop only after the rollback above has run for the current
                    ' customer.
                    If m_frmSyori.CancelClicked = True Then
                        GoTo ERR_RTN
                    End If
                Next

            End With

            'END
            GoTo PROC_END

ERR_RTN:
            ' This exit skips the temporary folder deletion and the screen transition under
            ' PROC_END; the Finally block still runs.
            Return -255

PROC_END:
            'PDF・xlsファイルと一時フォルダを削除する
            If System.IO.Directory.Exists(PI_WRTempDirectory) Then
                ' Deleting recursively removes every PDF saved in the temporary folder during this
                ' run.
                System.IO.Directory.Delete(PI_WRTempDirectory, True)
            End If
            '前画面に遷移
            Try
                ' Errors from returning to the top screen or closing the progress form are
                ' ignored, so the method still returns 0.
                FK01.FK01_FncToTopGamen(Me.Handle, PO_ErrMsg)

                'リソース開放
                m_frmSyori.Close()
                m_frmSyori = Nothing

            Catch ex As Exception

            End Try
            Return 0

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is this method, so the message names this class and
            ' method after the exception text.
            Dim stFrame As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine &
                        stFrame.GetMethod.ReflectedType.ToString & vbNewLine &
                        stFrame.GetMethod.Name

            Return -255

        Finally
            ' Both End calls are wrapped separately, so an error from one, for example when
            ' nothing is open, does not skip the other.
            If intErrEndFlg = 0 Then
                'エクセル操作終了コマンドを実行する
                Try
                    XlsxReport1.Page.End()
                Catch ex As Exception

                End Try
                Try

                    XlsxReport1.Report.End()
                Catch ex As Exception

                End Try

            End If

            Try
                ' The connection is closed and disposed on every exit path, including the
                ' setup-failure returns and exceptions.
                gcnnWReport.Close()
            Catch ex As Exception

            End Try

            Try
                gcnnWReport.Dispose()
            Catch ex As Exception

            End Try

        End Try
    End Function

    ''' <summary>
    ''' PO_PrinterNm must hold at least two elements, one for each print checkbox; slots for
    ''' unchecked boxes are left as an empty string.
    ''' </summary>
    Private Function CheckZenkaiPritner(ByRef PO_PrinterNm() As String, ByRef PO_ErrMsg As String) As Integer
        ' The result stays -255 unless both slots are processed, so both the no-printer exit and
        ' an exception return -255.
        CheckZenkaiPritner = -255

        Try
            For intLoop As Integer = 0 To 1
                PO_PrinterNm(intLoop) = ""

                Dim strPrinterNm As String = ""
                Dim strPrinterNmBefore As String = ""

                If m_chkInsatuOn(intLoop).Checked = True Then

                    '前回選択プリンタ
                    Dim fflWrUp As Boolean = False
                    ' The previously chosen printer is read from the program's ini file, with the
                    ' form name as the section and the slot's key.
                    Call Com05_IniGet(FK01.gstrMyPgIniFullPath, Me.Name, m_iniKeyPrinterNm(intLoop), strPrinterNmBefore)

                    '規定プリンタ
                    Dim strRtnBuf As String = ""
                    ' A nonempty return value is stored as the printer name as it stands; an empty
                    ' return falls back to the name written into strPrinterNm.
                    strRtnBuf = Com02_CheckWanPrinter(strPrinterNmBefore, strPrinterNm, fflWrUp)

                    If strRtnBuf = "" Then

                        strRtnBuf = strPrinterNm

                        ' With preview checked, an empty printer name is accepted and stored;
                        ' without preview it stops the check with a message.
                        If Not chkPreview.Checked And strRtnBuf = "" Then

                            '既定使えない場合
                            System.Windows.Forms.MessageBox.Show("使えるプリンタがありませんでした。印刷を中止します" & vbNewLine &
                                                                 "プリンタを設定してください",
                                                                 C_XLS_SHEET_NM_SEI, System.Windows.Forms.MessageBoxButtons.OK)
                            ' Jumping here bypasses the assignment of 0, so the caller receives
                            ' -255.
                            GoTo PROC_END
                        End If
                    End If

                    PO_PrinterNm(intLoop) = strRtnBuf

                End If
            Next

            '正常終了
            '-------------------------------------------
            CheckZenkaiPritner = 0

        Catch ex As Exception
            Dim stFrame As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine &
                        stFrame.GetMethod.ReflectedType.ToString & vbNewLine &
                        stFrame.GetMethod.Name
        End Try

PROC_END:
        Return CheckZenkaiPritner

    End Function

    '印刷して表示データに登録するまで   []PDFファイル名が違えば別PDF
    Protected Function PrintData(ByRef PO_ErrMsg As String, Optional ByVal PI_PDFSavePath As String = "") As Integer

        'メッセージBOX処理が絡む為、RETURN入れた場合、変数にセットされない。
        PrintData = -255

        ' Holds the previous row's group key; a change starts a new report and decides when a
        ' grouped PDF is saved.
        Dim strZenkaiCust As String = ""
        Dim intRtn As Integer
        ' True while a per-row or per-group report is open and not yet saved as a PDF.
        Dim blnReportOn As Boolean = False

        Try
            'エラーメッセージ
            PO_ErrMsg = ""

            '処理表示
            m_frmSyori = New FRM_COM09_001(Me, True, "データ出力中")
            m_frmSyori.SetBarValue(m_dtPrintOn.Rows.Count, 0, 0)

            With XlsxReport1
                'Excelテンプレセット
                .FileName = gstrXlsDirNm & "\" & m_ExcelTemplateNm

                ' Without a save path, all rows go into one report opened here and ended after the
                ' loop, and no PDF is saved.
                If PI_PDFSavePath = "" Then
                    .Report.Start(0, m_nowDocNm)
                    .Report.File()
                End If

                'データ出力
                Dim drSeqsk() As DataRow
                ' When Sort is not 0, rows are ordered by SEQSK_KM and then by code. A group is
                ' printed whole at its first row, and a later member only saves an open report.
                If CInt(m_Joken.Sort) = 0 Then
                    drSeqsk = m_dtPrintOn.Select("", "SEQSK_CD ASC")
                Else
                    drSeqsk = m_dtPrintOn.Select("", "SEQSK_KM ASC, SEQSK_CD ASC")
                End If

                For intRowLoop As Integer = 0 To CInt(drSeqsk.Length - 1)

                    m_drSeqsk = drSeqsk(intRowLoop)

                    If CInt(m_drSeqsk("Sumi")) <> 1 Then

                        If PI_PDFSavePath <> "" Then

                            ' In group mode a report is opened only at the first row of each group
                            ' key, or for every row that has no key.
                            If m_Joken.chkGokeiSeiqsyo Then

                                If CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim <> "" Then
                                    If strZenkaiCust <> CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim Then

                                        .Report.Start(0, m_nowDocNm & CType(m_drSeqsk("SEQSK_CD"), String))
                                        .Report.File()
                                        blnReportOn = True

                                    End If
                                Else

                                    .Report.Start(0, m_nowDocNm & CType(m_drSeqsk("SEQSK_CD"), String))
                                    .Report.File()
                                    blnReportOn = True

                                End If

                            Else

                                .Report.Start(0, m_nowDocNm & CType(m_drSeqsk("SEQSK_CD"), String))
                                .Report.File()
                                blnReportOn = True

                            End If

                        End If

                        '２．合計請求書対応
                        '※ 同じ入金グループ区分の請求書をマージして出力する仕様となった為、
                        '   入金グループごとの一番最初の請求書（SEQSK_CD順）を出力する場合に動作
                        If (m_Joken.chkGokeiSeiqsyo = True) AndAlso
                            String.Compare(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, "") <> 0 AndAlso
                            String.Compare(strZenkaiCust, CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim) <> 0 Then

                            Dim drTarget() As DataRow = m_dtPrintOn.Select("Sumi = 0 AND " &
                                                                           "NYUKIN_GRP_KBN ='" & Com06_ForSql(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, False) & "'",
                                                                           "SEQSK_CD ASC")

                            ' A group with only one unprinted row falls through to the
                            ' single-customer print.
                            If drTarget.Length > 1 Then

                                '選択された(出力対象) & 合計請求書

                                intRtn = Print_GokeiSeq(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, drTarget)

                                If intRtn >= 0 Then
                                    ' A successful group print skips the single print, the Sumi
                                    ' marking, the progress count and the cancel check for this
                                    ' row.
                                    GoTo NEXT_LOOP
                                End If

                                'ERROR
                                GoTo ERR_RTN
                            End If
                        End If

                        intRtn = Print_OneSeqsk()

                        'ERROR
                        If intRtn < 0 Then
                            GoTo ERR_RTN
                        End If

                        ' Marking the row keeps it out of later group selections and skips it if
                        ' this list is processed again.
                        m_drSeqsk("Sumi") = 1

                        m_frmSyori.CountUp(0)
                        ' DoEvents lets the progress form register a cancel click before the check
                        ' below.
                        Application.DoEvents()

                        '中止指示？
                        If m_frmSyori.CancelClicked = True Then
                            PO_ErrMsg = "処理を中止しました。"
                            GoTo ERR_RTN
                        End If

                    End If

NEXT_LOOP:
                    ' Rows already marked in Sumi still reach this point, so a group's last member
                    ' can trigger the save of the report opened at its first row.
                    strZenkaiCust = CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim

                    If PI_PDFSavePath <> "" AndAlso blnReportOn Then

                        Dim drSeqInfo() As DataRow

                        ' Ungrouped output is saved after every row as dir\document_closing_code
                        ' plus SEQSK_RM_amount.pdf.
                        If m_Joken.chkGokeiSeiqsyo = False Or
                        String.Compare(CType(m_drSeqsk("NYUKIN_GRP_KBN"), String).Trim, "") = 0 Then

                            drSeqInfo = m_dsSeq.Tables("SeqInfo").Select("SEQSK_CD ='" & CType(m_drSeqsk("SEQSK_CD"), String) & "'", "")

                            'エクセルシートの終了宣言①
                            .Report.End()

                            '請求書PDFを保存
                            .Report.SavePdf(PI_PDFSavePath & "\" & m_nowDocNm & "_" & m_Joken.SimeYmd & "_" & CType(m_drSeqsk("SEQSK_CD"), String).Trim & CType(drSeqInfo(0)("SEQSK_RM"), String).Trim & "_" & CType(m_drSeqsk("URI_KIN"), String).Trim & ".pdf")
                            ' Clearing the flag means no further save happens until a new report
                            ' is started.
                            blnReportOn = False
                        Else

                            ' The last-row test comes first so the lookup of the next row never
                            ' indexes past the end of the array.
                            If (drSeqsk.Length - 1 = intRowLoop) Then
                                '２．合計請求書対応
                                drSeqInfo = m_dsSeq.Tables("SeqInfo").Select("SEQSK_CD ='" & CType(m_drSeqsk("SEQSK_CD"), String) & "'", "")
                                .Report.End()
                                ' A grouped file is named with the current row's code followed by
                                ' the group key; for rows A01 and A02 in group G this gives
                                ' "...A02G.pdf".
                                .Report.SavePdf(PI_PDFSavePath & "\" & m_nowDocNm & "_" & m_Joken.SimeYmd & "_" & CType(m_drSeqsk("SEQSK_CD"), String).Trim & strZenkaiCust.Trim & ".pdf")
                                blnReportOn = False
                            Else

                                'PDF分け用
                                Dim drCngNoChk As DataRow

                                drCngNoChk = drSeqsk(intRowLoop + 1)

                                ' The group's file is saved only when the next row carries a
                                ' different key, so the name takes the code of the group's last
                                ' row.
                                If strZenkaiCust <> CType(drCngNoChk("NYUKIN_GRP_KBN"), String).Trim Then

                                    drSeqInfo = m_dsSeq.Tables("SeqInfo").Select("SEQSK_CD ='" & CType(m_drSeqsk("SEQSK_CD"), String) & "'", "")

                                    '２．合計請求書対応
                                    .Report.End()
                                    .Report.SavePdf(PI_PDFSavePath & "\" & m_nowDocNm & "_" & m_Joken.SimeYmd & "_" & CType(m_drSeqsk("SEQSK_CD"), String).Trim & strZenkaiCust.Trim & ".pdf")
                                    blnReportOn = False

                                End If

                            End If
                        End If

                    End If

                Next

                ' In single-report mode the one report is ended here, after every row has been
                ' added.
                If PI_PDFSavePath = "" Then
                    '２．合計請求書対応
                    'エクセルシートの終了宣言①
                    .Report.End()
                End If
            End With

            '-------------------------------------------
PROC_END:
            '前画面に遷移
            Try
                FK01.FK01_FncToTopGamen(Me.Handle, PO_ErrMsg)

                'リソース開放
                m_frmSyori.Close()
                m_frmSyori = Nothing

            Catch ex As Exception

            End Try

            '正常終了
            PrintData = 0

            ' This is the only path that leaves the function with 0; the Finally block still runs
            ' after it.
            Exit Function

ERR_RTN:
            ' PrintData keeps its initial -255, and the return to the top screen and the progress
            ' form close are skipped.
            Exit Function

        Catch ex As Exception
            Dim stFrame As StackFrame = New StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbNewLine & vbNewLine &
                        stFrame.GetMethod.ReflectedType.ToString & vbNewLine &
                        stFrame.GetMethod.Name

            Exit Function

        Finally
            'エクセル操作終了コマンドを実行する
            Try
                ' These end calls run on every exit and ignore errors, since the report may
                ' already have been ended in the loop.
                XlsxReport1.Page.End()
            Catch ex As Exception

            End Try
            Try

                XlsxReport1.Report.End()
            Catch ex As Exception

            End Try

        End Try
    End Function
End Class
