' FK01 — application-wide state (login, paths, operating options "gunyXXX") and common services (numbering,
' permissions, active-program registry, ini/log/printer helpers). Must be a Module directly in namespace
' MiteRio: "Imports MiteRio.FK01" and many unqualified uses.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms

''' <summary>
''' The module holds state shared by every screen, mostly set by FK01_Init. The database functions
''' here read gcnnMain and gstrKaiCd, so they depend on FK01_Init having succeeded first.
''' </summary>
Public Module FK01

    ' ---------------------------------------------------------------- connection
    ''' <summary>Main DB connection shared by the whole program.</summary>
    Public gcnnMain As Com01

    ' ---------------------------------------------------------------- login / environment
    ''' <summary>Company code (KAISYA_CD) of the login.</summary>
    Public gstrKaiCd As String = ""
    ''' <summary>Terminal id (TANID of work tables / C14_ACTIVE_PG).</summary>
    Public gstrTanmatu As String = ""
    ''' <summary>Terminal (PC) name, written to MNT_PC_NM.</summary>
    Public gstrTanmatuName As String = ""
    ''' <summary>Login operator code, written to INPMAN.</summary>
    Public gstrInpMan As String = ""
    ''' <summary>Office code of the login (default office).</summary>
    Public gstrInpJigyou As String = ""
    ''' <summary>Program id of the running screen (e.g. "DL18"); used in the template name.</summary>
    Public gstrPgID As String = ""
    ''' <summary>Program name of the running screen; used in the template name.</summary>
    Public gstrPgNm As String = ""
    ''' <summary>Full path of this program's ini file.</summary>
    Public gstrMyPgIniFullPath As String = ""
    ''' <summary>Folder holding the Excel report templates.</summary>
    Public gstrXlsDirNm As String = ""
    ''' <summary>Temporary folder of this program.</summary>
    Public gstrMyTmpDirNm As String = ""
    ''' <summary>Folder holding the FkHb_*.exe programs.</summary>
    Public gstrExeDirNm As String = ""
    ''' <summary>Windows default printer at start-up (restored after printing).</summary>
    Public gstrDefaultPrinterNm As String = ""

    ' ---------------------------------------------------------------- display digits
    ''' <summary>Decimals shown for quantities (must widen to Integer: Strict On).</summary>
    Public gKetaSUR_SYOSU_DISP As Integer
    ''' <summary>Decimals shown for unit prices.</summary>
    Public gKetaTANKA_SYOSU_DISP As Integer
    ''' <summary>Decimals used when calculating unit prices.</summary>
    Public gKetaTANKA_SYOSU_CALC As Integer

    ' ---------------------------------------------------------------- operating options
    ''' <summary>Lowest slip date allowed, yyyyMMdd or "" (String: compared with "&gt;" in Strict On).</summary>
    Public gunyINP_MIN_YMD As String = ""
    ''' <summary>Highest slip date allowed, yyyyMMdd or "".</summary>
    Public gunyINP_MAX_YMD As String = ""
    ''' <summary>Write DR11/DR12 history logs or not.</summary>
    Public gunyRIREKI_KBN As FKDef.genmRirekiKbn
    ''' <summary>First LINE_NO of the tax lines of a sales slip (numeric: Strict On).</summary>
    Public gunyTAX_LAST_LINE_NO As Integer
    ''' <summary>Item code of the consumption-tax item.</summary>
    Public gunyZEI_CD As String = ""
    ''' <summary>Red/black transfer option.</summary>
    Public gunyAKAKUROTENKI_KBN As FKDef.genmAkakuroTenkiKbn
    ''' <summary>0 = round the per-day price first.</summary>
    Public gunyHIWARI_TNK_HSU_HOU As Integer
    ''' <summary>WebReport licence option.</summary>
    Public gunyWEB_REPORT_OPTION As FKDef.genmWebReportOption
    ''' <summary>Default office for searches.</summary>
    Public gunyKNSK_INIT_JIGYOU As FKDef.genmKnskInitJigyou

    ' ---------------------------------------------------------------- result codes
    ''' <summary>Success.</summary>
    Public Const ERR_SUCCESS As Integer = 0
    ''' <summary>Success; must be 0 (a caller tests "&lt;&gt; 0" on a function returning RTN_OK).</summary>
    Public Const RTN_OK As Integer = 0
    ''' <summary>Failure.</summary>
    Public Const RTN_NG As Integer = -255
    ''' <summary>Passed through by AutoKeizokuProc.</summary>
    Public Const RTN_NODATA As Integer = -100
    ''' <summary>Cancelled on the progress form.</summary>
    Public Const RTN_CANCEL As Integer = 100
    ''' <summary>Success; compared with RTN_OK-returning code.</summary>
    Public Const C_ERR_NONE As Integer = 0

    ''' <summary>Closing-day set of a customer. Initialize must allocate new arrays
    ''' (indexes used: SIME_YMD/KAISYU_CD/KAISYU_NM 0..3, KET_* 0..1).</summary>
    Public Structure gtypSimeYmdChkArgs
        ''' <summary>
        ''' The arrays stay Nothing until Initialize runs. Arrays are reference types, so copying
        ''' the structure copies references to the same arrays.
        ''' </summary>
        Public SIME_YMD() As String
        Public KAISYU_CD() As String
        Public KAISYU_NM() As String
        Public KET_MD() As String
        Public KET_KAISYU_CD() As String
        Public KET_KAISYU_NM() As String
        ''' <summary>
        ''' Initialize replaces all six arrays and fills every slot with "", so calling it again
        ''' discards earlier values.
        ''' </summary>
        Public Sub Initialize()
            ' 締日・回収方法は 0～3、中決め・本決めは 0～1 を使う
            SIME_YMD = New String(3) {}
            KAISYU_CD = New String(3) {}
            KAISYU_NM = New String(3) {}
            KET_MD = New String(1) {}
            KET_KAISYU_CD = New String(1) {}
            KET_KAISYU_NM = New String(1) {}
            For i As Integer = 0 To 3
                SIME_YMD(i) = "" : KAISYU_CD(i) = "" : KAISYU_NM(i) = ""
            Next
            For i As Integer = 0 To 1
                KET_MD(i) = "" : KET_KAISYU_CD(i) = "" : KET_KAISYU_NM(i) = ""
            Next
        End Sub
    End Structure

    ' ---------------------------------------------------------------- start-up
    ''' <summary>起動時の初期化：コマンドラインのログイン情報、フォルダ・INI パス、gcnnMain の接続、運用設定の読込。0 = OK</summary>
    Public Function FK01_Init(ByVal pgId As String, ByVal args() As String, ByRef errMsg As String) As Integer
        ' The result starts at -255 and becomes 0 only after every step succeeds. Each Exit Try
        ' leaves it at -255 with errMsg set.
        Dim W_RTN As Integer = -255
        Dim W_DS As DataSet
        ' Option codes are looked up without regard to case. If two rows trim to the same code,
        ' the one read later wins.
        Dim W_UNYO As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Try
            errMsg = ""

            '------------------------------------------------------------ ログイン情報（会社 入力者 端末 端末名）
            If args Is Nothing OrElse args.Length < 4 Then
                errMsg = "起動引数が不足しています。" & vbCrLf & "（会社コード 入力者 端末 端末名）"
                Exit Try
            End If
            ' Every login value is trimmed before it is stored and later used as a query key.
            gstrKaiCd = args(0).Trim()
            gstrInpMan = args(1).Trim()
            gstrTanmatu = args(2).Trim()
            gstrTanmatuName = args(3).Trim()
            gstrPgID = pgId

            '------------------------------------------------------------ フォルダと INI
            gstrExeDirNm = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            gstrXlsDirNm = IO.Path.Combine(gstrExeDirNm, "Xls")
            gstrMyTmpDirNm = IO.Path.Combine(gstrExeDirNm, "Tmp")
            ' The ini file is named after the program id and sits beside the executable, for
            ' example DL18.ini.
            gstrMyPgIniFullPath = IO.Path.Combine(gstrExeDirNm, pgId & ".ini")
            ' CreateDirectory does nothing when the folder exists. It throws on failure, which the
            ' Catch turns into -255.
            IO.Directory.CreateDirectory(gstrMyTmpDirNm)

            '既定のプリンタ（印刷後に戻す）
            gstrDefaultPrinterNm = New System.Drawing.Printing.PrinterSettings().PrinterName

            '------------------------------------------------------------ 接続
            gcnnMain = New Com01()

            '------------------------------------------------------------ プログラム名
            W_DS = New DataSet()
            Select Case gcnnMain.ExecuteAdapter("SELECT PG_NM FROM C12_PROGRAM WHERE KAISYA_CD = @p0 AND PG_ID = @p1",
                                                W_DS, "PG", New Object() {gstrKaiCd, pgId})
                Case Com01Def.Com01Err.Ok
                    gstrPgNm = CStr(W_DS.Tables("PG").Rows(0)("PG_NM")).Trim()
                ' Start-up continues with an empty program name in this case.
                Case Com01Def.Com01Err.Inv
                    gstrPgNm = ""   'プログラムマスタの確認は GetC12Program で行う
                Case Else
                    errMsg = "プログラムマスタの読み込みに失敗しました。"
                    Exit Try
            End Select

            '------------------------------------------------------------ 入力者と所属事業所
            W_DS = New DataSet()
            Select Case gcnnMain.ExecuteAdapter("SELECT JIGYOU_CD FROM M29_TANTO WHERE KAISYA_CD = @p0 AND TAN_CD = @p1",
                                                W_DS, "TAN", New Object() {gstrKaiCd, gstrInpMan})
                Case Com01Def.Com01Err.Ok
                    ' The operator's office becomes the default office. An operator missing from
                    ' M29_TANTO stops start-up, unlike a missing program.
                    gstrInpJigyou = CStr(W_DS.Tables("TAN").Rows(0)("JIGYOU_CD")).Trim()
                Case Com01Def.Com01Err.Inv
                    errMsg = "入力者が登録されていません。" & vbCrLf & "（会社コード[" & gstrKaiCd & "]　入力者[" & gstrInpMan & "]）"
                    Exit Try
                Case Else
                    errMsg = "担当者マスタの読み込みに失敗しました。"
                    Exit Try
            End Select

            '------------------------------------------------------------ 運用設定（C11_UNYO）
            W_DS = New DataSet()
            ' Only a negative Com01Err result counts as failure here; otherwise options without
            ' rows keep their defaults of 0 or "".
            If gcnnMain.ExecuteAdapter("SELECT UNYO_CD, UNYO_VALUE FROM C11_UNYO WHERE KAISYA_CD = @p0",
                                       W_DS, "UNYO", New Object() {gstrKaiCd}) < 0 Then
                errMsg = "運用設定の読み込みに失敗しました。"
                Exit Try
            End If
            For Each W_ROW As DataRow In W_DS.Tables("UNYO").Rows
                ' Codes and values are both trimmed before they are stored.
                W_UNYO(CStr(W_ROW("UNYO_CD")).Trim()) = CStr(W_ROW("UNYO_VALUE")).Trim()
            Next

            ' Each option is converted as it is read. A missing or empty option becomes 0 or "". A
            ' non-numeric value for a numeric option throws from UnyoInt, and the Catch below
            ' reports it as a start-up error carrying that message.
            gunyWEB_REPORT_OPTION = CType(UnyoInt(W_UNYO, "WEB_REPORT_OPTION"), FKDef.genmWebReportOption)
            gunyTAX_LAST_LINE_NO = UnyoInt(W_UNYO, "TAX_LAST_LINE_NO")
            gunyKNSK_INIT_JIGYOU = CType(UnyoInt(W_UNYO, "KNSK_INIT_JIGYOU"), FKDef.genmKnskInitJigyou)
            gunyZEI_CD = UnyoStr(W_UNYO, "ZEI_CD")
            gunyRIREKI_KBN = CType(UnyoInt(W_UNYO, "RIREKI_KBN"), FKDef.genmRirekiKbn)
            gunyHIWARI_TNK_HSU_HOU = UnyoInt(W_UNYO, "HIWARI_TNK_HSU_HOU")
            gunyINP_MIN_YMD = UnyoStr(W_UNYO, "INP_MIN_YMD")
            gunyINP_MAX_YMD = UnyoStr(W_UNYO, "INP_MAX_YMD")
            gunyAKAKUROTENKI_KBN = CType(UnyoInt(W_UNYO, "AKAKUROTENKI_KBN"), FKDef.genmAkakuroTenkiKbn)
            gKetaSUR_SYOSU_DISP = UnyoInt(W_UNYO, "SUR_SYOSU_DISP")
            gKetaTANKA_SYOSU_DISP = UnyoInt(W_UNYO, "TANKA_SYOSU_DISP")
            gKetaTANKA_SYOSU_CALC = UnyoInt(W_UNYO, "TANKA_SYOSU_CALC")

            ' Reached only when every step above has succeeded.
            W_RTN = 0

        Catch ex As Exception
            errMsg = "起動処理でエラーが発生しました。" & vbCrLf & ex.Message
            W_RTN = -255
        End Try

        Return W_RTN
    End Function

    ''' <summary>運用設定の文字列値（未登録は空文字）</summary>
    Private Function UnyoStr(ByVal PI_Unyo As Dictionary(Of String, String), ByVal PI_Cd As String) As String
        Dim W_VAL As String = ""
        ' TryGetValue is used because the options table may lack any given code; an absent code
        ' reads as "".
        If PI_Unyo.TryGetValue(PI_Cd, W_VAL) Then Return W_VAL
        Return ""
    End Function

    ''' <summary>運用設定の数値（未登録・空は 0、数値でなければ例外）</summary>
    Private Function UnyoInt(ByVal PI_Unyo As Dictionary(Of String, String), ByVal PI_Cd As String) As Integer
        Dim W_VAL As String = UnyoStr(PI_Unyo, PI_Cd)
        ' For example, "" gives 0, "2" gives 2, and "2.5" fails TryParse and throws a
        ' FormatException.
        If W_VAL = "" Then Return 0
        Dim W_INT As Integer
        If Not Integer.TryParse(W_VAL, W_INT) Then
            Throw New FormatException("運用設定 " & PI_Cd & " の値が数値ではありません（" & W_VAL & "）。")
        End If
        Return W_INT
    End Function

    ' ---------------------------------------------------------------- numbering
    ''' <summary>伝票分類 denBnrCd の採番テーブル C16_SAIBAN からデータNo と伝票No を採番する（isUpdate = True で
    ''' テーブルを更新、False は次の番号を返すだけ）。saibanHou = 伝票No の採番方法（Nyuryoku = 入力した伝票No を
    ''' 使うので伝票No は採番しない）、minNo/maxNo = データNo の範囲。データNo が maxNo を超えるとエラー。
    ''' denYmd は採番が日付に依らないので使わない。
    ''' 0 = 正常、15 = 採番テーブルなし、-255 = エラー。gcnnMain（呼出し元のトランザクション内）で行をロックして更新する。</summary>
    Public Function FK01_GetSaiban(ByVal isUpdate As Boolean, ByVal denBnrCd As String, ByVal denYmd As String,
                                   ByRef saibanHou As FKDef.genmSaibanHou, ByRef dataNo As Integer, ByRef denNo As Integer,
                                   ByRef errMsg As String, Optional ByRef minNo As Integer = 0, Optional ByRef maxNo As Integer = 0) As Integer
        Dim w_Ds As New DataSet
        Try
            errMsg = ""
            ' UPDLOCK keeps the row locked until the surrounding transaction ends, so two callers
            ' cannot take the same number. The caller therefore needs its transaction open on
            ' gcnnMain before calling and until its own rows are written.
            Dim w_Sql As String = "SELECT SAIBAN_HOU, DATA_NO, MIN_NO, MAX_NO, DEN_NO FROM C16_SAIBAN WITH (UPDLOCK) " &
                                  "WHERE KAISYA_CD = @p0 AND DEN_BNR_CD = @p1"
            Select Case gcnnMain.ExecuteAdapter(w_Sql, w_Ds, "", New Object() {gstrKaiCd, denBnrCd})
                Case Com01Def.Com01Err.Ok
                Case Com01Def.Com01Err.Inv
                    errMsg = "採番テーブルに伝票分類[" & denBnrCd & "]が登録されていません。"
                    Return 15
                ' A lock conflict gets its own message, apart from other read failures.
                Case Com01Def.Com01Err.LockErr
                    errMsg = "採番テーブルは他の処理で使用中です。"
                    Return -255
                Case Else
                    errMsg = "採番テーブルの読込に失敗しました。"
                    Return -255
            End Select
            ' Only the first row is used.
            Dim w_Row As DataRow = w_Ds.Tables(0).Rows(0)
            Dim w_MinNo As Integer = CInt(w_Row("MIN_NO"))
            Dim w_MaxNo As Integer = CInt(w_Row("MAX_NO"))
            ' The next data number is one past the stored DATA_NO but never below MIN_NO. DATA_NO
            ' 100 with MIN_NO 1 gives 101; DATA_NO 0 with MIN_NO 500 gives 500.
            Dim w_DataNo As Integer = Math.Max(CInt(w_Row("DATA_NO")) + 1, w_MinNo)
            ' MAX_NO 0 means no upper limit. With MAX_NO 999 and DATA_NO 999, the next number,
            ' 1000, is refused.
            If w_MaxNo <> 0 AndAlso w_DataNo > w_MaxNo Then
                errMsg = "伝票分類[" & denBnrCd & "]のデータNoが上限(" & w_MaxNo & ")に達しました。"
                Return -255
            End If
            Dim w_Hou As FKDef.genmSaibanHou = CType(CInt(w_Row("SAIBAN_HOU")), FKDef.genmSaibanHou)
            ' DEN_NO is taken as stored and advanced by one only when the method is not Nyuryoku.
            Dim w_DenNo As Integer = CInt(w_Row("DEN_NO"))
            ' With Nyuryoku, the stored DEN_NO is written back unchanged and the caller's denNo is
            ' left as it was passed in.
            If w_Hou <> FKDef.genmSaibanHou.Nyuryoku Then
                w_DenNo += 1
            End If
            ' With isUpdate False nothing is written, so two previews in a row return the same
            ' numbers.
            If isUpdate Then
                Dim w_Cnt As Integer = 0
                ' Both numbers are written in one statement and CNTER is incremented. The update
                ' must affect exactly one row, or the method fails.
                If gcnnMain.RunSql("UPDATE C16_SAIBAN SET DATA_NO = @p2, DEN_NO = @p3, CNTER = CNTER + 1 WHERE KAISYA_CD = @p0 AND DEN_BNR_CD = @p1",
                                   New Object() {gstrKaiCd, denBnrCd, w_DataNo, w_DenNo}, w_Cnt) <> Com01Def.Com01Err.Ok OrElse w_Cnt <> 1 Then
                    errMsg = "採番テーブルの更新に失敗しました。"
                    Return -255
                End If
            End If
            ' The outputs are assigned only after every check and the update have passed; on any
            ' error they keep the caller's values.
            saibanHou = w_Hou
            dataNo = w_DataNo
            If w_Hou <> FKDef.genmSaibanHou.Nyuryoku Then denNo = w_DenNo
            minNo = w_MinNo
            maxNo = w_MaxNo
            Return 0
        Catch ex As Exception
            errMsg = ex.Message & vbCrLf & "FK01_GetSaiban"
            Return -255
        Finally
            w_Ds.Dispose()
        End Try
    End Function

    ''' <summary>親番号（出荷データNo、伝票分類 "B"）を C16_SAIBAN のデータNo から採番する。
    ''' minNo/maxNo が 0 でなければその範囲に限る。0 = 正常、それ以外 = エラー。</summary>
    Public Function FK01_GetSaiban_Oya(ByVal isUpdate As Boolean, ByVal denBnrCd As String, ByVal denYmd As String,
                                       ByRef dataNo As Integer, ByRef errMsg As String,
                                       ByVal minNo As Integer, ByVal maxNo As Integer) As Integer
        Dim w_Hou As FKDef.genmSaibanHou
        Dim w_No As Integer, w_DenNo As Integer, w_Min As Integer, w_Max As Integer
        ' The method and slip number from FK01_GetSaiban are discarded; only the data number is
        ' used.
        Dim w_Ret As Integer = FK01_GetSaiban(isUpdate, denBnrCd, denYmd, w_Hou, w_No, w_DenNo, errMsg, w_Min, w_Max)
        If w_Ret <> 0 Then Return w_Ret
        ' This range check runs after FK01_GetSaiban, so with isUpdate True the table row has
        ' already been updated when the range error is returned. A limit of 0 disables that side:
        ' minNo 0 with maxNo 5000 checks only the upper end.
        If (minNo <> 0 AndAlso w_No < minNo) OrElse (maxNo <> 0 AndAlso w_No > maxNo) Then
            errMsg = "伝票分類[" & denBnrCd & "]の番号が範囲(" & minNo & "～" & maxNo & ")外です。"
            Return -255
        End If
        ' dataNo changes only on success.
        dataNo = w_No
        Return 0
    End Function

    ''' <summary>単品（M57_TANPIN、規格 = 管理No）の現在倉庫を在庫受払 R31_SOUKO_HIN から求め直す。
    ''' 現在倉庫 = その管理No の数量合計が正の倉庫（なければ空 = 出庫中）。あわせて最後に動かした伝票
    ''' （伝票分類・データNo）を記録する。hinCd/kikaku 指定時はその 1 品、空のときは最後に動かした伝票が
    ''' denBnrNm（"売上"）の dataNo である単品すべて（伝票削除後に呼ばれるため明細は読まない）。
    ''' 単品マスタにない品（規格が管理No でない品）は対象外。0 = 正常、-255 = エラー。</summary>
    Public Function FK01_Update_M57_TANPIN_SoukoNow(ByVal hinCd As String, ByVal kikaku As String, ByRef errMsg As String,
                                                    ByVal denBnrNm As String, ByVal dataNo As Integer) As Integer
        Dim w_Ds As New DataSet
        Try
            errMsg = ""
            Dim w_Sql As String
            Dim w_Prm() As Object
            ' A hinCd of Nothing counts as empty and selects the by-slip mode.
            If If(hinCd, "").Trim() <> "" Then
                w_Sql = "SELECT HIN_CD, KIKAKU FROM M57_TANPIN WHERE KAISYA_CD = @p0 AND HIN_CD = @p1 AND KIKAKU = CAST(@p2 AS VARCHAR(200))"
                w_Prm = New Object() {gstrKaiCd, hinCd, If(kikaku, "")}
            Else
                Dim w_BnrCd As String
                Select Case denBnrNm
                    ' Only "売上" is accepted in this mode, mapped to division code "5". Any other
                    ' name returns -255 without touching the database.
                    Case "売上" : w_BnrCd = "5"
                    Case Else
                        errMsg = "伝票分類[" & denBnrNm & "]は単品の現在倉庫更新に使えません。"
                        Return -255
                End Select
                ' The items are found through the last-moved slip recorded on M57_TANPIN, not
                ' through slip details.
                w_Sql = "SELECT HIN_CD, KIKAKU FROM M57_TANPIN WHERE KAISYA_CD = @p0 AND LAST_DEN_BNR_CD = @p1 AND LAST_DATA_NO = @p2"
                w_Prm = New Object() {gstrKaiCd, w_BnrCd, dataNo}
            End If
            Select Case gcnnMain.ExecuteAdapter(w_Sql, w_Ds, "", w_Prm)
                Case Com01Def.Com01Err.Ok
                ' Inv means no matching single items, which is not an error because there is
                ' nothing to update.
                Case Com01Def.Com01Err.Inv
                    Return 0
                Case Else
                    errMsg = "単品マスタの読込に失敗しました。"
                    Return -255
            End Select
            ' Each item is updated in turn. A failure stops the loop, and items earlier in the
            ' loop stay updated.
            For Each w_Row As DataRow In w_Ds.Tables(0).Rows
                Dim w_Hin As String = CStr(w_Row("HIN_CD")).Trim()
                Dim w_Kik As String = CStr(w_Row("KIKAKU")).Trim()
                ' The current warehouse is the smallest code among warehouses whose SUR total for
                ' this management number (KANRI_NO = the item's KIKAKU) is positive, or "" when
                ' there is none; for example, A at +1 and B at 0 gives A. The last slip comes from
                ' the rows with the latest MNT_YMD: the largest DEN_BNR_CD and the largest
                ' DATA_NO, taken separately, or '' and 0.
                Dim w_Upd As String =
                    "UPDATE M57_TANPIN SET " &
                    " SOUKO_NOW_CD = COALESCE((SELECT MIN(R.SOUKO_CD) FROM (SELECT SOUKO_CD FROM R31_SOUKO_HIN WHERE KAISYA_CD = @p0 AND HIN_CD = @p1 AND KANRI_NO = CAST(@p2 AS VARCHAR(200)) GROUP BY SOUKO_CD HAVING SUM(SUR) > 0) AS R), ''), " &
                    " LAST_DEN_BNR_CD = COALESCE((SELECT MAX(L.DEN_BNR_CD) FROM R31_SOUKO_HIN AS L WHERE L.KAISYA_CD = @p0 AND L.HIN_CD = @p1 AND L.KANRI_NO = CAST(@p2 AS VARCHAR(200)) AND L.MNT_YMD = (SELECT MAX(MNT_YMD) FROM R31_SOUKO_HIN WHERE KAISYA_CD = @p0 AND HIN_CD = @p1 AND KANRI_NO = CAST(@p2 AS VARCHAR(200)))), ''), " &
                    " LAST_DATA_NO = COALESCE((SELECT MAX(L.DATA_NO) FROM R31_SOUKO_HIN AS L WHERE L.KAISYA_CD = @p0 AND L.HIN_CD = @p1 AND L.KANRI_NO = CAST(@p2 AS VARCHAR(200)) AND L.MNT_YMD = (SELECT MAX(MNT_YMD) FROM R31_SOUKO_HIN WHERE KAISYA_CD = @p0 AND HIN_CD = @p1 AND KANRI_NO = CAST(@p2 AS VARCHAR(200)))), 0), " &
                    " INPMAN = @p3 " &
                    "WHERE KAISYA_CD = @p0 AND HIN_CD = @p1 AND KIKAKU = CAST(@p2 AS VARCHAR(200))"
                If gcnnMain.RunSql(w_Upd, New Object() {gstrKaiCd, w_Hin, w_Kik, gstrInpMan}) <> Com01Def.Com01Err.Ok Then
                    errMsg = "単品マスタの現在倉庫の更新に失敗しました。" & vbCrLf & "(品目[" & w_Hin & "] 管理No[" & w_Kik & "])"
                    Return -255
                End If
            Next
            Return 0
        Catch ex As Exception
            errMsg = ex.Message & vbCrLf & "FK01_Update_M57_TANPIN_SoukoNow"
            Return -255
        Finally
            w_Ds.Dispose()
        End Try
    End Function

    ''' <summary>回収予定日 = 締日 simeYmd（yyyyMMdd / yyyyMM99）の月 + addMonth 月の day 日（99 またはその月の日数を超える日 =
    ''' 月末）。yoteiYmd は実日付 yyyyMMdd。0 (C_RTN_NORMAL) = 正常、-255 = 日付不正。</summary>
    Public Function FK01_CalcYoteiYmd(ByVal simeYmd As String, ByVal addMonth As Integer, ByVal day As Integer, ByRef yoteiYmd As String) As Integer
        Dim w_Y As Integer, w_M As Integer
        ' Only the year and month of simeYmd are used. Its day part may be anything, such as "99",
        ' as long as the length is 8. A day below 1 or a negative addMonth is also rejected.
        If simeYmd Is Nothing OrElse simeYmd.Length <> 8 OrElse Not Integer.TryParse(simeYmd.Substring(0, 4), w_Y) _
           OrElse Not Integer.TryParse(simeYmd.Substring(4, 2), w_M) OrElse w_M < 1 OrElse w_M > 12 OrElse day < 1 OrElse addMonth < 0 Then
            Return -255
        End If
        ' Counting from the 1st keeps AddMonths from clamping. For example, "20240131" with
        ' addMonth 1 and day 99 gives 2024-02-01, which has 29 days, so the result is "20240229";
        ' day 10 gives "20240210".
        Dim w_First As New Date(w_Y, w_M, 1)
        w_First = w_First.AddMonths(addMonth)
        Dim w_Days As Integer = Date.DaysInMonth(w_First.Year, w_First.Month)
        yoteiYmd = w_First.ToString("yyyyMM") & Math.Min(day, w_Days).ToString("00")
        Return 0
    End Function

    ''' <summary>伝票日付 ymd を含む決算期（販売年度 C03_HANBAI_NENDO）の決算日を setlYmd に返す。
    ''' C_ERR_NONE (0) = 正常、15 = 該当する決算期なし、-255 = エラー。</summary>
    Public Function FK01_CalcKessanYmd(ByVal ymd As String, ByRef setlYmd As String) As Integer
        Dim w_Row As DataRow = Nothing
        Dim w_Ret As Integer = GetHanbaiNendo(ymd, w_Row)
        ' setlYmd changes only on success; otherwise it keeps the caller's value.
        If w_Ret = 0 Then setlYmd = CStr(w_Row("KESSAN_YMD")).Trim()
        Return w_Ret
    End Function

    ''' <summary>伝票日付 ymd の月次締日を monSimYmd に返す。月次締日は販売年度の MON_SIME_DD（99 = 月末）で、
    ''' 日付がその日を過ぎていれば翌月の締日。戻り値 0 = 正常、15 = 決算期なし、-255 = エラー。</summary>
    Public Function FK01_CalcMonSimYmd(ByVal ymd As String, ByRef monSimYmd As String) As Integer
        Dim w_Row As DataRow = Nothing
        ' monSimYmd is left unchanged when no fiscal period is found or the read fails.
        Dim w_Ret As Integer = GetHanbaiNendo(ymd, w_Row)
        If w_Ret <> 0 Then Return w_Ret
        Dim w_Dd As Integer = CInt(w_Row("MON_SIME_DD"))
        ' A malformed ymd makes ParseExact throw to the caller instead of giving a return code.
        Dim w_Date As Date = Date.ParseExact(ymd, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        Dim w_Month As New Date(w_Date.Year, w_Date.Month, 1)
        ' Take ymd 20240125 with closing day 20. The 25th is past the 20th, so February becomes
        ' the closing month and the result is "20240220". On 20240120 the result stays "20240120".
        If w_Dd < 99 AndAlso w_Date.Day > w_Dd Then w_Month = w_Month.AddMonths(1)
        ' A closing day on or beyond the last day of the target month is written as "99". Closing
        ' day 30 in February 2024 gives "20240299", as does closing day 99 in any month, which
        ' also never moves to the next month.
        If w_Dd >= 99 OrElse w_Dd >= Date.DaysInMonth(w_Month.Year, w_Month.Month) Then
            monSimYmd = w_Month.ToString("yyyyMM") & "99"
        Else
            monSimYmd = w_Month.ToString("yyyyMM") & w_Dd.ToString("00")
        End If
        Return 0
    End Function

    ''' <summary>ymd を含む販売年度（開始日 ≦ ymd ≦ 決算日）の行。0 = あり、15 = なし、-255 = エラー。</summary>
    Private Function GetHanbaiNendo(ByVal ymd As String, ByRef row As DataRow) As Integer
        Dim w_Ds As New DataSet
        Try
            ' Both ends of the period are inclusive.
            Select Case gcnnMain.ExecuteAdapter("SELECT KESSAN_YMD, MON_SIME_DD FROM C03_HANBAI_NENDO WHERE KAISYA_CD = @p0 AND START_YMD <= @p1 AND KESSAN_YMD >= @p1",
                                                w_Ds, "", New Object() {gstrKaiCd, ymd})
                Case Com01Def.Com01Err.Ok
                    ' Only the first row returned is used.
                    row = w_Ds.Tables(0).Rows(0)
                    Return 0
                Case Com01Def.Com01Err.Inv
                    Return 15
                Case Else
                    Return -255
            End Select
        Catch ex As Exception
            ' Any exception becomes -255; no message is produced here.
            Return -255
        End Try
    End Function

    ' ---------------------------------------------------------------- programs / permissions
    ''' <summary>プログラムマスタ（C12_PROGRAM）でプログラムが使用可能か確認し、m_PgTableInfo に設定する。
    ''' 0 = 使用可、15 = 未登録、-255 = 使用不可・エラー（errMsg に理由）</summary>
    Public Function GetC12Program(ByVal pgId As String, ByRef errMsg As String) As Integer
        ' The result starts at -255. Only the Ok path with SIYO_FL = 1 sets 0, and only then is
        ' m_PgTableInfo filled.
        Dim W_RTN As Integer = -255
        Dim W_DS As New DataSet()

        Try
            errMsg = ""
            Select Case gcnnMain.ExecuteAdapter("SELECT PG_ID, PG_NM, SIYO_FL FROM C12_PROGRAM WHERE KAISYA_CD = @p0 AND PG_ID = @p1",
                                                W_DS, "PG", New Object() {gstrKaiCd, pgId})
                Case Com01Def.Com01Err.Ok
                Case Com01Def.Com01Err.Inv
                    errMsg = "プログラムマスタに登録されていないプログラムです。" & vbCrLf & "（プログラムID[" & pgId & "]）"
                    W_RTN = 15
                    Exit Try
                Case Else
                    errMsg = "プログラムマスタの読み込みに失敗しました。"
                    Exit Try
            End Select

            Dim W_ROW As DataRow = W_DS.Tables("PG").Rows(0)
            ' Any SIYO_FL other than 1 refuses the program with -255 and the refusal message.
            If CInt(W_ROW("SIYO_FL")) <> 1 Then
                errMsg = "使用できないプログラムです。" & vbCrLf & "（プログラムID[" & pgId & "]）"
                Exit Try
            End If

            m_PgTableInfo.PG_ID = CStr(W_ROW("PG_ID")).Trim()
            m_PgTableInfo.PG_NM = CStr(W_ROW("PG_NM")).Trim()
            W_RTN = 0

        Catch ex As Exception
            errMsg = "プログラムの確認でエラーが発生しました。" & vbCrLf & ex.Message
            W_RTN = -255
        End Try

        Return W_RTN
    End Function

    ''' <summary>起動中プログラム（C14_ACTIVE_PG）にこの端末のプログラムとウィンドウハンドルを登録する。0 = OK、-255 = エラー</summary>
    Public Function FK01_UpdateActivePG(ByVal pgId As String, ByVal hWnd As IntPtr, ByRef errMsg As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_CNT As Integer = 0
        ' One parameter array serves both the update and the insert, so @p0 to @p5 mean the same
        ' in both. The handle is stored as a 64-bit number, which FK01_FncCheckHyojiPG reads back
        ' into an IntPtr.
        Dim W_PRM As Object() = New Object() {gstrKaiCd, gstrTanmatu, pgId, hWnd.ToInt64(), gstrInpMan, DateTime.Now}

        Try
            errMsg = ""
            If gcnnMain.RunSql("UPDATE C14_ACTIVE_PG SET HWND = @p3, INPMAN = @p4, MNT_YMD = @p5 " &
                               "WHERE KAISYA_CD = @p0 AND TANID = @p1 AND PG_ID = @p2", W_PRM, W_CNT) <> Com01Def.Com01Err.Ok Then
                errMsg = "起動プログラムの更新に失敗しました。"
                Exit Try
            End If
            ' If the update matched no row for this company, terminal and program, one is
            ' inserted.
            If W_CNT = 0 Then
                If gcnnMain.RunSql("INSERT INTO C14_ACTIVE_PG (KAISYA_CD, TANID, PG_ID, HWND, INPMAN, MNT_YMD) " &
                                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", W_PRM) <> Com01Def.Com01Err.Ok Then
                    errMsg = "起動プログラムの登録に失敗しました。"
                    Exit Try
                End If
            End If
            W_RTN = 0

        Catch ex As Exception
            errMsg = "起動プログラムの登録でエラーが発生しました。" & vbCrLf & ex.Message
            W_RTN = -255
        End Try

        Return W_RTN
    End Function

    ''' <summary>画面（hWnd のフォーム）を最前面に出す。</summary>
    Public Sub FK01_FncToTopGamen(ByVal hWnd As IntPtr, ByRef errMsg As String)
        Try
            errMsg = ""
            ' Control.FromHandle finds only windows of this process; a handle from another program
            ' gives the screen-not-found message.
            Dim W_FRM As Form = TryCast(Control.FromHandle(hWnd), Form)
            If W_FRM Is Nothing Then
                errMsg = "画面が見つかりません。"
                Exit Try
            End If
            ' A minimised form is restored first, because bringing it to the front would otherwise
            ' leave it minimised.
            If W_FRM.WindowState = FormWindowState.Minimized Then W_FRM.WindowState = FormWindowState.Normal
            W_FRM.BringToFront()
            W_FRM.Activate()
        Catch ex As Exception
            errMsg = ex.Message
        End Try
    End Sub

    ''' <summary>Permission level of a user for a program; 0 = OK.</summary>
    Public Function FK01_GetKengen(ByVal pgId As String, ByVal inpMan As String, ByRef kengen As Integer, ByRef errMsg As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New System.Data.DataSet
        ' kengen is set to no permission before anything else, so every failure path reports no
        ' permission.
        kengen = C_KENGEN_NASI
        errMsg = ""
        Try
            ' 利用者別の権限（C17_USER_KENGEN）を読む
            Dim W_SQL As String = "SELECT KENGEN FROM C17_USER_KENGEN WHERE KAISYA_CD = @p0 AND INPMAN = @p1 AND PG_ID = @p2"
            Dim W_ERR As Com01Def.Com01Err = gcnnMain.ExecuteAdapter(W_SQL, W_DS, "KENGEN", New Object() {gstrKaiCd, inpMan, pgId})
            ' A missing permission row returns 15, apart from read errors, which return -255.
            If W_ERR = Com01Def.Com01Err.Inv OrElse (W_ERR = Com01Def.Com01Err.Ok AndAlso W_DS.Tables("KENGEN").Rows.Count = 0) Then
                errMsg = "プログラム『" & pgId & "』の使用権限が登録されていません。"
                W_RTN = 15
                Exit Try
            End If
            If W_ERR <> Com01Def.Com01Err.Ok Then
                errMsg = "権限テーブルの読み込みに失敗しました。"
                Exit Try
            End If
            ' Only the first row's KENGEN is used.
            kengen = CInt(W_DS.Tables("KENGEN").Rows(0)("KENGEN"))
            W_RTN = 0
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        Return W_RTN
    End Function

    ''' <summary>権限：0 = なし、1 = 照会のみ、2 = 修正可（C17_USER_KENGEN.KENGEN）。</summary>
    Public Const C_KENGEN_NASI As Integer = 0
    Public Const C_KENGEN_SYOKAI As Integer = 1
    Public Const C_KENGEN_EDIT As Integer = 2

    ''' <summary>Permission allows editing.</summary>
    Public Function FK01_Kengen_CanEdit(ByVal kengen As Integer) As Boolean
        ' Only level 2 allows editing.
        Return kengen = C_KENGEN_EDIT
    End Function

    ''' <summary>Permission allows inquiry.</summary>
    Public Function FK01_Kengen_CanSyokai(ByVal kengen As Integer) As Boolean
        ' 修正できる者は照会もできる
        Return kengen = C_KENGEN_SYOKAI OrElse kengen = C_KENGEN_EDIT
    End Function

    ''' <summary>Is the program already shown on this terminal? 15 = yes, &lt; 0 = error, else 0.</summary>
    Public Function FK01_FncCheckHyojiPG(ByVal pgId As String, ByRef hWnd As IntPtr, ByRef errMsg As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New System.Data.DataSet
        ' hWnd stays Zero unless a row is found.
        hWnd = IntPtr.Zero
        errMsg = ""
        Try
            ' この端末で画面を表示中（HWND が 0 以外）の行を探す
            Dim W_SQL As String = "SELECT HWND FROM C14_ACTIVE_PG WHERE HWND <> 0 AND PG_ID = @p0 AND TANID = @p1 AND KAISYA_CD = @p2"
            Dim W_ERR As Com01Def.Com01Err = gcnnMain.ExecuteAdapter(W_SQL, W_DS, "ACTIVE", New Object() {pgId, gstrTanmatu, gstrKaiCd})
            If W_ERR = Com01Def.Com01Err.Inv OrElse (W_ERR = Com01Def.Com01Err.Ok AndAlso W_DS.Tables("ACTIVE").Rows.Count = 0) Then
                W_RTN = 0
                Exit Try
            End If
            If W_ERR <> Com01Def.Com01Err.Ok Then
                errMsg = "起動PGテーブルの読み込みに失敗しました。"
                Exit Try
            End If
            ' Returns 15 with the first matching handle, which can be handed to
            ' FK01_FncToTopGamen.
            hWnd = New IntPtr(Convert.ToInt64(W_DS.Tables("ACTIVE").Rows(0)("HWND")))
            W_RTN = 15
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        Return W_RTN
    End Function

    ''' <summary>Registers a program start; &gt; 0 = blocked by another terminal (pgFilNm = that program),
    ''' &lt; 0 = error, 0 = OK.</summary>
    ''' <remarks>排他の組（C18_PG_HAITA：PG_ID は HAITA_PG_ID が他の端末で起動中なら起動できない）を調べ、
    ''' 起動できるときはこの端末の C14_ACTIVE_PG に HWND = 0（起動中・画面未表示）で登録する。
    ''' 起動したプログラムが画面を出すと FK01_UpdateActivePG が HWND を書く。checkOnly = True は調べるだけ。</remarks>
    Public Function FK01_FncEntry_PGID(ByVal pgId As String, ByRef pgFil As String, ByRef pgFilNm As String, ByRef errMsg As String, ByVal checkOnly As Boolean) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New System.Data.DataSet
        pgFil = ""
        pgFilNm = ""
        errMsg = ""
        Try
            ' 他の端末で画面を表示中の排他プログラム
            Dim W_SQL As String = "SELECT A.PG_ID, A.TANID FROM C14_ACTIVE_PG AS A" &
                                  " INNER JOIN C18_PG_HAITA AS H ON H.HAITA_PG_ID = A.PG_ID AND H.PG_ID = @p0" &
                                  " WHERE A.HWND <> 0 AND A.KAISYA_CD = @p1 AND A.TANID <> @p2 ORDER BY A.PG_ID"
            Dim W_ERR As Com01Def.Com01Err = gcnnMain.ExecuteAdapter(W_SQL, W_DS, "HAITA", New Object() {pgId, gstrKaiCd, gstrTanmatu})
            ' The Com01Err value is compared numerically; negative values are failures.
            If W_ERR < 0 Then
                errMsg = "起動PGテーブルの読み込みに失敗しました。"
                Exit Try
            End If
            If W_ERR = Com01Def.Com01Err.Ok AndAlso W_DS.Tables("HAITA").Rows.Count > 0 Then
                pgFil = CStr(W_DS.Tables("HAITA").Rows(0)("PG_ID")).Trim
                pgFilNm = FncGetPgNm(pgFil)
                ' When blocked, the method returns 1 and registers nothing.
                W_RTN = 1
                Exit Try
            End If
            ' checkOnly returns before any write, so the check can be repeated with no side
            ' effects.
            If checkOnly Then
                W_RTN = 0
                Exit Try
            End If

            ' この端末の行を起動中（HWND = 0）にする。無ければ追加
            Dim W_CNT As Integer = 0
            ' HWND 0 marks this terminal's program as started with no screen yet, until
            ' FK01_UpdateActivePG writes the real handle.
            Dim W_UPD As String = "UPDATE C14_ACTIVE_PG SET HWND = 0 WHERE KAISYA_CD = @p0 AND TANID = @p1 AND PG_ID = @p2"
            If gcnnMain.RunSql(W_UPD, New Object() {gstrKaiCd, gstrTanmatu, pgId}, W_CNT) < 0 Then
                errMsg = "起動PGテーブルの更新に失敗しました。"
                Exit Try
            End If
            ' No existing row for this terminal and program, so one is added.
            If W_CNT = 0 Then
                Dim W_INS As String = "INSERT INTO C14_ACTIVE_PG (KAISYA_CD, TANID, PG_ID, HWND) VALUES (@p0, @p1, @p2, 0)"
                If gcnnMain.RunSql(W_INS, New Object() {gstrKaiCd, gstrTanmatu, pgId}, W_CNT) < 0 Then
                    errMsg = "起動PGテーブルの更新に失敗しました。"
                    Exit Try
                End If
            End If
            W_RTN = 0
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        Return W_RTN
    End Function

    ''' <summary>プログラム名（プログラムマスタ）。無ければ ID をそのまま返す。</summary>
    Private Function FncGetPgNm(ByVal pgId As String) As String
        Dim W_DS As New System.Data.DataSet
        ' A read failure or missing row falls back to the id itself, so the blocking message
        ' always has a name to show.
        If gcnnMain.ExecuteAdapter("SELECT PG_NM FROM C12_PROGRAM WHERE KAISYA_CD = @p0 AND PG_ID = @p1", W_DS, "PG", New Object() {gstrKaiCd, pgId}) = Com01Def.Com01Err.Ok _
            AndAlso W_DS.Tables("PG").Rows.Count > 0 Then
            Return CStr(W_DS.Tables("PG").Rows(0)("PG_NM")).Trim
        End If
        Return pgId
    End Function

    ''' <summary>タイトルメニューを作る：第1階層 = C12_PROGRAM.MENU_NM、第2階層 = プログラム（Tag = プログラムID）。</summary>
    Public Sub FK01_SetTitleMenu(ByVal menu As MenuStrip)
        Dim W_DS As New DataSet()
        Dim W_TOP As ToolStripMenuItem = Nothing

        ' Only programs in use and with a menu name are listed. ORDER BY MENU_NM keeps each menu's
        ' programs together, which the grouping loop below relies on.
        If gcnnMain.ExecuteAdapter("SELECT PG_ID, PG_NM, MENU_NM FROM C12_PROGRAM " &
                                   "WHERE KAISYA_CD = @p0 AND SIYO_FL = 1 AND MENU_NM <> '' " &
                                   "ORDER BY MENU_NM, MENU_SEQ, PG_ID",
                                   W_DS, "MENU", New Object() {gstrKaiCd}) < 0 Then
            Throw New ApplicationException("メニューの読み込みに失敗しました。")
        End If

        For Each W_ROW As DataRow In W_DS.Tables("MENU").Rows
            Dim W_MENU_NM As String = CStr(W_ROW("MENU_NM")).Trim()
            ' A new top-level item starts whenever the trimmed menu name changes. Rows with menu
            ' names A, A, B give two top items, holding two entries and one.
            If W_TOP Is Nothing OrElse W_TOP.Text <> W_MENU_NM Then
                W_TOP = New ToolStripMenuItem(W_MENU_NM)
                menu.Items.Add(W_TOP)
            End If
            Dim W_ITEM As New ToolStripMenuItem(CStr(W_ROW("PG_NM")).Trim())
            ' Tag holds the trimmed program id, the form FK01_OpenPg takes.
            W_ITEM.Tag = CStr(W_ROW("PG_ID")).Trim()
            W_TOP.DropDownItems.Add(W_ITEM)
        Next
    End Sub

    ''' <summary>プログラムIDのプログラムを、ログイン情報（会社 入力者 端末 端末名）を引数にして起動する。</summary>
    Public Sub FK01_OpenPg(ByVal pgId As String)
        Dim W_DS As New DataSet()

        ' The program must also be in use (SIYO_FL = 1). Failures are thrown, not returned.
        Select Case gcnnMain.ExecuteAdapter("SELECT EXE_NM FROM C12_PROGRAM WHERE KAISYA_CD = @p0 AND PG_ID = @p1 AND SIYO_FL = 1",
                                            W_DS, "PG", New Object() {gstrKaiCd, pgId})
            Case Com01Def.Com01Err.Ok
            Case Com01Def.Com01Err.Inv
                Throw New ApplicationException("起動できないプログラムです。（プログラムID[" & pgId & "]）")
            Case Else
                Throw New ApplicationException("プログラムマスタの読み込みに失敗しました。")
        End Select

        ' EXE_NM is resolved against the program folder set by FK01_Init.
        Dim W_EXE As String = IO.Path.Combine(gstrExeDirNm, CStr(W_DS.Tables("PG").Rows(0)("EXE_NM")).Trim())
        If Not IO.File.Exists(W_EXE) Then
            Throw New IO.FileNotFoundException("プログラムがありません。（" & W_EXE & "）", W_EXE)
        End If
        ' The arguments follow the order FK01_Init reads: company, operator, terminal and terminal
        ' name, separated by single spaces.
        Dim W_ARGS As String = String.Join(" ", New String() {gstrKaiCd, gstrInpMan, gstrTanmatu, gstrTanmatuName})
        ' UseShellExecute False starts the file directly, with the program folder as working
        ' directory; this method does not wait for it.
        Process.Start(New ProcessStartInfo(W_EXE, W_ARGS) With {.UseShellExecute = False, .WorkingDirectory = gstrExeDirNm})
    End Sub

    ' ---------------------------------------------------------------- log / settings / printer
    ''' <summary>操作ログ（C15_OPE_LOG）に操作と内容を書く。ログの失敗では業務を止めない。</summary>
    Public Sub FK01_WriteOpeLog(ByVal action As String, ByVal detail As String)
        Try
            ' The log time comes from this PC's clock, not from the database server.
            gcnnMain.RunSql("INSERT INTO C15_OPE_LOG (KAISYA_CD, LOG_YMD, PG_ID, INPMAN, TANID, MNT_PC_NM, SOUSA, NAIYOU) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                            New Object() {gstrKaiCd, DateTime.Now, gstrPgID, gstrInpMan, gstrTanmatu, gstrTanmatuName, action, detail})
        Catch ex As Exception
            ' An exception is only traced, so a logging failure never reaches the caller.
            Trace.WriteLine("操作ログの書込みに失敗しました: " & ex.Message)
        End Try
    End Sub

    ''' <summary>運用情報（C13_UNYO_INFO）を1件読む。ログイン入力者の値を優先し、なければ共通（担当者 ''）の値。
    ''' 0 = あり、15 = なし（value = ""）、-255 = エラー。opt1～opt3 は予備（呼び出し側はすべて空）。</summary>
    Public Function FK01_GetUnyoInfoOne(ByVal moduleNm As String, ByVal keyCd As String, ByVal paraCd As String,
                                        ByRef value As String, ByRef errMsg As String,
                                        ByVal opt1 As String, ByVal opt2 As String, ByVal opt3 As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New DataSet()

        Try
            errMsg = ""
            ' value is cleared first, so it is "" on not-found and on error.
            value = ""
            ' ORDER BY TAN_CD DESC puts the operator's own row ahead of the shared row with TAN_CD
            ' '', so Rows(0) prefers it. With an operator row "x" and a shared row "y", the result
            ' is "x"; with only the shared row, it is "y".
            Select Case gcnnMain.ExecuteAdapter("SELECT TAN_CD, PARA_VALUE FROM C13_UNYO_INFO " &
                                                "WHERE KAISYA_CD = @p0 AND (TAN_CD = @p1 OR TAN_CD = '') AND " &
                                                "MODULE_NM = @p2 AND KEY_CD = @p3 AND PARA_CD = @p4 " &
                                                "ORDER BY TAN_CD DESC",
                                                W_DS, "UNYO", New Object() {gstrKaiCd, gstrInpMan, moduleNm, keyCd, paraCd})
                Case Com01Def.Com01Err.Ok
                    value = CStr(W_DS.Tables("UNYO").Rows(0)("PARA_VALUE"))
                    W_RTN = 0
                Case Com01Def.Com01Err.Inv
                    W_RTN = 15
                ' On a read error W_RTN keeps its initial -255.
                Case Else
                    errMsg = "運用情報の読み込みに失敗しました。（" & moduleNm & " " & paraCd & "）"
            End Select

        Catch ex As Exception
            errMsg = "運用情報の読み込みでエラーが発生しました。" & vbCrLf & ex.Message
            W_RTN = -255
        End Try

        Return W_RTN
    End Function

    ''' <summary>運用情報（C13_UNYO_INFO）を1件書く（なければ追加）。flag1 = True: ログイン入力者の値、False: 共通の値。
    ''' flag2 = True: ここでトランザクションを開始・確定する。0 = OK、-255 = エラー。opt1～opt4 は予備（呼び出し側はすべて空）。</summary>
    Public Function FK01_WriteUnyoInfo(ByVal moduleNm As String, ByVal keyCd As String, ByVal paraCd As String,
                                       ByVal value As String, ByRef errMsg As String,
                                       ByVal flag1 As Boolean, ByVal flag2 As Boolean,
                                       ByVal opt1 As String, ByVal opt2 As String, ByVal opt3 As String, ByVal opt4 As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_TRANS As Boolean = False
        Dim W_CNT As Integer = 0
        ' flag1 decides the TAN_CD written: the login operator, or '' for the shared value that
        ' FK01_GetUnyoInfoOne falls back to.
        Dim W_PRM As Object() = New Object() {gstrKaiCd, If(flag1, gstrInpMan, ""), moduleNm, keyCd, paraCd, value, DateTime.Now}

        Try
            errMsg = ""
            ' With flag2 False, the writes run in whatever transaction the caller has open and
            ' nothing is committed here.
            If flag2 Then
                If gcnnMain.BeginTrans() <> 0 Then
                    errMsg = "トランザクションを開始できませんでした。"
                    Exit Try
                End If
                W_TRANS = True
            End If

            If gcnnMain.RunSql("UPDATE C13_UNYO_INFO SET PARA_VALUE = @p5, MNT_YMD = @p6 " &
                               "WHERE KAISYA_CD = @p0 AND TAN_CD = @p1 AND MODULE_NM = @p2 AND KEY_CD = @p3 AND PARA_CD = @p4",
                               W_PRM, W_CNT) <> Com01Def.Com01Err.Ok Then
                errMsg = "運用情報の更新に失敗しました。（" & moduleNm & " " & paraCd & "）"
                Exit Try
            End If
            ' The update runs first; when no row matched, the same parameters are inserted.
            If W_CNT = 0 Then
                If gcnnMain.RunSql("INSERT INTO C13_UNYO_INFO (KAISYA_CD, TAN_CD, MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, MNT_YMD) " &
                                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", W_PRM) <> Com01Def.Com01Err.Ok Then
                    errMsg = "運用情報の登録に失敗しました。（" & moduleNm & " " & paraCd & "）"
                    Exit Try
                End If
            End If

            ' W_TRANS is cleared right after Commit so Finally does not roll back a committed
            ' transaction. Any Exit Try or exception before this point leaves it True, and Finally
            ' rolls back.
            If W_TRANS Then
                gcnnMain.Commit()
                W_TRANS = False
            End If
            W_RTN = 0

        Catch ex As Exception
            errMsg = "運用情報の書込みでエラーが発生しました。" & vbCrLf & ex.Message
            W_RTN = -255
        Finally
            If W_TRANS Then gcnnMain.RollBack()
        End Try

        Return W_RTN
    End Function

    ''' <summary>Makes a printer the Windows default printer.</summary>
    Public Sub FK01_SetDefaultPrinter(ByVal printerName As String)
        ' Mono には Windows の既定プリンタを変える API が無いので、このプログラムの印刷が使う
        ' プリンタとして覚える（FRM_COM01_Preview は名前の無いときこれを使う）。
        gstrNowPrinterNm = If(printerName, "").Trim
    End Sub

    ''' <summary>このプログラムの印刷が今使うプリンタ（FK01_SetDefaultPrinter が設定）。</summary>
    Public gstrNowPrinterNm As String = ""

End Module
