' FK04 — combo-box fillers. Module: called unqualified.
Option Strict On
Option Explicit On

Imports System
Imports GrapeCity.Win.Editors

''' <summary>
''' Fills an item combo from the site-office master (M20_JIGYOUSYO) rows for the current company
''' gstrKaiCd, and later selects an item in a combo by its Tag. Each item's Tag is the trimmed
''' site-office code that FK04_GetComboSelectIndex compares against.
''' </summary>
Public Module FK04

    ''' <summary>事業所コンボ（M20_JIGYOUSYO）を作る。項目の Tag = 事業所コード、表示 = コード＋略称。
    ''' blankRow = True のとき先頭に空白項目（Tag ""：全事業所）を置く。先頭項目を選択する。
    ''' 0 = OK、15 = 事業所なし、-255 = エラー</summary>
    Public Function FK04_SetCombo_Jigyou(ByVal blankRow As Boolean, ByRef errMsg As String, ByVal cbo As Ctl_GcColorCombo) As Integer
        Dim W_RTN As Integer = -255
        Dim W_DS As New DataSet()
        Dim W_ERR As Com01Def.Com01Err

        Try
            errMsg = ""
            W_ERR = gcnnMain.ExecuteAdapter("SELECT JIGYOU_CD, JIGYOU_RM FROM M20_JIGYOUSYO WHERE KAISYA_CD = @p0 ORDER BY JIGYOU_CD",
                                            W_DS, "JIGYOU", New Object() {gstrKaiCd})
            ' Only a negative code counts as a read failure. In that case the combo is not touched
            ' and the result stays -255.
            If W_ERR < 0 Then
                errMsg = "事業所マスタの読み込みに失敗しました。"
                Exit Try
            End If

            ' The combo is cleared first, so calling this again replaces the items instead of
            ' adding them a second time.
            cbo.Items.Clear()
            If blankRow Then
                Dim W_BLANK As New ListItem("")
                W_BLANK.Tag = ""
                cbo.Items.Add(W_BLANK)
            End If
            For Each W_ROW As DataRow In W_DS.Tables("JIGYOU").Rows
                Dim W_CD As String = CStr(W_ROW("JIGYOU_CD")).Trim()
                Dim W_ITEM As New ListItem(W_CD & " " & CStr(W_ROW("JIGYOU_RM")).Trim())
                ' For example, JIGYOU_CD "01 " and JIGYOU_RM "Main " give the text "01 Main" and
                ' the Tag "01".
                W_ITEM.Tag = W_CD
                cbo.Items.Add(W_ITEM)
            Next
            If cbo.Items.Count > 0 Then cbo.SelectedIndex = 0

            ' Inv still fills the combo with whatever rows came back, then returns 15 so callers
            ' can tell an empty master from success.
            W_RTN = If(W_ERR = Com01Def.Com01Err.Inv, 15, 0)

        Catch ex As Exception
            errMsg = "事業所コンボの設定でエラーが発生しました。" & vbCrLf & ex.Message
            W_RTN = -255
        End Try

        Return W_RTN
    End Function

    ''' <summary>Tag がコード code の項目を選択し、その位置を返す（見つからなければ選択を変えず -1）。</summary>
    Public Function FK04_GetComboSelectIndex(ByVal cbo As Object, ByVal code As String) As Integer
        Dim W_CBO As GcComboBox = DirectCast(cbo, GcComboBox)
        For W_IDX As Integer = 0 To W_CBO.Items.Count - 1
            ' Both sides are trimmed, so the code " 01" finds the item tagged "01". An empty code
            ' finds the blank row when blankRow added one.
            If CStr(W_CBO.Items(W_IDX).Tag).Trim() = code.Trim() Then
                W_CBO.SelectedIndex = W_IDX
                Return W_IDX
            End If
        Next
        Return -1
    End Function

End Module
