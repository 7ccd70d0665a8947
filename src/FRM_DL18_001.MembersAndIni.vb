' Builds the printed invoice pages and keeps the form's saved options. m_SeiqNow holds the shared
' state for the invoice being written: the output row, the line count, the page number and the
' running totals. Print_GokeiSeq resets that state and writes one summary row per billing
' destination onto a cover sheet, adding pages as needed. It then ends that page and prints each
' destination's own invoice through Print_OneSeqsk, with m_drSeqsk pointing at the current row.
' Print_ZeiritGokei and AddToTotalByZeirit_genba gather amounts into one bucket per tax code and
' rate. ReadIni and WriteIni store the sort, staff-name and print-checkbox options in the
' program's INI section.
Imports FarPoint.Win.Spread
Imports AdvanceSoftware.VBReport

Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001

#Region "メンバー"

    '**シート

    '固定データ(縦)数

    '選択したので請求情報

    '請求書シートで使用する変数

    '全項目合計の行数
    Private Const C_DSN_MEISAI_CNT_GOKEI_SEQ As Integer = 19

    '税率別集計

    '作業効率化集計
#End Region

#Region "構造体"
    ''' <summary>
    ''' The List fields are Nothing in a default structure value, so Initialize must run before
    ''' anything is added to them.
    ''' </summary>
    Private Structure typSubTokskInfo
        Dim TokskCd As String
        Dim TokskNm As String
        Dim tokskKeiNuki As Decimal
        Dim tokskKeiZei As Decimal
        '現場コードで分割した得意先の場合に以下を明細に表示する
        Dim List_GenbaCd As List(Of String)
        Dim List_GenbaNm As List(Of String)
        Dim List_GenbaZeioff As List(Of Decimal) '明細単位
        Dim List_GenbaZei As List(Of Decimal)    '明細単位
        Dim List_DataKbn As List(Of MDL_FK26_SEIQ.enmDataKbn)

        ''' <summary>
        ''' Only the strings and lists are set here; the two Decimal totals keep their current
        ''' values, which are 0 for a freshly declared structure.
        ''' </summary>
        Sub Initialize()
            Me.TokskCd = ""
            Me.TokskNm = ""
            Me.List_GenbaCd = New List(Of String)
            Me.List_GenbaNm = New List(Of String)
            Me.List_GenbaZeioff = New List(Of Decimal)
            Me.List_GenbaZei = New List(Of Decimal)
            Me.List_DataKbn = New List(Of MDL_FK26_SEIQ.enmDataKbn)
        End Sub
    End Structure

    ''' <summary>
    ''' This is a structure, so members called on the field Me.m_SeiqNow change it in place, but a
    ''' copy held in a local variable would not update the field.
    ''' </summary>
    Private Structure typSeiqInfo
        '請求書出力項目
        Dim List_UriToksk As List(Of typSubTokskInfo)
        ''' <summary>
        ''' cy is the row offset passed as the third argument of every .Cell call in the detail
        ''' area; it moves 1 row per detail line and 2 per summary line.
        ''' </summary>
        Dim cy As Integer
        Dim meisaiCnt As Integer  '現在の明細件数(0～ 固定データ(縦)数)
        Dim pageNo As Integer     'ページNo.

        '作成中の請求先
        Dim SeqskCd As String
        '作成中の得意先
        Dim TokskCd As String
        '作成中の現場
        Dim GenbaCd As String
        '得意先内の伝票内容
        Dim drDen() As DataRow '伝票行データ
        Dim denIdx As Integer '伝票行データ内のインデックス
        '伝票単位の情報
        Dim denDataNo As Integer
        Dim denJMeiSeq As Integer
        Dim denRentalFl As Integer
        Dim mstTokskNm As String
        Dim mstGenbaNm As String
        Dim tokskTaxProcFl As FKDef.genmTaxProcFl
        Dim tokskTaxGenbaBetu As FKDef.genmTaxGenbaBetu
        '伝票行単位の情報
        Dim nowDenYmd As String
        Dim nowDataKbn As MDL_FK26_SEIQ.enmDataKbn
        Dim nowDenNo As Integer
        Dim nowJyuNo As String
        Dim nowTaxProcFl As FKDef.genmTaxProcFl
        '請求先単位の集計項目
        Dim NyukinKei As Decimal
        '得意先単位の集計項目
        Dim tokskKeiNuki As Decimal
        Dim tokskKeiZei As Decimal
        Dim genbaDenCount As Decimal
        '作成中のSEQSK単位集計項目
        Dim seqskKeiNuki As Decimal
        Dim seqskKeiZei As Decimal

        Sub Initialize()
            Me.List_UriToksk = New List(Of typSubTokskInfo)
            Me.cy = 0
            Me.meisaiCnt = 1
            Me.pageNo = 0
            Me.SeqskCd = ""
            Me.TokskCd = ""
            Me.GenbaCd = ""
            Me.drDen = Nothing
            Me.denIdx = 0
            Me.denDataNo = 0
            Me.denJMeiSeq = 0
            Me.denRentalFl = 0
            Me.mstTokskNm = ""
            Me.mstGenbaNm = ""
            Me.tokskTaxProcFl = FKDef.genmTaxProcFl.SeiqSoto
            Me.tokskTaxGenbaBetu = FKDef.genmTaxGenbaBetu.chkOff
            Me.nowDenYmd = ""
            Me.nowDataKbn = MDL_FK26_SEIQ.enmDataKbn.Uriage
            Me.nowDenNo = 0
            Me.nowJyuNo = ""
            Me.nowTaxProcFl = FKDef.genmTaxProcFl.SeiqSoto
            Me.NyukinKei = 0
            Me.tokskKeiNuki = 0
            Me.tokskKeiZei = 0
            Me.genbaDenCount = 0
            Me.seqskKeiNuki = 0
            Me.seqskKeiZei = 0
        End Sub

        '表示項目に明細として追加
        Sub MeisaiCountUp()
            ' A detail line takes one template row, so both the row offset and the line count
            ' advance by one.
            Me.cy += 1
            Me.meisaiCnt += 1
        End Sub
        '表示項目に全項目合計として追加
        Sub MeisaiCountUp_GokeiSeiq()
            ' A summary line takes two template rows but counts as one line, so the nth row on a
            ' page sits at cy = 2*(n-1); for example, the 19th row is at offset 36.
            Me.cy += 2
            Me.meisaiCnt += 1
        End Sub
    End Structure
