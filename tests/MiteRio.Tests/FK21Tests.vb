' FK21：休業日・日数計算
Public Class FK21Tests

    ''' <summary>
    ''' Each call writes its result into w_Nissu, and every assertion reads what the call just
    ''' before it wrote. With no month or day count given, the range is counted inclusively, so 2/1
    ''' to 3/1 gives 29 days of February plus 1.
    ''' </summary>
    <Fact>
    Public Sub CalcNobeNissu_CountsInclusiveDaysAndAddsMonthsOrDays()
        Dim w_Nissu As Decimal
        FK21.CalcNobeNissu("20240201", "20240301", w_Nissu)
        Assert.Equal(30D, w_Nissu)                   ' 閏年 2 月 29 日 + 3/1
        ' With an empty end date and 1 month, the end becomes the day before the same date next
        ' month. The count is 1/10 to 1/31, which is 22 days, plus 2/1 to 2/9, which is 9 days,
        ' giving 31.
        FK21.CalcNobeNissu("20240110", "", w_Nissu, 1D)
        Assert.Equal(31D, w_Nissu)                   ' 1/10 から 1 か月 = 2/9 まで
        FK21.CalcNobeNissu("20240110", "", w_Nissu, 0D, 10D)
        Assert.Equal(10D, w_Nissu)                   ' 開始日を 1 日目として 10 日
        ' A range whose end is before its start gives 0, not a negative count.
        FK21.CalcNobeNissu("20240301", "20240201", w_Nissu)
        Assert.Equal(0D, w_Nissu)                    ' 逆転した期間は 0
    End Sub

    <Fact>
    Public Sub CalcNissuTukisu_SplitsMonthsAndDays()
        Dim w_Tukisu, w_Nissu, w_Nobe As Decimal
        FK21.CalcNissuTukisu("20240110", "20240209", w_Tukisu, w_Nissu, w_Nobe)
        Assert.Equal({1D, 0D, 31D}, {w_Tukisu, w_Nissu, w_Nobe})
        ' Splitting runs one whole month from 1/10 to 2/9, then the rest from 2/10 to 2/20 is 11
        ' days. The total is 31 plus 11, or 42.
        FK21.CalcNissuTukisu("20240110", "20240220", w_Tukisu, w_Nissu, w_Nobe)
        Assert.Equal({1D, 11D, 42D}, {w_Tukisu, w_Nissu, w_Nobe})
        FK21.CalcNissuTukisu("20240110", "20240120", w_Tukisu, w_Nissu, w_Nobe)
        Assert.Equal({0D, 11D, 11D}, {w_Tukisu, w_Nissu, w_Nobe})
    End Sub

    <Fact>
    Public Sub Get_OffNissu_CountsDatesInsideTheRangeForListAndString()
        ' The list is unsorted and holds dates before, inside and after March, so both ends of the
        ' range are tested.
        Dim w_Lst As New List(Of String) From {"20240315", "20240301", "20240331", "20240401", "20240229"}
        ' Both ends count: 0301, 0315 and 0331 fall inside, while 0229 and 0401 do not.
        Assert.Equal(3D, FK21.Get_OffNissu(w_Lst, "20240301", "20240331"))
        Assert.Equal("20240229", w_Lst(0))           ' 呼出元のリストを並べ替える
        ' The string form splits on runs of spaces, so the double and trailing spaces add no
        ' entries. Here 0305 and 0310 count and 0420 does not.
        Assert.Equal(2D, FK21.Get_OffNissu("20240305  20240310 20240420 ", "20240301", "20240331"))
        Assert.Equal(0D, FK21.Get_OffNissu("20240501", "20240301", "20240331"))
    End Sub

    <Fact>
    Public Sub Make_OffYmdList_SplitsOnSpaces()
        ' Leading and trailing spaces produce no empty items.
        Dim w_Lst As List(Of String) = FK21.Make_OffYmdList(" 20240301 20240302 ")
        Assert.Equal(New String() {"20240301", "20240302"}, w_Lst.ToArray())
        Assert.Empty(FK21.Make_OffYmdList("   "))
    End Sub

    <Fact>
    Public Sub ShowSansyo_AddsAndRemovesOffDaysInsideThePeriodAndReturnsThemOnOk()
        Dim w_Lst As New List(Of String) From {"20240403", "20240501"}
        ' These start at -1 so the assertions prove the dialog code overwrote them.
        Dim w_Rows As Integer = -1
        Dim w_Nissu As Decimal = -1D
        FK08Tests.WhenShown(Of FRM_FK21_001)(
            Sub(f)
                Dim w_Sheet = FK08Tests.Sheet(f)
                ' Only 20240403 lies within 4/1 to 4/10, so the grid shows one row.
                w_Rows = w_Sheet.RowCount                        ' 期間外の 5/1 は一覧に出ない
                f.Controls.Find("txtOffYmd", True)(0).Text = "2024/04/05"
                FK08Tests.Click(f, "btnAdd")
                w_Sheet.Models.Selection.ClearSelection()
                ' After 4/5 is added, 4/3 still sorts first, so row 0 is the one removed.
                w_Sheet.AddSelection(0, 0, 1, 2)                 ' 4/3 を削除
                FK08Tests.Click(f, "btnDel")
                FK08Tests.Click(f, "btnOk")
            End Sub)
        ' OK returns 0 and writes the edited list back. 5/1, outside the period, is kept.
        Assert.Equal(0, FK21.ShowSansyo(Nothing, FKDef.genmHinSyuBnr.Rent_Higime, "20240401", "20240410", w_Lst, w_Nissu))
        Assert.Equal(1, w_Rows)
        Assert.Equal({"20240405", "20240501"}, w_Lst.ToArray())
        Assert.Equal(9D, w_Nissu)                                ' 10 日 - 休み 1 日

        FK08Tests.WhenShown(Of FRM_FK21_001)(
            Sub(f)
                f.Controls.Find("txtOffYmd", True)(0).Text = "20240406"
                FK08Tests.Click(f, "btnAdd")
                FK08Tests.Click(f, "btnCancel")
            End Sub)
        ' Cancel returns 100, and the 4/6 added in the dialog never reaches the caller's list.
        Assert.Equal(100, FK21.ShowSansyo(Nothing, FKDef.genmHinSyuBnr.Rent_Higime, "20240401", "20240410", w_Lst, w_Nissu))
        Assert.Equal({"20240405", "20240501"}, w_Lst.ToArray())  ' キャンセルでは変えない
    End Sub

End Class
