' Declares the designer half of a partial form class derived from FRM_COM01_001. It holds the
' form's controls: panels, buttons, a spread grid, date and code boxes, radio buttons, check
' boxes, a combo box, a folder dialog and a report component. It also holds constants for
' worksheet names and page sizes, and fields that keep per-form state. Because the controls are
' declared WithEvents, handlers in the other half of the class can attach to them with Handles
' clauses.
Imports MiteRio.ClsComFkHB
Imports MiteRio.ComFunc
Imports MiteRio.CommonConst
Imports FarPoint.Win.Spread.CellType
Imports FarPoint.Win.Spread.Model
Imports GrapeCity.Win.Editors
Imports System.Security.Cryptography
Imports GrapeCity.Win.Editors.Fields.Behaviors

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FRM_DL18_001
    Inherits FRM_COM01_001

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents btnSyosai As Button
    Friend WithEvents btnSearch As Button
    Friend WithEvents XlsxReport1 As AdvanceSoftware.VBReport.CellReport
    Friend WithEvents GcShortcut1 As GrapeCity.Win.Editors.GcShortcut
    Friend WithEvents Panel2 As Panel
    Friend WithEvents btnAllChoose As Button
    Friend WithEvents btnAllCancel As Button
    Friend WithEvents spdBody As FarPoint.Win.Spread.FpSpread
    ''' <summary>
    ''' The grid's sheet view is its own field, so code can reach that sheet's model directly
    ''' instead of going through spdBody's sheet collection.
    ''' </summary>
    Friend WithEvents spdBody_Sheet1 As FarPoint.Win.Spread.SheetView
    Friend WithEvents chkPreview As Ctl_ColorCheck
    Friend WithEvents chkOnlyPreSimeToksk As Ctl_ColorCheck

    Friend WithEvents lblBillHakkoDate As Label
    Friend WithEvents lblSimeDate As Label
    Friend WithEvents txtHakkoYmd As Ctl_GcColorDate
    Friend WithEvents txtSimeDate As Ctl_GcColorDate
    Friend WithEvents pnlHakkoKbn As Panel
    Friend WithEvents rdoHakkoAll As Ctl_ColorRadio
    Friend WithEvents rdoHakkoYet As Ctl_ColorRadio
    Friend WithEvents rdoHakkoAlready As Ctl_ColorRadio
    Friend WithEvents lblHakkoKbn As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents lblSeqskRmTo As Label
    Friend WithEvents lblSeqskRmFr As Label
    ''' <summary>
    ''' From/To code boxes come as a pair, each with a matching name label, lblSeqskRmFr and
    ''' lblSeqskRmTo.
    ''' </summary>
    Friend WithEvents txtSeqskCdTo As Ctl_GcCdBox
    Friend WithEvents txtSeqskCdFr As Ctl_GcCdBox
    Friend WithEvents lblToksk As Label
    Friend WithEvents lblJigyo As Label
    Friend WithEvents cboJigyou As Ctl_GcColorCombo
    Friend WithEvents chkSortKana As Ctl_ColorCheck
    Friend WithEvents chkInsatuOn_Sei As Ctl_ColorCheck
    Friend WithEvents chkInsatuOn_Hikae As Ctl_ColorCheck
    Friend WithEvents Label3 As Label
    Friend WithEvents fbd As FolderBrowserDialog
    Friend WithEvents chkWRRenkei As Ctl_ColorCheck

    ''' <summary>
    ''' Most of these names come in pairs: a base name and the same name with the _控 suffix.
    ''' </summary>
    Const C_XLS_SHEET_NM_SEI_2 As String = "請求書2"
    Const C_XLS_SHEET_NM_HIKAE As String = "請求書_控"
    Const C_XLS_SHEET_NM_HIKAE_2 As String = "請求書2_控"
    Const C_XLS_SHEET_NM_GOKEI_SEI As String = "合計請求書"
    Const C_XLS_SHEET_NM_GOKEI_HIKAE As String = "合計請求書_控"

    '### 2019.11.19 ADD START 空請求対応
    Const C_DSN_PAGEROW As Integer = 47
    ''' <summary>
    ''' The _2 constants below repeat this pair with different values, 45 and 34 instead of 47 and
    ''' 26.
    ''' </summary>
    Const C_DSN_MEISAI_CNT As Integer = 26

    Const C_DSN_PAGEROW_2 As Integer = 45
    Const C_DSN_MEISAI_CNT_2 As Integer = 34

    '2020/04/21　日付印字
    '請求書と控えでXlsxPageRowCurの設定に不具合があり修正
    Const C_DSN_PAGEROW_GOKEI_SEIQ As Integer = 63
    ''' <summary>
    ''' The GOKEI variant has its own value, 2, against 1 for the default case.
    ''' </summary>
    Const C_GYOSU As Integer = 1
    Const C_GYOSU_GOKEI_SEQ As Integer = 2


    ''' <summary>
    ''' This is a bare folder name with no path separators.
    ''' </summary>
    Const C_WR_FOLDERNAME_TEMP As String = "WRUploadTemp"

    '処理モード
    Dim m_mode As MyMode
    '画面.出力指定中ドキュメント名
    Dim m_nowDocNm As String
    'デザイン設定.明細欄最大明細数
    Dim m_design_meisaiCnt As Integer
    '選択中の請求先
    Dim m_drSeqsk As DataRow
    '選択中の請求履歴情報
    Dim m_SeiqNow As typSeiqInfo

    '印刷対象チェックボックス群

    'メイン時から受け継ぐもの
    Public m_ExcelTemplateNm As String

    '###2020.02.18 ADD START IMPORTWR NOKANRI
    '皇居取引先コード
    '皇居取引先名1
    '皇居取引先名2
    '###2020.02.18 ADD END IMPORTWR NOKANRI

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose call, when disposing is True; on the
        ' finalizer path only the base class runs. The Nothing check covers a form whose designer
        ' created no components.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form is disposed last, after this form's own components are released.
        MyBase.Dispose(disposing)
    End Sub
End Class
