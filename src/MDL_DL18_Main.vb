'=========================================================================================
' MDL_DL18_Main : 請求書発行（DL18）の起動と共通変数
'=========================================================================================
Option Strict On
Option Explicit On

Imports System

Friend Module MDL_DL18_Main

    ''' <summary>Program-table entry of the running program (PG_ID, PG_NM).</summary>
    Public Structure typPgTableInfo
        Public PG_ID As String
        Public PG_NM As String
    End Structure

    ''' <summary>DL18 search and print conditions (single instance; ReadUnyo_Kyoyu writes into it).</summary>
    Public m_Joken As MDL_DL18_001.Joken
    ''' <summary>Progress form while a long job runs; Nothing when idle.</summary>
    Public m_frmSyori As FRM_COM09_001
    ''' <summary>Ini keys of the 正/控 print check boxes (index 0/1).</summary>
    Public m_iniKeyInsatuOn() As String = {"InsatuOn_Sei", "InsatuOn_Hikae"}
    ''' <summary>Ini keys of the last printer per slot 正/控.</summary>
    Public m_iniKeyPrinterNm() As String = {"PrinterNm_Sei", "PrinterNm_Hikae"}
    ''' <summary>Program-table entry of DL18.</summary>
    Public m_PgTableInfo As typPgTableInfo

    '=========================================================================================
    ' 機能　　：起動（コマンドライン：会社コード 入力者 端末 端末名 [モード...]）
    '=========================================================================================
    Public Sub Main(ByVal args() As String)
        Dim W_ERR_MSG As String = ""
        Try
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            If FK01_Init("DL18", args, W_ERR_MSG) <> 0 Then Exit Try

            Application.Run(New FRM_DL18_001())

        Catch ex As Exception
            W_ERR_MSG = ex.Message & vbNewLine & vbNewLine & ex.StackTrace
        Finally
            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, "請求書発行", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

End Module
