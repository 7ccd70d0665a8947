' FK01 — application-wide state (login, paths, operating options "gunyXXX") and common services (numbering,
' permissions, active-program registry, ini/log/printer helpers). Must be a Module directly in namespace
' MiteRio: "Imports MiteRio.FK01" (MDL_FK26_SEIQ.vb:2, FK23Uri.3.vb:4, FRM_DL18_001.2.vb:4) and many
' unqualified uses.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms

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
    ''' <summary>Decimals shown for quantities (must widen to Integer: FRM_FK26_SEIQ.vb:314, Strict On).</summary>
    Public gKetaSUR_SYOSU_DISP As Integer
    ''' <summary>Decimals shown for unit prices.</summary>
    Public gKetaTANKA_SYOSU_DISP As Integer
    ''' <summary>Decimals used when calculating unit prices (FK08.vb:2700).</summary>
    Public gKetaTANKA_SYOSU_CALC As Integer

    ' ---------------------------------------------------------------- operating options
    ''' <summary>Lowest slip date allowed, yyyyMMdd or "" (String: compared with "&gt;" in Strict On CLS_D11_Uri.5.vb:56).</summary>
    Public gunyINP_MIN_YMD As String = ""
    ''' <summary>Highest slip date allowed, yyyyMMdd or "".</summary>
    Public gunyINP_MAX_YMD As String = ""
    ''' <summary>Write DR11/DR12 history logs or not.</summary>
    Public gunyRIREKI_KBN As FKDef.genmRirekiKbn
    ''' <summary>First LINE_NO of the tax lines of a sales slip (numeric: Strict On FRM_FK26_SEIQ.vb:414).</summary>
    Public gunyTAX_LAST_LINE_NO As Integer
    ''' <summary>Item code of the consumption-tax item.</summary>
    Public gunyZEI_CD As String = ""
    ''' <summary>Red/black transfer option.</summary>
    Public gunyAKAKUROTENKI_KBN As FKDef.genmAkakuroTenkiKbn
    ''' <summary>0 = round the per-day price first (FK23Uri.7.vb:359).</summary>
    Public gunyHIWARI_TNK_HSU_HOU As Integer
    ''' <summary>WebReport licence option.</summary>
    Public gunyWEB_REPORT_OPTION As FKDef.genmWebReportOption
    ''' <summary>Default office for searches.</summary>
    Public gunyKNSK_INIT_JIGYOU As FKDef.genmKnskInitJigyou

    ' ---------------------------------------------------------------- result codes
    ''' <summary>Success (CLS_D11_Uri.16.vb:70).</summary>
    Public Const ERR_SUCCESS As Integer = 0
    ''' <summary>Success; must be 0 (FK23Uri.vb:191 tests "&lt;&gt; 0" on a function returning RTN_OK).</summary>
    Public Const RTN_OK As Integer = 0
    ''' <summary>Failure.</summary>
    Public Const RTN_NG As Integer = -255 ' GUESS (codebase failure convention -255)
    ''' <summary>Passed through by AutoKeizokuProc. AddToJyuCnterLst returns only 0/-100/-255 and its caller
    ''' tests RTN_NODATA (FK23Uri.3.vb:422); lock/insert results are tested "-150 OrElse RTN_NODATA" (:485).</summary>
    Public Const RTN_NODATA As Integer = -100
    ''' <summary>Cancelled on the progress form.</summary>
    Public Const RTN_CANCEL As Integer = 100 ' GUESS (cancel = 100 in ReadSyukkaData, FK23Uri.vb:206)
    ''' <summary>Success; compared with RTN_OK-returning code (FK23Uri.3.vb:419 vs FK23Uri.4.vb:166).</summary>
    Public Const C_ERR_NONE As Integer = 0

    ''' <summary>Closing-day set of a customer (FK23Uri.8.vb:108). Initialize must allocate new arrays
    ''' (indexes used: SIME_YMD/KAISYU_CD/KAISYU_NM 0..3, KET_* 0..1; FK23Uri.3.vb:119-143).</summary>
    Public Structure gtypSimeYmdChkArgs
        Public SIME_YMD() As String
        Public KAISYU_CD() As String
        Public KAISYU_NM() As String
        Public KET_MD() As String
        Public KET_KAISYU_CD() As String
        Public KET_KAISYU_NM() As String
        Public Sub Initialize()
            Throw New NotImplementedException()
        End Sub
    End Structure

    ' ---------------------------------------------------------------- start-up
    ''' <summary>起動時の初期化：コマンドラインのログイン情報、フォルダ・INI パス、gcnnMain の接続、運用設定の読込。0 = OK</summary>
    Public Function FK01_Init(ByVal pgId As String, ByVal args() As String, ByRef errMsg As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As DataSet
        Dim W_UNYO As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Try
            errMsg = ""

            '------------------------------------------------------------ ログイン情報（会社 入力者 端末 端末名）
            If args Is Nothing OrElse args.Length < 4 Then
                errMsg = "起動引数が不足しています。" & vbCrLf & "（会社コード 入力者 端末 端末名）"
                Exit Try
            End If
            gstrKaiCd = args(0).Trim()
            gstrInpMan = args(1).Trim()
            gstrTanmatu = args(2).Trim()
            gstrTanmatuName = args(3).Trim()
            gstrPgID = pgId

            '------------------------------------------------------------ フォルダと INI
            gstrExeDirNm = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            gstrXlsDirNm = IO.Path.Combine(gstrExeDirNm, "Xls")
            gstrMyTmpDirNm = IO.Path.Combine(gstrExeDirNm, "Tmp")
            gstrMyPgIniFullPath = IO.Path.Combine(gstrExeDirNm, pgId & ".ini")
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
            If gcnnMain.ExecuteAdapter("SELECT UNYO_CD, UNYO_VALUE FROM C11_UNYO WHERE KAISYA_CD = @p0",
                                       W_DS, "UNYO", New Object() {gstrKaiCd}) < 0 Then
                errMsg = "運用設定の読み込みに失敗しました。"
                Exit Try
            End If
            For Each W_ROW As DataRow In W_DS.Tables("UNYO").Rows
                W_UNYO(CStr(W_ROW("UNYO_CD")).Trim()) = CStr(W_ROW("UNYO_VALUE")).Trim()
            Next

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
        If PI_Unyo.TryGetValue(PI_Cd, W_VAL) Then Return W_VAL
        Return ""
    End Function

    ''' <summary>運用設定の数値（未登録・空は 0、数値でなければ例外）</summary>
    Private Function UnyoInt(ByVal PI_Unyo As Dictionary(Of String, String), ByVal PI_Cd As String) As Integer
        Dim W_VAL As String = UnyoStr(PI_Unyo, PI_Cd)
        If W_VAL = "" Then Return 0
        Dim W_INT As Integer
        If Not Integer.TryParse(W_VAL, W_INT) Then
            Throw New FormatException("運用設定 " & PI_Cd & " の値が数値ではありません（" & W_VAL & "）。")
        End If
        Return W_INT
    End Function

    ' ---------------------------------------------------------------- numbering
    ''' <summary>Allocates DATA_NO/DEN_NO for slip class denBnrCd on denYmd; returns the numbering method and
    ''' the DATA_NO range. 0 = OK. ByRef types must match typSaiban (Strict On CLS_D11_Uri.5.vb:71).</summary>
    Public Function FK01_GetSaiban(ByVal isUpdate As Boolean, ByVal denBnrCd As String, ByVal denYmd As String,
                                   ByRef saibanHou As FKDef.genmSaibanHou, ByRef dataNo As Integer, ByRef denNo As Integer,
                                   ByRef errMsg As String, Optional ByRef minNo As Integer = 0, Optional ByRef maxNo As Integer = 0) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Allocates a parent number (shipment number, class "B"); 0 = OK (CLS_D11_Uri.4.vb:318).</summary>
    Public Function FK01_GetSaiban_Oya(ByVal isUpdate As Boolean, ByVal denBnrCd As String, ByVal denYmd As String,
                                       ByRef dataNo As Integer, ByRef errMsg As String,
                                       ByVal minNo As Integer, ByVal maxNo As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Recalculates the current warehouse of single items (M57_TANPIN), for one item or for all
    ''' items of a sales slip (CLS_D11_Uri.4.vb:411, .7.vb:505). 0 = OK.</summary>
    Public Function FK01_Update_M57_TANPIN_SoukoNow(ByVal hinCd As String, ByVal kikaku As String, ByRef errMsg As String,
                                                    ByVal denBnrNm As String, ByVal dataNo As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Collection due date = closing month + addMonth, given day; 0 (C_RTN_NORMAL) = OK (CLS_D11_Uri.8.vb:391).</summary>
    Public Function FK01_CalcYoteiYmd(ByVal simeYmd As String, ByVal addMonth As Integer, ByVal day As Integer, ByRef yoteiYmd As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Fiscal settlement date of a slip date; C_ERR_NONE = OK (Integer: Strict On FK23Uri.4.vb:53).</summary>
    Public Function FK01_CalcKessanYmd(ByVal ymd As String, ByRef setlYmd As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Monthly closing date of a slip date (result ignored by callers, FK23Uri.4.vb:62).</summary>
    Public Function FK01_CalcMonSimYmd(ByVal ymd As String, ByRef monSimYmd As String) As Integer
        Throw New NotImplementedException()
    End Function

    ' ---------------------------------------------------------------- programs / permissions
    ''' <summary>プログラムマスタ（C12_PROGRAM）でプログラムが使用可能か確認し、m_PgTableInfo に設定する。
    ''' 0 = 使用可、15 = 未登録、-255 = 使用不可・エラー（errMsg に理由）</summary>
    Public Function GetC12Program(ByVal pgId As String, ByRef errMsg As String) As Integer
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
        Dim W_PRM As Object() = New Object() {gstrKaiCd, gstrTanmatu, pgId, hWnd.ToInt64(), gstrInpMan, DateTime.Now}

        Try
            errMsg = ""
            If gcnnMain.RunSql("UPDATE C14_ACTIVE_PG SET HWND = @p3, INPMAN = @p4, MNT_YMD = @p5 " &
                               "WHERE KAISYA_CD = @p0 AND TANID = @p1 AND PG_ID = @p2", W_PRM, W_CNT) <> Com01Def.Com01Err.Ok Then
                errMsg = "起動プログラムの更新に失敗しました。"
                Exit Try
            End If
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
            Dim W_FRM As Form = TryCast(Control.FromHandle(hWnd), Form)
            If W_FRM Is Nothing Then
                errMsg = "画面が見つかりません。"
                Exit Try
            End If
            If W_FRM.WindowState = FormWindowState.Minimized Then W_FRM.WindowState = FormWindowState.Normal
            W_FRM.BringToFront()
            W_FRM.Activate()
        Catch ex As Exception
            errMsg = ex.Message
        End Try
    End Sub

    ''' <summary>Permission level of a user for a program; 0 = OK (Strict On FRM_FK26_SEIQ.vb:829).</summary>
    Public Function FK01_GetKengen(ByVal pgId As String, ByVal inpMan As String, ByRef kengen As Integer, ByRef errMsg As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New System.Data.DataSet
        kengen = C_KENGEN_NASI
        errMsg = ""
        Try
            ' 利用者別の権限（C17_USER_KENGEN）を読む
            Dim W_SQL As String = "SELECT KENGEN FROM C17_USER_KENGEN WHERE KAISYA_CD = @p0 AND INPMAN = @p1 AND PG_ID = @p2"
            Dim W_ERR As Com01Def.Com01Err = gcnnMain.ExecuteAdapter(W_SQL, W_DS, "KENGEN", New Object() {gstrKaiCd, inpMan, pgId})
            If W_ERR = Com01Def.Com01Err.Inv OrElse (W_ERR = Com01Def.Com01Err.Ok AndAlso W_DS.Tables("KENGEN").Rows.Count = 0) Then
                errMsg = "プログラム『" & pgId & "』の使用権限が登録されていません。"
                W_RTN = 15
                Exit Try
            End If
            If W_ERR <> Com01Def.Com01Err.Ok Then
                errMsg = "権限テーブルの読み込みに失敗しました。"
                Exit Try
            End If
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

    ''' <summary>Permission allows editing (FRM_FK26_SEIQ.vb:840).</summary>
    Public Function FK01_Kengen_CanEdit(ByVal kengen As Integer) As Boolean
        Return kengen = C_KENGEN_EDIT
    End Function

    ''' <summary>Permission allows inquiry (FRM_FK26_SEIQ.vb:840).</summary>
    Public Function FK01_Kengen_CanSyokai(ByVal kengen As Integer) As Boolean
        ' 修正できる者は照会もできる
        Return kengen = C_KENGEN_SYOKAI OrElse kengen = C_KENGEN_EDIT
    End Function

    ''' <summary>Is the program already shown on this terminal? 15 = yes, &lt; 0 = error, else 0 (FRM_FK26_SEIQ.vb:857).</summary>
    Public Function FK01_FncCheckHyojiPG(ByVal pgId As String, ByRef hWnd As IntPtr, ByRef errMsg As String) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New System.Data.DataSet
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
            hWnd = New IntPtr(Convert.ToInt64(W_DS.Tables("ACTIVE").Rows(0)("HWND")))
            W_RTN = 15
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        Return W_RTN
    End Function

    ''' <summary>Registers a program start; &gt; 0 = blocked by another terminal (pgFilNm = that program),
    ''' &lt; 0 = error, 0 = OK (FRM_FK26_SEIQ.vb:876).</summary>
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
            If W_ERR < 0 Then
                errMsg = "起動PGテーブルの読み込みに失敗しました。"
                Exit Try
            End If
            If W_ERR = Com01Def.Com01Err.Ok AndAlso W_DS.Tables("HAITA").Rows.Count > 0 Then
                pgFil = CStr(W_DS.Tables("HAITA").Rows(0)("PG_ID")).Trim
                pgFilNm = FncGetPgNm(pgFil)
                W_RTN = 1
                Exit Try
            End If
            If checkOnly Then
                W_RTN = 0
                Exit Try
            End If

            ' この端末の行を起動中（HWND = 0）にする。無ければ追加
            Dim W_CNT As Integer = 0
            Dim W_UPD As String = "UPDATE C14_ACTIVE_PG SET HWND = 0 WHERE KAISYA_CD = @p0 AND TANID = @p1 AND PG_ID = @p2"
            If gcnnMain.RunSql(W_UPD, New Object() {gstrKaiCd, gstrTanmatu, pgId}, W_CNT) < 0 Then
                errMsg = "起動PGテーブルの更新に失敗しました。"
                Exit Try
            End If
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

        If gcnnMain.ExecuteAdapter("SELECT PG_ID, PG_NM, MENU_NM FROM C12_PROGRAM " &
                                   "WHERE KAISYA_CD = @p0 AND SIYO_FL = 1 AND MENU_NM <> '' " &
                                   "ORDER BY MENU_NM, MENU_SEQ, PG_ID",
                                   W_DS, "MENU", New Object() {gstrKaiCd}) < 0 Then
            Throw New ApplicationException("メニューの読み込みに失敗しました。")
        End If

        For Each W_ROW As DataRow In W_DS.Tables("MENU").Rows
            Dim W_MENU_NM As String = CStr(W_ROW("MENU_NM")).Trim()
            If W_TOP Is Nothing OrElse W_TOP.Text <> W_MENU_NM Then
                W_TOP = New ToolStripMenuItem(W_MENU_NM)
                menu.Items.Add(W_TOP)
            End If
            Dim W_ITEM As New ToolStripMenuItem(CStr(W_ROW("PG_NM")).Trim())
            W_ITEM.Tag = CStr(W_ROW("PG_ID")).Trim()
            W_TOP.DropDownItems.Add(W_ITEM)
        Next
    End Sub

    ''' <summary>プログラムIDのプログラムを、ログイン情報（会社 入力者 端末 端末名）を引数にして起動する。</summary>
    Public Sub FK01_OpenPg(ByVal pgId As String)
        Dim W_DS As New DataSet()

        Select Case gcnnMain.ExecuteAdapter("SELECT EXE_NM FROM C12_PROGRAM WHERE KAISYA_CD = @p0 AND PG_ID = @p1 AND SIYO_FL = 1",
                                            W_DS, "PG", New Object() {gstrKaiCd, pgId})
            Case Com01Def.Com01Err.Ok
            Case Com01Def.Com01Err.Inv
                Throw New ApplicationException("起動できないプログラムです。（プログラムID[" & pgId & "]）")
            Case Else
                Throw New ApplicationException("プログラムマスタの読み込みに失敗しました。")
        End Select

        Dim W_EXE As String = IO.Path.Combine(gstrExeDirNm, CStr(W_DS.Tables("PG").Rows(0)("EXE_NM")).Trim())
        If Not IO.File.Exists(W_EXE) Then
            Throw New IO.FileNotFoundException("プログラムがありません。（" & W_EXE & "）", W_EXE)
        End If
        Dim W_ARGS As String = String.Join(" ", New String() {gstrKaiCd, gstrInpMan, gstrTanmatu, gstrTanmatuName})
        Process.Start(New ProcessStartInfo(W_EXE, W_ARGS) With {.UseShellExecute = False, .WorkingDirectory = gstrExeDirNm})
    End Sub

    ' ---------------------------------------------------------------- log / settings / printer
    ''' <summary>操作ログ（C15_OPE_LOG）に操作と内容を書く。ログの失敗では業務を止めない。</summary>
    Public Sub FK01_WriteOpeLog(ByVal action As String, ByVal detail As String)
        Try
            gcnnMain.RunSql("INSERT INTO C15_OPE_LOG (KAISYA_CD, LOG_YMD, PG_ID, INPMAN, TANID, MNT_PC_NM, SOUSA, NAIYOU) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                            New Object() {gstrKaiCd, DateTime.Now, gstrPgID, gstrInpMan, gstrTanmatu, gstrTanmatuName, action, detail})
        Catch ex As Exception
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
            value = ""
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
        Dim W_PRM As Object() = New Object() {gstrKaiCd, If(flag1, gstrInpMan, ""), moduleNm, keyCd, paraCd, value, DateTime.Now}

        Try
            errMsg = ""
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
            If W_CNT = 0 Then
                If gcnnMain.RunSql("INSERT INTO C13_UNYO_INFO (KAISYA_CD, TAN_CD, MODULE_NM, KEY_CD, PARA_CD, PARA_VALUE, MNT_YMD) " &
                                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", W_PRM) <> Com01Def.Com01Err.Ok Then
                    errMsg = "運用情報の登録に失敗しました。（" & moduleNm & " " & paraCd & "）"
                    Exit Try
                End If
            End If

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

    ''' <summary>Makes a printer the Windows default printer (FRM_DL18_001.3.vb:275).</summary>
    Public Sub FK01_SetDefaultPrinter(ByVal printerName As String)
        ' Mono には Windows の既定プリンタを変える API が無いので、このプログラムの印刷が使う
        ' プリンタとして覚える（FRM_COM01_Preview は名前の無いときこれを使う）。
        gstrNowPrinterNm = If(printerName, "").Trim
    End Sub

    ''' <summary>このプログラムの印刷が今使うプリンタ（FK01_SetDefaultPrinter が設定）。</summary>
    Public gstrNowPrinterNm As String = ""

End Module
