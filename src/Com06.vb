'=========================================================================================
' Com06 : 日付・数値の書式変換（共通）
'=========================================================================================
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' Converts between date strings and display forms, and formats numbers for display. Dates travel
''' as eight-digit yyyyMMdd strings in which day 99 stands for the last day of the month.
''' Com06_99toDD and Com06_DDto99 convert between that form and a real day, and ToYMDFormat,
''' Com06_ToDate and Com06_CorrespondingDay resolve 99 before parsing. All parsing and formatting
''' uses the invariant culture, so results do not depend on the machine's regional settings.
''' </summary>
Public Module Com06

    ''' <summary>ToYMDFormat の表示形式</summary>
    Public Enum FORMAT_DATE_TYPE
        SLASH_YMD = 0   ' yyyy/MM/dd
        SLASH_MD = 1    ' MM/dd
        SLASH_2YMD = 2  ' yy/MM/dd
        JP_MD = 3       ' MM月dd日
    End Enum

    ''' <summary>Com06_ToDate の入力形式</summary>
    Public Enum DATESTR_TYPE
        YMD = 0 ' yyyyMMdd（yyyy/MM/dd も可）
    End Enum

    Private ReadOnly m_Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>"yyyyMM99"（月末）を実際の月末日 yyyyMMdd にする。その他はそのまま</summary>
    Public Function Com06_99toDD(ByVal ymd As String) As String
        ' Example: 'yyyy0499' becomes 'yyyy0430' because April has 30 days. Input that does not
        ' end in 99, or has a month outside 1–12, comes back unchanged.
        If ymd Is Nothing OrElse ymd.Length <> 8 OrElse ymd.Substring(6, 2) <> "99" Then Return ymd
        Dim w_Y As Integer, w_M As Integer
        If Not Integer.TryParse(ymd.Substring(0, 4), w_Y) OrElse Not Integer.TryParse(ymd.Substring(4, 2), w_M) OrElse w_M < 1 OrElse w_M > 12 Then Return ymd
        Return ymd.Substring(0, 6) & Date.DaysInMonth(w_Y, w_M).ToString("00")
    End Function

    ''' <summary>月末日 yyyyMMdd を "yyyyMM99" にする。その他はそのまま</summary>
    Public Function Com06_DDto99(ByVal ymd As String) As String
        If ymd Is Nothing OrElse ymd.Length <> 8 Then Return ymd
        Dim w_Date As Date
        If Not Date.TryParseExact(ymd, "yyyyMMdd", m_Inv, DateTimeStyles.None, w_Date) Then Return ymd
        ' Only a day equal to the month's length is rewritten, so the 28th of a 29-day February is
        ' returned as it is.
        If w_Date.Day = Date.DaysInMonth(w_Date.Year, w_Date.Month) Then Return ymd.Substring(0, 6) & "99"
        Return ymd
    End Function

    ''' <summary>"yyyyMMdd" を "yyyy/MM/dd" にする</summary>
    Public Function Com06_DayFmt(ByVal ymd As String) As String
        Return ToYMDFormat(ymd, FORMAT_DATE_TYPE.SLASH_YMD)
    End Function

    ''' <summary>引用符で囲む SQL・DataTable.Select の文字列値にするため単一引用符を二重化する</summary>
    Public Function Com06_ForSql(ByVal value As String, ByVal flag As Boolean) As String
        ' Nothing becomes an empty string instead of an exception.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>日付文字列（yyyyMMdd・yyyy/MM/dd）を日付にする</summary>
    Public Function Com06_ToDate(ByVal value As String, ByVal type As DATESTR_TYPE) As Date
        ' Slashes are removed and day 99 is resolved before ParseExact. A Nothing value, or
        ' anything still not a valid yyyyMMdd, throws instead of returning a default.
        Dim w_Str As String = Com06_99toDD(value.Trim.Replace("/", ""))
        Return Date.ParseExact(w_Str, "yyyyMMdd", m_Inv)
    End Function

    ''' <summary>区切り文字で分割したリスト（空の要素は除く）</summary>
    Public Function Com06_StrToList(ByVal value As String, ByVal separator As String) As List(Of String)
        Dim w_Lst As New List(Of String)
        If value Is Nothing Then Return w_Lst
        ' Empty or all-space elements are dropped and the rest trimmed: 'a, ,b,' split on ','
        ' gives ['a', 'b'].
        For Each w_Str As String In value.Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
            If w_Str.Trim <> "" Then w_Lst.Add(w_Str.Trim)
        Next
        Return w_Lst
    End Function

    ''' <summary>リストを区切り文字でつなぐ</summary>
    Public Function Com06_ListToStr(ByVal list As List(Of String), ByVal separator As String) As String
        If list Is Nothing Then Return ""
        Return String.Join(separator, list)
    End Function

    ''' <summary>ymd の months か月後の応当日の前日（months か月の期間の末日）</summary>
    Public Function Com06_CorrespondingDay(ByVal ymd As String, ByVal months As Integer) As String
        ' A start on the 15th with 1 month gives the 14th of the next month. AddMonths clamps to
        ' the month's end, so the 31st plus one month, landing in a 30-day month, gives the 29th.
        Return Com06_ToDate(ymd, DATESTR_TYPE.YMD).AddMonths(months).AddDays(-1).ToString("yyyyMMdd", m_Inv)
    End Function

    ''' <summary>日付文字列を表示形式にする。日付でなければそのまま</summary>
    Public Function ToYMDFormat(ByVal ymd As String, ByVal type As FORMAT_DATE_TYPE) As String
        If ymd Is Nothing Then Return ""
        Dim w_Str As String = ymd.Trim.Replace("/", "")
        Dim w_Date As Date
        ' Slashes are accepted because they were stripped above. Anything that is not eight digits
        ' forming a real date after resolving 99 is returned trimmed but otherwise unchanged.
        If w_Str.Length <> 8 OrElse Not Date.TryParseExact(Com06_99toDD(w_Str), "yyyyMMdd", m_Inv, DateTimeStyles.None, w_Date) Then
            Return ymd.Trim
        End If
        Select Case type
            Case FORMAT_DATE_TYPE.SLASH_MD
                Return w_Date.ToString("MM/dd", m_Inv)
            Case FORMAT_DATE_TYPE.SLASH_2YMD
                Return w_Date.ToString("yy/MM/dd", m_Inv)
            Case FORMAT_DATE_TYPE.JP_MD
                Return w_Date.ToString("MM", m_Inv) & "月" & w_Date.ToString("dd", m_Inv) & "日"
            Case Else
                Return w_Date.ToString("yyyy/MM/dd", m_Inv)
        End Select
    End Function

    ''' <summary>金額表示（3桁区切り、値の小数部の桁はそのまま）。数値でなければ文字列のまま</summary>
    Public Function ToCurrency(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Dim w_Str As String = Convert.ToString(value, m_Inv).Trim
        Dim w_Dec As Decimal
        If Not Decimal.TryParse(w_Str, NumberStyles.Number, m_Inv, w_Dec) Then Return w_Str
        ' The number of decimals comes from the text, not from the value: '1234.50' prints as
        ' '1,234.50' and '1234' as '1,234'.
        Dim w_Pos As Integer = w_Str.IndexOf("."c)
        Dim w_Keta As Integer = If(w_Pos < 0, 0, w_Str.Length - w_Pos - 1)
        Return w_Dec.ToString("#,##0" & If(w_Keta > 0, "." & New String("0"c, w_Keta), ""), m_Inv)
    End Function

    ''' <summary>digits 桁に四捨五入し、小数部の末尾の 0 を除く</summary>
    Public Function ToEffectiveDigit(ByVal value As String, ByVal digits As Integer) As String
        Dim w_Str As String = ToEffectiveDigit_Zero(value, digits)
        ' Trailing zeros are cut only after a decimal point, so '120' keeps its zero. For example,
        ' 1.2049 at 3 digits gives '1.205', 1.5 at 2 digits gives '1.50' then '1.5', and 2.000
        ' becomes '2'.
        If w_Str.Contains(".") Then w_Str = w_Str.TrimEnd("0"c).TrimEnd("."c)
        Return w_Str
    End Function

    ''' <summary>digits 桁に四捨五入し、小数部を digits 桁で表す</summary>
    Public Function ToEffectiveDigit_Zero(ByVal value As String, ByVal digits As Integer) As String
        Dim w_Dec As Decimal
        ' Text that is not a number, including Nothing, comes back unchanged (Nothing as an empty
        ' string).
        If value Is Nothing OrElse Not Decimal.TryParse(value.Trim, NumberStyles.Number, m_Inv, w_Dec) Then Return If(value, "")
        ' AwayFromZero rounds halves outward: at 0 digits, 2.5 becomes 3 and -2.5 becomes -3.
        w_Dec = Math.Round(w_Dec, digits, MidpointRounding.AwayFromZero)
        Return w_Dec.ToString("0" & If(digits > 0, "." & New String("0"c, digits), ""), m_Inv)
    End Function

End Module