#End Region

#Region "税率別集計"
    ''' <summary>
    ''' Holds one bucket per pair of KAZEI_CD and ZEIRIT; KIN, ZEIOFF and IKKATUZEI accumulate
    ''' across every row added with that pair.
    ''' </summary>
    Private Structure typTotalByZeirit
        Dim ZEIRIT As Decimal
        Dim KAZEI_CD As String
        Dim KAZEI_RM As String
        Dim KIN As Decimal
        Dim ZEIOFF As Decimal
        Dim IKKATUZEI As Decimal
        Public Sub Initialize()
            Me.ZEIRIT = 0
            Me.KAZEI_CD = ""
            Me.KAZEI_RM = ""
            Me.KIN = 0
            Me.ZEIOFF = 0
            Me.IKKATUZEI = 0
        End Sub
    End Structure
#End Region

#Region "列定義"
    ''' <summary>
    ''' These are the column indexes of spdBody; ListEnd follows the last column and is used as the
    ''' bound when selecting all columns.
    ''' </summary>
    Private Enum enmCol
        SeqskCd = 0
        SeqskKm
        SeqskNm
        Zenkai
        KonkaiNyu
        Kurikosi
        KonkaiUri_Nuki
        KonkaiZei
        KonkaiUri
        KonkaiZan
        LastSeqSimeYmd
        HakkoKbnNm
        JigyouRm
        NyukinGrpKbn
        ListEnd
    End Enum

    ''' <summary>
    ''' Passed to MakeNewPage to choose the page header; Print_ZeiritGokei passes None when the
    ''' tax-rate totals spill onto a new page.
    ''' </summary>
    Private Enum topPageType
        None = 0
        OneGenba = 1
        Kagami = 2
        KoGenba = 3
    End Enum
