' FK21：休業日・日数計算
Public Class FK21Tests

    <Fact>
    Public Sub CalcNobeNissu_CountsInclusiveDaysAndAddsMonthsOrDays()
        Dim w_Nissu As Decimal
        FK21.CalcNobeNissu("20240201", "20240301", w_Nissu)
        Assert.Equal(30D, w_Nissu)                   ' 閏年 2 月 29 日 + 3/1
        FK21.CalcNobeNissu("20240110", "", w_Nissu, 1D)
        Assert.Equal(31D, w_Nissu)                   ' 1/10 から 1 か月 = 2/9 まで
        FK21.CalcNobeNissu("20240110", "", w_Nissu, 0D, 10D)
        Assert.Equal(10D, w_Nissu)                   ' 開始日を 1 日目として 10 日
        FK21.CalcNobeNissu("20240301", "20240201", w_Nissu)
        Assert.Equal(0D, w_Nissu)                    ' 逆転した期間は 0
    End Sub

    <Fact>
    Public Sub CalcNissuTukisu_SplitsMonthsAndDays()
        Dim w_Tukisu, w_Nissu, w_Nobe As Decimal
        FK21.CalcNissuTukisu("20240110", "20240209", w_Tukisu, w_Nissu, w_Nobe)
        Assert.Equal({1D, 0D, 31D}, {w_Tukisu, w_Nissu, w_Nobe})
        FK21.CalcNissuTukisu("20240110", "20240220", w_Tukisu, w_Nissu, w_Nobe)
        Assert.Equal({1D, 11D, 42D}, {w_Tukisu, w_Nissu, w_Nobe})
        FK21.CalcNissuTukisu("20240110", "20240120", w_Tukisu, w_Nissu, w_Nobe)
        Assert.Equal({0D, 11D, 11D}, {w_Tukisu, w_Nissu, w_Nobe})
    End Sub

    <Fact>
    Public Sub Get_OffNissu_CountsDatesInsideTheRangeForListAndString()
        Dim w_Lst As New List(Of String) From {"20240315", "20240301", "20240331", "20240401", "20240229"}
        Assert.Equal(3D, FK21.Get_OffNissu(w_Lst, "20240301", "20240331"))
        Assert.Equal("20240229", w_Lst(0))           ' 呼出元のリストを並べ替える
        Assert.Equal(2D, FK21.Get_OffNissu("20240305  20240310 20240420 ", "20240301", "20240331"))
        Assert.Equal(0D, FK21.Get_OffNissu("20240501", "20240301", "20240331"))
    End Sub

    <Fact>
    Public Sub Make_OffYmdList_SplitsOnSpaces()
        Dim w_Lst As List(Of String) = FK21.Make_OffYmdList(" 20240301 20240302 ")
        Assert.Equal(New String() {"20240301", "20240302"}, w_Lst.ToArray())
        Assert.Empty(FK21.Make_OffYmdList("   "))
    End Sub

End Class
