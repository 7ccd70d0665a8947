' Ctl_GcCdBox — 業務共通の InputMan コードボックス。入力されたコードを対象マスタ (orgTargetMaster) で引き、
' 名称をラベル (orgLabelNm1 / orgLabelNm2 / orgLabelRm) に表示する。
' 得意先 (Toksk) と請求先 (Seqsk) は M32_TOKSK を引く。請求先は自分自身が請求先の得意先 (SEQSK_CD = TOKSK_CD)。
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms

Public Class Ctl_GcCdBox
    Inherits GrapeCity.Win.Editors.GcTextBox

    ''' <summary>コードを引くマスタ</summary>
    Public Enum CdBoxMstType
        ''' <summary>
        ''' Both values query M32_TOKSK; Seqsk only adds the SEQSK_CD = TOKSK_CD condition in
        ''' ReadMaster.
        ''' </summary>
        Toksk = 0   '得意先
        Seqsk = 1   '請求先
    End Enum

    Public Sub New(ByVal container As IContainer)
        MyBase.New()
        ' Adding the box to the designer's container lets that container dispose it together with
        ' the form.
        If container IsNot Nothing Then container.Add(Me)
        CtlDef.SetFocusBackColor(Me)
    End Sub

    ''' <summary>連動する現場コードボックス（DL18 では Nothing）</summary>
    Public Property orgGenbaCdText As Ctl_GcCdBox
    ''' <summary>連動する得意先コードボックス（DL18 では Nothing）</summary>
    Public Property orgTokskCdText As Ctl_GcCdBox
    ''' <summary>連動する品目分類コードボックス 1～3（DL18 では Nothing）</summary>
    Public Property orgHinBnrCd1Text As Ctl_GcCdBox
    Public Property orgHinBnrCd2Text As Ctl_GcCdBox
    Public Property orgHinBnrCd3Text As Ctl_GcCdBox
    ''' <summary>マスタにないコードのとき入力を消す</summary>
    Public Property orgInvalidCdClear As Boolean
    ''' <summary>名称 1・名称 2・略称を表示するラベル</summary>
    Public Property orgLabelNm1 As Label
    Public Property orgLabelNm2 As Label
    Public Property orgLabelRm As Label
    ''' <summary>品目の絞り込み（-1 = 絞り込まない、品目マスタ用）</summary>
    Public Property orgNeedHinKouseihinFl As Short = -1
    Public Property orgNeedHinSyokeihiFl As Short = -1
    Public Property orgNeedTanpinFl As Short = -1
    ''' <summary>キー操作で参照画面を開く</summary>
    Public Property orgNeedKeyDownSansyo As Boolean
    ''' <summary>フォーカスを離れるとき (Validating) にコードを確かめる</summary>
    Public Property orgNeedValidCheck As Boolean
    Public Property orgNeedZaikoYou As Boolean
    ''' <summary>使用区分の絞り込み（SiyoOn = 使用中のみ）</summary>
    Public Property orgSiyoFlg As FK02.FK02Siyokbn
    ''' <summary>コードを引くマスタ</summary>
    Public Property orgTargetMaster As CdBoxMstType

    '******************************************************************
    '機能：入力中のコードを対象マスタで引き、名称をラベルに表示する。
    '      空なら名称を消す。マスタにないときは名称を消し、orgInvalidCdClear なら入力も消す。
    '      読込みエラーはメッセージで知らせる。
    '******************************************************************
    Public Sub CdCheck()
        ' Only leading and trailing spaces are removed for the lookup; the box's own Text is left
        ' as typed.
        Dim W_Cd As String = Me.Text.Trim()
        Dim W_Dr As DataRow = Nothing
        Dim W_ErrMsg As String = ""
        Dim W_Rtn As Integer

        Try
            ' Empty input clears the labels and returns without a query. Finally still runs, but
            ' W_ErrMsg is empty, so no message appears.
            If W_Cd = "" Then
                Call SetNames(Nothing)
                Exit Sub
            End If

            W_Rtn = ReadMaster(W_Cd, W_Dr, W_ErrMsg)
            If W_Rtn = 0 Then
                Call SetNames(W_Dr)
            Else
                Call SetNames(Nothing)
                ' Only the not-found result (15) can clear the input. On a read error (-255) the
                ' typed code stays, and the message set by ReadMaster is shown from Finally.
                If W_Rtn = 15 AndAlso orgInvalidCdClear Then
                    Me.Text = ""
                End If
            End If

        Catch ex As Exception
            ' Frame 0 is this method, so the class and method name are appended after the
            ' exception text.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            W_ErrMsg = ex.Message & vbCrLf & vbCrLf & st.GetMethod.ReflectedType.ToString & vbCrLf & st.GetMethod.Name
        Finally
            If W_ErrMsg <> "" Then
                MessageBox.Show(W_ErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    '******************************************************************
    '機能：対象マスタから PI_Cd の行（NM1, NM2, RM）を読む
    '戻値：0=あり, 15=なし, -255=異常（PO_ErrMsg にメッセージ）
    '******************************************************************
    Private Function ReadMaster(ByVal PI_Cd As String, ByRef PO_Dr As DataRow, ByRef PO_ErrMsg As String) As Integer
        Dim W_Sql As New System.Text.StringBuilder
        Dim W_Ds As New DataSet
        Dim W_Prms As New System.Collections.Generic.List(Of Object)
        Dim W_Rtn As Com01Def.Com01Err

        ' The outputs are reset first, so every path that does not set them leaves Nothing and an
        ' empty message.
        PO_Dr = Nothing
        PO_ErrMsg = ""

        W_Sql.AppendLine("SELECT ")
        ' ISNULL keeps the name columns from being DBNull, which lets SetNames convert them with
        ' CStr.
        W_Sql.AppendLine(" ISNULL(TOKSK_NM1, '') AS NM1, ")
        W_Sql.AppendLine(" ISNULL(TOKSK_NM2, '') AS NM2, ")
        W_Sql.AppendLine(" ISNULL(TOKSK_RM, '') AS RM ")
        W_Sql.AppendLine("FROM M32_TOKSK ")
        W_Sql.AppendLine("WHERE KAISYA_CD = @p0 AND TOKSK_CD = @p1 ")
        ' The parameters are positional. The list order must match @p0, @p1 and, when it is added,
        ' @p2; for example, Seqsk with SiyoOn sends company, code and usage value.
        W_Prms.Add(FK01.gstrKaiCd)
        W_Prms.Add(PI_Cd)
        If orgTargetMaster = CdBoxMstType.Seqsk Then
            '請求先は自分自身が請求先の得意先
            W_Sql.AppendLine(" AND SEQSK_CD = TOKSK_CD ")
        End If
        ' Any orgSiyoFlg other than SiyoOn applies no usage filter.
        If orgSiyoFlg = FK02.FK02Siyokbn.SiyoOn Then
            W_Sql.AppendLine(" AND SIYO_KBN = @p2 ")
            W_Prms.Add(CInt(FKDef.genmSiyoKbn.SiyoOn))
        End If

        W_Rtn = FK01.gcnnMain.ExecuteAdapter(W_Sql.ToString(), W_Ds, "M32_TOKSK", W_Prms.ToArray())
        Select Case W_Rtn
            Case Com01Def.Com01Err.Ok
                ' An Ok result with no rows and an Inv result are both reported as not found (15).
                If W_Ds.Tables("M32_TOKSK").Rows.Count = 0 Then Return 15
                PO_Dr = W_Ds.Tables("M32_TOKSK").Rows(0)
                Return 0
            Case Com01Def.Com01Err.Inv
                Return 15
            Case Else
                ' The numeric Com01Err value is appended to the message, so the exact failure can
                ' be told apart.
                PO_ErrMsg = "得意先マスタの読込みに失敗しました。(" & CStr(CInt(W_Rtn)) & ")"
                Return -255
        End Select
    End Function

    ' 名称ラベルに行の値を表示する（Nothing なら消す）
    Private Sub SetNames(ByVal PI_Dr As DataRow)
        ' Each label is optional; a label that is not set is skipped.
        If orgLabelNm1 IsNot Nothing Then orgLabelNm1.Text = If(PI_Dr Is Nothing, "", CStr(PI_Dr("NM1")).Trim())
        If orgLabelNm2 IsNot Nothing Then orgLabelNm2.Text = If(PI_Dr Is Nothing, "", CStr(PI_Dr("NM2")).Trim())
        If orgLabelRm IsNot Nothing Then orgLabelRm.Text = If(PI_Dr Is Nothing, "", CStr(PI_Dr("RM")).Trim())
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)
        ' CdCheck runs before the base call, so the labels are already updated when the form's
        ' Validating handlers run. e.Cancel is not touched, so focus leaves even when the code was
        ' not found.
        If orgNeedValidCheck Then Call CdCheck()
        MyBase.OnValidating(e)
    End Sub

End Class