#End Region

    Private Enum MyMode
        InitErr = 0
        Init
        Hyoji
    End Enum


#Region "請求書出力"
    ''' <summary>
    ''' Writes one total line per tax code and rate after the current destination's detail lines; it
    ''' returns 0 on success and -255 on failure.
    ''' </summary>
    Private Function Print_ZeiritGokei() As Integer
        Dim MsgStr As String = ""
        Dim RtnVal As Integer = -255
        Try
            With XlsxReport1
                ' If no buckets were filled earlier, they are rebuilt from this destination's
                ' sales rows and then its tax rows, both ordered by date, slip number and line;
                ' rows with a blank KAZEI_CD are skipped.
                If Me.m_TotalByZeirit.Count = 0 Then
                    ' Single quotes are doubled so the code can sit inside the Select filter
                    ' literal; for example, a code O'K becomes 'O''K'.
                    Dim tmpDr() As DataRow = MDL_DL18_001.m_dsSeq.Tables("SeqUriage").Select("SEQSK_CD = '" & Replace(CStr(m_drSeqsk("SEQSK_CD")), "'", "''") & "'", "DEN_YMD, DEN_NO, LINE_NO")
                    For i As Integer = 0 To tmpDr.Length - 1
                        Dim drUriage As DataRow = tmpDr(i)

                        If Trim(drUriage("KAZEI_CD")) <> "" Then
                            AddToTotalByZeirit(drUriage("KAZEI_CD"), drUriage("KAZEI_RM"), drUriage("ZEIRIT"), drUriage("KIN"), drUriage("ZEIOFF"), drUriage("IKKATUZEI"))
                        End If
                    Next

                    Dim tmpDrZei() As DataRow = MDL_DL18_001.m_dsSeq.Tables("SeqZei").Select("SEQSK_CD = '" & Replace(CStr(m_drSeqsk("SEQSK_CD")), "'", "''") & "'", "DEN_YMD, DEN_NO, LINE_NO")
                    For i As Integer = 0 To tmpDrZei.Length - 1
                        Dim drZei As DataRow = tmpDrZei(i)
                        If Trim(drZei("KAZEI_CD")) <> "" Then
                            AddToTotalByZeirit(drZei("KAZEI_CD"), drZei("KAZEI_RM"), drZei("ZEIRIT"), drZei("KIN"), drZei("ZEIOFF"), drZei("IKKATUZEI"))
                        End If
                    Next
                End If

                If Me.m_TotalByZeirit.Count > 0 Then
                    ' Sorting by tax code and then rate fixes the print order, whatever order the
                    ' buckets were created in.
                    Dim allTarget As typTotalByZeirit() = (From n In Me.m_TotalByZeirit Order By n.KAZEI_CD, n.ZEIRIT).ToArray
                    For tCnt As Integer = 0 To allTarget.Count - 1
                        ' On a full page, MakeNewPage is called and the counter is not advanced
                        ' here, so the line goes to the row MakeNewPage leaves in cy; otherwise
                        ' the counter advances first, putting the total on the row after the last
                        ' detail.
                        If Me.m_SeiqNow.meisaiCnt >= Me.m_design_meisaiCnt Then
                            If MakeNewPage(topPageType.None, "", "", Me.m_SeiqNow.mstTokskNm, Me.m_SeiqNow.mstGenbaNm) < 0 Then Exit Try
                        Else
                            Me.m_SeiqNow.MeisaiCountUp()
                        End If

                        Dim ZeiritRm As String = ""
                        ' A nonzero rate is appended to the label; for example, label X with rate
                        ' 8 gives "X 8%", while a rate of 0 shows the label alone.
                        If allTarget(tCnt).ZEIRIT <> 0 Then
                            ZeiritRm = allTarget(tCnt).KAZEI_RM & " " & allTarget(tCnt).ZEIRIT & "%"
                        Else
                            ZeiritRm = allTarget(tCnt).KAZEI_RM
                        End If
                        .Cell("**明細_合計", 0, Me.m_SeiqNow.cy).Value = "【　合計金額 (" & ZeiritRm & ")　】"
                        .Cell("**明細_金額", 0, Me.m_SeiqNow.cy).Value = Com06.ToCurrency(allTarget(tCnt).ZEIOFF)
                        .Cell("**明細_消費税", 0, Me.m_SeiqNow.cy).Value = Com06.ToCurrency(allTarget(tCnt).IKKATUZEI)
                    Next
                End If
            End With

            ' An Exit Try after MakeNewPage fails skips this line, so the function returns -255
            ' without a message box because MsgStr is still empty.
            RtnVal = 0
        Catch ex As Exception
            ' Frame 0 is this method, so the message shows the exception text followed by the
            ' class and method name.
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return RtnVal
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Print_GokeiSeq
    ' DateTime  : 2020/02/20 12:56
    ' Purpose   : 全項目合計宛名シートの出力
    ' メモ:   123456789_123456789_123456 表示最大文字数
    '---------------------------------------------------------------------------------------
    '
    Private Function Print_GokeiSeq(ByVal PI_NyukinGrpKbn As String, ByRef PI_dr() As DataRow) As Integer
        Dim MsgStr As String = ""
        Dim RtnVal As Integer = -255
        Dim cy As Integer = 0

        Try
            With XlsxReport1
                ' The reset stops counters and totals from an earlier destination carrying over.
                ' PI_dr(0) is read next, so an empty array throws and ends in the message box with
                ' -255.
                Me.m_SeiqNow.Initialize()

                '************
                'データセット
                '************
                '請求先
                Me.m_SeiqNow.SeqskCd = PI_dr(0)("SEQSK_CD")
                Me.m_SeiqNow.meisaiCnt = 1
                Me.m_SeiqNow.pageNo = 1

                '新規ページの作成
                If Me.MakeNewPage_GokeiSeq(1, PI_dr) < 0 Then Exit Try
                ' The first pass writes the summary rows; the second pass, after Page.End, prints
                ' each destination's full invoice.
                For i As Integer = 0 To PI_dr.Length - 1
                    '作成できる行数を超えたら
                    If Me.m_SeiqNow.meisaiCnt > C_DSN_MEISAI_CNT_GOKEI_SEQ Then
                        ' The page number advances before MakeNewPage so the new sheet gets the
                        ' next number; the counters are then reset so the next row lands at offset
                        ' 0.
                        Me.m_SeiqNow.pageNo += 1
                        If Me.MakeNewPage_GokeiSeq(Me.m_SeiqNow.pageNo, PI_dr) < 0 Then Exit Try

                        Me.m_SeiqNow.meisaiCnt = 1
                        Me.m_SeiqNow.cy = 0
                    End If

                    ' The offset is captured once so that every cell in this row uses the same row
                    ' before MeisaiCountUp_GokeiSeiq moves it on.
                    cy = Me.m_SeiqNow.cy '先頭行

                    .Cell("**請求先コード", 0, cy).Value = PI_dr(i)("SEQSK_CD")
                    .Cell("**請求先名１＋２", 0, cy).Value = CStr(PI_dr(i)("SEQSK_NM1")) & " " & CStr(PI_dr(i)("SEQSK_NM2"))

                    ' When gokeiUriOnly is set, the previous-balance, receipt, adjustment and
                    ' carry-over cells are left unwritten and only the sales columns are filled.
                    If MDL_DL18_Main.m_Joken.gokeiUriOnly = False Then
                        .Cell("**前回請求額", 0, cy).Attr.Format = "#,##0"
                        .Cell("**前回請求額", 0, cy).Value = PI_dr(i)("ZENZAN") '前回請求額 

                        .Cell("**御入金額", 0, cy).Attr.Format = "#,##0"
                        .Cell("**御入金額", 0, cy).Value = CDec(PI_dr(i)("NYU_KIN")) '御入金額

                        .Cell("**調整額", 0, cy).Attr.Format = "#,##0"
                        .Cell("**調整額", 0, cy).Value = CDec(PI_dr(i)("NYU_TYOSEI")) '調整額

                        .Cell("**差引繰越額", 0, cy).Attr.Format = "#,##0"
                        .Cell("**差引繰越額", 0, cy).Value = PI_dr(i)("KURIKOSI") '差引繰越額
                    End If

                    .Cell("**御買上額税抜", 0, cy).Attr.Format = "#,##0"
                    ' URI_KIN includes tax, so the tax-excluded figure is the difference; for
                    ' example, URI_KIN 11000 and IKKATUZEI 1000 give 10000.
                    .Cell("**御買上額税抜", 0, cy).Value = CDec(PI_dr(i)("URI_KIN")) - CDec(PI_dr(i)("IKKATUZEI")) '御買上額(税抜)
                    ' When TAX_PROC_FL is 2, the tax is written as text in parentheses; otherwise
                    ' it is written as a number with the #,##0 format.
                    If CInt(PI_dr(i)("TAX_PROC_FL")) = 2 Then
                        .Cell("**消費税", 0, cy).Value = "(" & Com06.ToCurrency(PI_dr(i)("IKKATUZEI")) & ")" '消費税
                    Else
                        .Cell("**消費税", 0, cy).Attr.Format = "#,##0"
                        .Cell("**消費税", 0, cy).Value = PI_dr(i)("IKKATUZEI") '消費税
                    End If

                    .Cell("**今回御買上額", 0, cy).Attr.Format = "#,##0"
                    .Cell("**今回御買上額", 0, cy).Value = PI_dr(i)("URI_KIN") '今回の請求額
                    .Cell("**今回御請求額", 0, cy).Attr.Format = "#,##0"
                    .Cell("**今回御請求額", 0, cy).Value = PI_dr(i)("KONZAN") '繰越金額
                    Me.m_SeiqNow.MeisaiCountUp_GokeiSeiq()
                Next

                ' Ends the summary sheet so that the invoices printed below start on pages of
                ' their own.
                .Page.End()
                For i As Integer = 0 To PI_dr.Length - 1
                    ' Print_ZeiritGokei filters by m_drSeqsk, so it must point at this row before
                    ' Print_OneSeqsk runs.
                    Me.m_drSeqsk = PI_dr(i)
                    If Me.Print_OneSeqsk() < 0 Then Exit Try

                    ' Sumi is set only after a successful print. The cancel check comes
                    ' afterwards, so the row printed just before a cancel is still marked done.
                    Me.m_drSeqsk("Sumi") = 1
                    MDL_DL18_Main.m_frmSyori.CountUp(0)
                    ' DoEvents lets the progress form handle a click on its cancel button between
                    ' destinations.
                    Application.DoEvents()
                    If MDL_DL18_Main.m_frmSyori.CancelClicked = True Then
                        MsgStr = "処理を中止しました。"
                        Exit Try
                    End If
                Next
            End With

            RtnVal = 0
        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return RtnVal
    End Function

