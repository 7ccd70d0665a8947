' Ctl_GcColorDate — 業務共通の InputMan 日付ボックス。Text は "yyyyMMdd" や INI の値で設定され、
' .Replace("/", "") で読まれる（日付の書式は GcDate が持つ）。
' 入力を確定するとき (Validating) に orgMinValue～orgMaxValue の範囲外なら orgInvalidValueAction に従う
' （Revert = フォーカスを受けたときの値に戻す）。フォーカスのある間は背景を CtlDef.focusBackColor にする。
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Globalization

Public Class Ctl_GcColorDate
    Inherits GrapeCity.Win.Editors.GcDate

    'フォーカスを受けたときの値
    Private m_datOld As Nullable(Of DateTime)

    Public Sub New(ByVal container As IContainer)
        MyBase.New()
        If container IsNot Nothing Then container.Add(Me)
        CtlDef.SetFocusBackColor(Me)
    End Sub

    ''' <summary>範囲外の値を確定しようとしたときの処理</summary>
    Public Property orgInvalidValueAction As GrapeCity.Win.Editors.ValueProcessOption = GrapeCity.Win.Editors.ValueProcessOption.Revert
    ''' <summary>上限（"yyyy/MM/dd"）</summary>
    Public Property orgMaxValue As String = "9999/12/31"
    ''' <summary>下限（"yyyy/MM/dd"）</summary>
    Public Property orgMinValue As String = "0001/01/01"

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        ' The value is recorded on every Enter, so Revert goes back to the value held when the
        ' user last entered the box, which may be Nothing.
        m_datOld = Me.Value
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)
        ' An empty value is never checked against the range.
        If Me.Value.HasValue AndAlso Not IsInRange(Me.Value.Value) Then
            ' Any other orgInvalidValueAction leaves the out-of-range value in place; the base
            ' Validating runs in both cases.
            If orgInvalidValueAction = GrapeCity.Win.Editors.ValueProcessOption.Revert Then
                Me.Value = m_datOld
            End If
        End If
        MyBase.OnValidating(e)
    End Sub

    ' PI_Date が orgMinValue～orgMaxValue に入るか（書式の正しくない限度は制限なしとみなす）
    Private Function IsInRange(ByVal PI_Date As DateTime) As Boolean
        Dim W_Lim As DateTime
        ' Only the date part is compared, so any time on the limit day passes. With orgMinValue
        ' "2024/04/01", 2024/03/31 fails and 2024/04/01 passes. A limit that does not parse as
        ' "yyyy/MM/dd", such as "", imposes no bound on that side.
        If DateTime.TryParseExact(orgMinValue, "yyyy/MM/dd", CultureInfo.InvariantCulture, DateTimeStyles.None, W_Lim) AndAlso PI_Date.Date < W_Lim Then
            Return False
        End If
        If DateTime.TryParseExact(orgMaxValue, "yyyy/MM/dd", CultureInfo.InvariantCulture, DateTimeStyles.None, W_Lim) AndAlso PI_Date.Date > W_Lim Then
            Return False
        End If
        Return True
    End Function

End Class