#End Region

#Region "CellReportイベント"
    Private Sub XlsxReport1_Error(ByVal sender As Object, ByVal e As AdvanceSoftware.VBReport.ReportErrorEventArgs) Handles XlsxReport1.Error
        ' Report errors are handed to the shared Com02 routine.
        Com02.Com02_JudgeVBReportError(XlsxReport1, e)
    End Sub
#End Region


#Region "INI"
    ''' <summary>
    ''' Reads the INI options into m_Joken and the checkboxes. When a read fails, sorting falls back
    ''' to the code order and staff-name printing falls back to on.
    ''' </summary>
    Private Function ReadIni() As Integer
        Dim MsgStr As String = ""
        Dim strValue As String = ""
        Dim RtnVal As Integer = -255
        Try
            'ソート
            If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, Me.Name, "SortKana", strValue) = 0 Then
                ' Only the exact value "1" selects kana order; any other stored value selects code
                ' order.
                If strValue = "1" Then
                    MDL_DL18_Main.m_Joken.Sort = MDL_FK26_SEIQ.enmFk26Sort.SeqskKm
                Else
                    MDL_DL18_Main.m_Joken.Sort = MDL_FK26_SEIQ.enmFk26Sort.SeqskCd
                End If
            Else
                MDL_DL18_Main.m_Joken.Sort = MDL_FK26_SEIQ.enmFk26Sort.SeqskCd
            End If

            '自社担当者名印字
            If Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, Me.Name, "Inji_JisyaTantoNm", strValue) = 0 Then
                ' Only "0" turns staff-name printing off; any other value, including an empty one,
                ' turns it on.
                If strValue = "0" Then
                    MDL_DL18_Main.m_Joken.injiTokskTanNm = False
                Else
                    MDL_DL18_Main.m_Joken.injiTokskTanNm = True
                End If
            Else
                MDL_DL18_Main.m_Joken.injiTokskTanNm = True
            End If

            For i As Integer = 0 To 1
                ' The result code is not checked here, so each checkbox follows whatever strValue
                ' holds after the call. Only a trimmed "0" unchecks it.
                Call Com05.Com05_IniGet(FK01.gstrMyPgIniFullPath, Me.Name, MDL_DL18_Main.m_iniKeyInsatuOn(i), strValue)
                If strValue.Trim = "0" Then
                    m_chkInsatuOn(i).Checked = False
                Else
                    m_chkInsatuOn(i).Checked = True
                End If
            Next


            RtnVal = 0
        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return RtnVal
    End Function

    Private Function WriteIni() As Integer
        Dim MsgStr As String = ""
        Dim RtnVal As Integer = -255
        Try
            'ソート
            Call Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, Me.Name, "SortKana", MDL_DL18_Main.m_Joken.Sort)

            '自社担当者名印字
            If MDL_DL18_Main.m_Joken.injiTokskTanNm Then
                Call Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, Me.Name, "Inji_JisyaTantoNm", "1")
            Else
                Call Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, Me.Name, "Inji_JisyaTantoNm", "0")
            End If


            ' Writes "1" or "0", matching what ReadIni expects for the two print checkboxes.
            For i As Integer = 0 To 1
                If m_chkInsatuOn(i).Checked Then
                    Call Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, Me.Name, MDL_DL18_Main.m_iniKeyInsatuOn(i), "1")
                Else
                    Call Com05.Com05_IniSet(FK01.gstrMyPgIniFullPath, Me.Name, MDL_DL18_Main.m_iniKeyInsatuOn(i), "0")
                End If
            Next



            RtnVal = 0

        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        Return RtnVal
    End Function
#End Region

#Region "イベント/動作"

    Private Sub btnAllChoose_Click(sender As System.Object, e As System.EventArgs) Handles btnAllChoose.Click
        ' Selects every row of the body sheet, with ListEnd - 1 as the column argument.
        Me.spdBody.ActiveSheet.AddSelection(0, 0, Me.spdBody_Sheet1.Rows.Count, enmCol.ListEnd - 1)
    End Sub

    Private Sub btnAllCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnAllCancel.Click
        Me.spdBody.ActiveSheet.Models.Selection.ClearSelection()
    End Sub

    Private Sub spdBody_CellDoubleClick(sender As Object, e As FarPoint.Win.Spread.CellClickEventArgs) Handles spdBody.CellDoubleClick
        ' Cancels the grid's default double-click action and runs the same processing as F6.
        e.Cancel = True
        Call SubF6Syori()
    End Sub

#End Region

#Region "タイトルメニュー"
    ''' <summary>
    ''' Fills the title menu and attaches TitleMenuItem_Click to the top-level items and their
    ''' direct drop-down items only. Each call adds another handler, so it should run once.
    ''' </summary>
    Private Sub SetMyTitleMenu()
        Dim MsgStr As String = ""
        Try
            Call FK01.FK01_SetTitleMenu(Me.titleMenu)

            For i As Integer = 0 To Me.titleMenu.Items.Count - 1
                If TypeOf Me.titleMenu.Items(i) Is ToolStripMenuItem Then
                    '第１階層
                    AddHandler DirectCast(Me.titleMenu.Items(i), ToolStripMenuItem).Click, AddressOf TitleMenuItem_Click
                    Dim miTmp As ToolStripMenuItem = DirectCast(Me.titleMenu.Items(i), ToolStripMenuItem)
                    For j As Integer = 0 To miTmp.DropDownItems.Count - 1
                        '第２階層
                        AddHandler miTmp.DropDownItems(j).Click, AddressOf TitleMenuItem_Click
                    Next
                End If
            Next
        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    '***  TitleMenu Click  ***
    Private Sub TitleMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim MsgStr As String = ""
        Try
            Dim tmpMenuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            ' The Tag holds the program to open; an item without a Tag does nothing.
            If tmpMenuItem.Tag IsNot Nothing Then
                Me.Cursor = Cursors.WaitCursor
                FK01.FK01_OpenPg(CStr(tmpMenuItem.Tag))
                ' The wait cursor stays for one second after the program is launched.
                System.Threading.Thread.Sleep(1000)
                Me.Cursor = Cursors.Default
            Else
                Dim txt As String = tmpMenuItem.Text
            End If
        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Searches the list in order for a bucket with the same rate and tax code, then either adds a
    ''' new bucket or adds the amounts to the one found. For example, adding (A, 10, 1000) and then
    ''' (A, 10, 500) leaves one bucket with KIN 1500, while adding (A, 8, …) creates a second
    ''' bucket.
    ''' </summary>
    Private Sub AddToTotalByZeirit_genba(ByVal PI_KazeiUriCd As String, ByVal PI_KazeiUriRm As String, ByVal PI_Zeirit As Integer,
                                     ByVal PI_Kin As Decimal, ByVal PI_Zeioff As Decimal, ByVal PI_IkkatuZei As Decimal)
        Dim MsgStr As String = ""
        Dim targetIdx As Integer = -1
        Try
            ' With an empty list the search is skipped, so targetIdx stays -1 and a new bucket is
            ' added.
            If Me.m_genbaZeiByZeirit.Count > 0 Then
                For tCnt As Integer = 0 To Me.m_genbaZeiByZeirit.Count - 1
                    If Me.m_genbaZeiByZeirit(tCnt).ZEIRIT = PI_Zeirit AndAlso Me.m_genbaZeiByZeirit(tCnt).KAZEI_CD = PI_KazeiUriCd Then
                        targetIdx = tCnt
                        Exit For
                    End If
                Next
            End If

            Dim addData As New typTotalByZeirit
            If targetIdx = -1 Then
                addData.Initialize()

                addData.ZEIRIT = PI_Zeirit
                addData.KAZEI_CD = PI_KazeiUriCd
                addData.KAZEI_RM = PI_KazeiUriRm
                addData.KIN = PI_Kin
                addData.ZEIOFF = PI_Zeioff
                addData.IKKATUZEI = PI_IkkatuZei

                Me.m_genbaZeiByZeirit.Add(addData)
            Else
                ' The list element is a structure, so addData is a copy; it must be written back
                ' to the list, or the added amounts are lost.
                addData = Me.m_genbaZeiByZeirit(targetIdx)
                addData.KIN += PI_Kin
                addData.ZEIOFF += PI_Zeioff
                addData.IKKATUZEI += PI_IkkatuZei

                Me.m_genbaZeiByZeirit(targetIdx) = addData
            End If

        Catch ex As Exception
            Dim stTrace As New StackTrace(0)
            MsgStr = ex.Message & vbCrLf & vbCrLf & stTrace.GetFrame(0).GetMethod().ReflectedType.ToString & vbCrLf & stTrace.GetFrame(0).GetMethod().Name
        Finally
            If MsgStr <> "" Then
                MessageBox.Show(MsgStr, C_XLS_SHEET_NM_SEI, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub
End Class
