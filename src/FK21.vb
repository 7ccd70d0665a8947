' Provides a modal lookup dialog for a list of off-day dates, plus helpers that count, trim, merge
' and parse such lists and work out day and month spans between two dates. ShowSansyo loads the
' caller's inputs into the shared m_SansyoInfo, opens FRM_FK21_001, and reads the OK flag, list
' and day count back from that same field after the dialog closes. Dates are handled mostly as
' yyyyMMdd strings compared as strings, which follows date order only while every value has the
' same fixed-width digit layout. Each method catches its own exceptions, shows them in a message
' box and returns whatever result it had reached.
Option Strict On
Option Explicit On

Imports MiteRio.FKDef

Public Module FK21


    Private Const C_MODULE_NAME As String = "FK21"


    Public Enum genmFK21ShowType
        Normal = 0  '表示
        All         '全表示
    End Enum

    ''' <summary>
    ''' Dialog state shared through m_SansyoInfo: the inputs set by ShowSansyo and the results it
    ''' reads back after the dialog closes.
    ''' </summary>
    Public Structure gtypFK21Info
        Public ShowType As genmFK21ShowType  '画面タイプ
        Public HIN_SYU_BNR As genmHinSyuBnr  '品種分類
        Public START_YMD As String           '開始日
        Public END_YMD As String             '終了日
        Public IsOkClicked As Boolean        'ボタン押下処理
        Public OFF_YMD_Lst As List(Of String) '取得した休業日付リスト
        Public NISSU As Decimal              '取得した日数

        ''' <summary>
        ''' Resets every field except HIN_SYU_BNR, which keeps its previous value until the caller
        ''' assigns it.
        ''' </summary>
        Public Sub Initialize()
            ShowType = genmFK21ShowType.Normal
            START_YMD = ""
            END_YMD = ""
            IsOkClicked = False
            OFF_YMD_Lst = New List(Of String)
            OFF_YMD_Lst.Clear()
            NISSU = 0
        End Sub

    End Structure

    ''' <summary>
    ''' There is one instance for the whole module, so each ShowSansyo call overwrites whatever the
    ''' previous call left here.
    ''' </summary>
    Public m_SansyoInfo As gtypFK21Info

    ''' <summary>
    ''' 照会表示
    ''' </summary>
    Public Function ShowSansyo(ByRef PI_OwnerForm As Form _
         , PI_HinSyuBnr As genmHinSyuBnr _
         , PI_StartYmd As String _
         , PI_EndYmd As String _
         , ByRef P_OffYmdLst As List(Of String) _
         , ByRef PO_Nissu As Decimal) As Integer
        ' Return codes: 0 when OK was pressed, 100 when the dialog closed any other way, and -255
        ' when the form aborted before showing or an exception occurred.
        Dim ret As Integer = -255
        Dim W_ERR_MSG As String = ""
        Dim frm As FRM_FK21_001 = Nothing

        Try
            With m_SansyoInfo

                .Initialize()
                .ShowType = genmFK21ShowType.Normal
                .HIN_SYU_BNR = PI_HinSyuBnr
                .START_YMD = PI_StartYmd
                .END_YMD = PI_EndYmd
                ' This stores a reference to the caller's list, not a copy, so changes made to it
                ' through m_SansyoInfo also reach the caller's list.
                .OFF_YMD_Lst = P_OffYmdLst


            End With

            '表示
            frm = New FRM_FK21_001
            ' If the form has already set DialogResult to Abort by the time it is constructed, the
            ' dialog is not shown and the function returns -255.
            If frm.DialogResult = DialogResult.Abort Then
                Exit Try
            End If
            ' ShowDialog blocks until the form closes, so the reads below see the state as the
            ' dialog left it.
            frm.ShowDialog(PI_OwnerForm)
            frm.Dispose()
            ' Clearing the variable stops the Finally block from disposing the form a second time.
            frm = Nothing

            ' The outputs are assigned only on OK; on cancel the caller's list reference and day
            ' count are left as they were.
            If m_SansyoInfo.IsOkClicked Then
                P_OffYmdLst = m_SansyoInfo.OFF_YMD_Lst
                PO_Nissu = m_SansyoInfo.NISSU
                ret = 0
            Else
                ret = 100
            End If

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is the executing method, so the message names this
            ' module and function.
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name
        Finally
            ' This covers an exception thrown between creating the form and the normal dispose
            ' above.
            If frm IsNot Nothing Then
                Try
                    frm.Dispose()
                    frm = Nothing
                Catch ex As Exception
                End Try
            End If
            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return ret

    End Function

    '=========================================================================================
    ' 機能　　：開始日付と終了日付での休業日数取得
    ' 返り値　：休業日数
    '=========================================================================================
    Public Function Get_OffNissu(ByVal PI_OffYmdLst As List(Of String) _
                        , ByVal PI_StartYmd As String _
                        , ByVal PI_EndYmd As String) As Decimal

        Dim w_Nissu As Decimal = 0
        Dim W_ERR_MSG As String = ""

        Try
            ' Sorting happens in place on the caller's list, so the caller sees the sorted order
            ' afterwards.
            If PI_OffYmdLst IsNot Nothing Then
                PI_OffYmdLst.Sort()
            End If

            ' Each of these cases returns 0: no list, an empty list, a blank bound, start after
            ' end, or every off date lying outside the range. A Nothing bound throws at Trim, is
            ' reported, and also yields 0.
            If PI_OffYmdLst Is Nothing OrElse PI_OffYmdLst.Count = 0 OrElse _
                PI_StartYmd.Trim = "" OrElse PI_EndYmd.Trim = "" OrElse PI_StartYmd > PI_EndYmd OrElse _
                 PI_OffYmdLst(PI_OffYmdLst.Count - 1) < PI_StartYmd OrElse PI_EndYmd < PI_OffYmdLst(0) Then
                Exit Try
            End If

            ' The range is inclusive at both ends, and duplicate dates are counted once per entry.
            ' Example: for the list 20240103, 20240105, 20240110 with range 20240104 to 20240108,
            ' the first entry is skipped, the second is counted, and the third ends the loop,
            ' giving 1.
            For ii As Integer = 0 To PI_OffYmdLst.Count - 1
                If PI_StartYmd <= PI_OffYmdLst(ii) AndAlso PI_OffYmdLst(ii) <= PI_EndYmd Then
                    w_Nissu += 1
                Else
                    ' Because the list is sorted, the first entry after the end date means no
                    ' later entry can fall inside the range.
                    If PI_EndYmd < PI_OffYmdLst(ii) Then
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally
            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return w_Nissu

    End Function

    Public Function Get_OffNissu(ByVal PI_OffYmd As String _
                        , ByVal PI_StartYmd As String _
                        , ByVal PI_EndYmd As String) As Decimal

        Dim w_Nissu As Decimal = 0
        Dim W_ERR_MSG As String = ""
        Dim W_OffYmdLst As New List(Of String)

        Try
            ' This overload takes the off dates as one space-separated string, converts it to a
            ' list, and then applies the same inclusive count as the list overload.
            W_OffYmdLst = Com06_StrToList(PI_OffYmd, " ")
            W_OffYmdLst.Sort()

            If W_OffYmdLst Is Nothing OrElse W_OffYmdLst.Count = 0 OrElse _
                PI_StartYmd.Trim = "" OrElse PI_EndYmd.Trim = "" OrElse PI_StartYmd > PI_EndYmd OrElse _
                 W_OffYmdLst(W_OffYmdLst.Count - 1) < PI_StartYmd OrElse PI_EndYmd < W_OffYmdLst(0) Then
                Exit Try
            End If

            For ii As Integer = 0 To W_OffYmdLst.Count - 1
                If PI_StartYmd <= W_OffYmdLst(ii) AndAlso W_OffYmdLst(ii) <= PI_EndYmd Then
                    w_Nissu += 1
                Else
                    If PI_EndYmd < W_OffYmdLst(ii) Then
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally
            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return w_Nissu

    End Function

    '=========================================================================================
    ' 機能　　：休日リスト編集（範囲外をリストから除去）
    '=========================================================================================
    Public Sub Trim_OffYmdLst_OutRange(ByRef P_OffYmdLst As List(Of String) _
                        , ByVal PI_StartYmd As String _
                        , ByVal PI_EndYmd As String)

        ' The list is sorted in place, and entries outside the start–end range are removed from
        ' it; entries equal to either bound are kept.
        Dim W_ERR_MSG As String = ""

        Try
            If P_OffYmdLst Is Nothing Then
                Exit Try
            End If

            P_OffYmdLst.Sort()

            If P_OffYmdLst.Count > 0 AndAlso PI_StartYmd.Trim <> "" AndAlso P_OffYmdLst.Item(0) < PI_StartYmd Then
                ' Scanning from the end finds the last entry before the start, and everything from
                ' index 0 through that entry is cut in one RemoveRange. Example: with 20240101,
                ' 20240105, 20240110 and start 20240106, ii is 1 and two entries are removed,
                ' leaving 20240110.
                For ii As Integer = P_OffYmdLst.Count - 1 To 0 Step -1
                    If P_OffYmdLst.Item(ii) < PI_StartYmd Then
                        P_OffYmdLst.RemoveRange(0, ii + 1)
                        Exit For
                    End If
                Next
            End If

            ' This pass runs only when the last entry is after PI_StartYmd; it then finds the
            ' first entry after PI_EndYmd and removes it along with everything after it.
            If P_OffYmdLst.Count > 0 AndAlso PI_EndYmd.Trim <> "" AndAlso PI_StartYmd < P_OffYmdLst.Item(P_OffYmdLst.Count - 1) Then
                For ii As Integer = 0 To P_OffYmdLst.Count - 1
                    If PI_EndYmd < P_OffYmdLst.Item(ii) Then
                        P_OffYmdLst.RemoveRange(ii, P_OffYmdLst.Count - ii)
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    '=========================================================================================
    ' 機能　　：解体処分日変更に伴う休日リスト修正
    '=========================================================================================
    Public Sub AutoChange_OffYmdLst(ByRef P_OffYmdLst As List(Of String) _
                        , ByVal PI_EndYmd_Old As String _
                        , ByVal PI_EndYmd_New As String)

        Dim w_OffYmdLst As List(Of String)

        Dim W_ERR_MSG As String = ""

        Try

            ' The list is edited in place and is not sorted here. The shrinking branch stops at
            ' the first entry, counting from the end, that is not after the new end date, so the
            ' caller must pass an ascending list.
            If P_OffYmdLst Is Nothing Then
                Exit Try
            End If

            If PI_EndYmd_New.Trim <> "" Then
                ' This branch is taken when the end date moves earlier or no previous end date
                ' exists. It drops trailing entries later than the new end, then leaves the
                ' method.
                If PI_EndYmd_New < PI_EndYmd_Old OrElse PI_EndYmd_Old.Trim = "" Then
                    For ii As Integer = P_OffYmdLst.Count - 1 To 0 Step -1
                        If PI_EndYmd_New >= P_OffYmdLst.Item(ii) Then
                            Exit For
                        End If
                        P_OffYmdLst.RemoveAt(ii)
                    Next
                    Exit Try
                End If
            End If

            If PI_EndYmd_Old.Trim <> "" Then
                If PI_EndYmd_Old < PI_EndYmd_New OrElse PI_EndYmd_New.Trim = "" Then
                    w_OffYmdLst = New List(Of String)
                    For ii As Integer = 0 To w_OffYmdLst.Count - 1
                        P_OffYmdLst.Add(w_OffYmdLst.Item(ii))
                    Next
                End If
            End If

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    '=========================================================================================
    ' 機能　　：休日リスト編集（範囲内をリストから除去）
    '=========================================================================================
    Public Sub Trim_OffYmdLst_InRange(ByRef PO_OffYmdLst As List(Of String) _
                        , ByVal PI_StartYmd As String _
                        , ByVal PI_EndYmd As String)

        Dim W_ERR_MSG As String = ""

        Try

            If PO_OffYmdLst Is Nothing Then
                Exit Try
            End If

            If PO_OffYmdLst.Count > 0 Then
                ' The loop walks backwards so that RemoveAt does not shift the indices still to be
                ' visited; every entry within the inclusive range is removed, whatever the list
                ' order.
                For ii As Integer = PO_OffYmdLst.Count - 1 To 0 Step -1
                    If PO_OffYmdLst(ii) >= PI_StartYmd AndAlso PO_OffYmdLst(ii) <= PI_EndYmd Then
                        PO_OffYmdLst.RemoveAt(ii)
                    End If
                Next
            End If

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    '=========================================================================================
    ' 機能　　：休日リスト結合
    '=========================================================================================
    Public Sub OffYmdLstUnion(ByVal PI_OffYmdLst1 As List(Of String) _
                                , ByVal PI_OffYmdLst2 As List(Of String) _
                                , ByRef PO_ChangeOffYmd As String)

        ' The result is appended to whatever PO_ChangeOffYmd already holds; only the branch where
        ' both lists are empty resets it. When both lists are Nothing it is left untouched.
        Dim W_ERR_MSG As String = ""
        Dim w_Lst As New List(Of String)

        Try
            w_Lst.Clear()

            If PI_OffYmdLst1 Is Nothing AndAlso PI_OffYmdLst2 Is Nothing Then
                Exit Try
            End If
            If PI_OffYmdLst1 Is Nothing Then PI_OffYmdLst1 = New List(Of String)
            If PI_OffYmdLst2 Is Nothing Then PI_OffYmdLst2 = New List(Of String)

            If PI_OffYmdLst1.Count > 0 AndAlso PI_OffYmdLst2.Count > 0 Then

                ' w_Lst becomes the same object as PI_OffYmdLst1, so the dates appended below are
                ' also added to the caller's first list.
                w_Lst = PI_OffYmdLst1

                For ii As Integer = 0 To PI_OffYmdLst2.Count - 1

                    Dim ChangeOff = PI_OffYmdLst2.Item(ii)
                    Dim isExist As Boolean = False

                    ' This is a linear search for each date of the second list. Duplicates already
                    ' present in the first list are kept, and the result follows the first list's
                    ' order followed by the new dates, with no sorting.
                    For jj As Integer = 0 To w_Lst.Count - 1
                        If w_Lst.Item(jj) = ChangeOff Then
                            isExist = True
                            Exit For
                        End If
                    Next

                    If Not isExist Then
                        w_Lst.Add(ChangeOff)
                    End If

                Next

            ElseIf PI_OffYmdLst1.Count > 0 Then
                w_Lst = PI_OffYmdLst1

            ElseIf PI_OffYmdLst2.Count > 0 Then
                w_Lst = PI_OffYmdLst2

            Else
                PO_ChangeOffYmd = ""

            End If

            If w_Lst.Count > 0 Then

                For ii As Integer = 0 To w_Lst.Count - 1
                    ' Each date is followed by a space, so the string ends with a trailing space.
                    ' Example: lists 20240101, 20240102 and 20240102, 20240103 with an empty input
                    ' give "20240101 20240102 20240103 ".
                    PO_ChangeOffYmd &= w_Lst.Item(ii) & " "
                Next

            End If

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub


    '=========================================================================================
    ' 機能　　：休日データリスト作成
    ' 返り値　：リスト
    '=========================================================================================
    Public Function Make_OffYmdList(ByVal PI_OffYmdStr As String) As List(Of String)

        Dim W_ERR_MSG As String = ""
        Dim w_Lst As New List(Of String)

        Try

            ' A Nothing input throws at Trim, is reported, and returns an empty list.
            If PI_OffYmdStr.Trim <> "" Then

                ' The input is split on single spaces after trimming, so runs of inner spaces
                ' produce empty entries in the list.
                Dim W_DateAry As String() = PI_OffYmdStr.Trim.Split(CChar(" "))
                For ii As Integer = 0 To W_DateAry.Length - 1
                    w_Lst.Add(W_DateAry(ii))
                Next

            End If

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally
            If W_ERR_MSG <> "" Then
                ' The caption here differs from the module-name caption the other methods use.
                MessageBox.Show(W_ERR_MSG, "請求書", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

        Return w_Lst

    End Function

    '=========================================================================================
    ' 機能　　：施工、変更等日数計算(開始・終了日指定方式)
    ' 返り値　：延べ日数
    '=========================================================================================
    Public Sub CalcNobeNissu(ByVal PI_StartYmd As String, ByVal PI_EndYmd As String _
                     , ByRef PO_NobeNissu As Decimal _
                     , Optional ByVal PI_Tukisu As Decimal = 0 _
                     , Optional ByVal PI_Nissu As Decimal = 0)

        Dim W_ERR_MSG As String = ""

        Try
            ' PO_NobeNissu stays 0 when either date is blank, cannot be parsed, or the start comes
            ' after the end.
            PO_NobeNissu = 0

            '月数加算
            If CInt(PI_Tukisu) > 0 OrElse CInt(PI_Nissu) > 0 Then
                Dim w_StartDate As Date = Com06_ToDate(PI_StartYmd, DATESTR_TYPE.YMD)
                If CInt(PI_Tukisu) > 0 Then
                    ' N months cover the span up to the day before the same date N months later.
                    ' Example: 20240115 plus 1 month gives 20240214.
                    w_StartDate = w_StartDate.AddMonths(CInt(PI_Tukisu)).AddDays(-1)
                End If
                If CInt(PI_Nissu) > 0 Then
                    If CInt(PI_Tukisu) > 0 Then
                        ' Days added after months extend a date that is already inclusive, so all
                        ' N are added. Days alone count the start day as day 1, so N - 1 are
                        ' added. Example: 20240115 with 3 days gives 20240117; with 1 month and 3
                        ' days it gives 20240217.
                        w_StartDate = w_StartDate.AddDays(CInt(PI_Nissu))
                    Else
                        w_StartDate = w_StartDate.AddDays(CInt(PI_Nissu) - 1)
                    End If
                End If
                ' The invariant format info keeps the output as plain yyyyMMdd digits, whatever
                ' the current culture.
                PI_EndYmd = w_StartDate.ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            End If

            If PI_StartYmd.Trim = "" OrElse PI_EndYmd.Trim = "" Then
                Exit Try
            End If

            Dim StartYmd = ToYMDFormat(PI_StartYmd, FORMAT_DATE_TYPE.SLASH_YMD)
            Dim EndYmd = ToYMDFormat(PI_EndYmd, FORMAT_DATE_TYPE.SLASH_YMD)

            Dim StartDate As Date
            Dim EndDate As Date
            ' The order check compares the slash-formatted strings, not Date values.
            If IsDate(StartYmd) AndAlso IsDate(EndYmd) AndAlso StartYmd <= EndYmd Then
                StartDate = CDate(StartYmd)
                EndDate = CDate(EndYmd)
            Else
                Exit Try
            End If

            ' The DayOfYear interval counts whole days, and adding 1 makes the count inclusive.
            ' Example: 20240115 to 20240214 gives 30 + 1 = 31, and a single day gives 1.
            PO_NobeNissu = DateDiff(DateInterval.DayOfYear _
                                        , StartDate _
                                        , EndDate) + 1

        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub


    '=========================================================================================
    ' 機能　　：施工、変更等日数計算(開始・終了日指定方式)
    ' 返り値　：月数、日数、延べ日数
    '=========================================================================================
    Public Sub CalcYoteiNissu(ByVal PI_HinSyuBnr As genmHinSyuBnr _
                                , ByVal PI_StartYmd As String _
                                , ByVal PI_EndYmd As String _
                                , ByRef PO_Tukisu As Decimal _
                                , ByRef PO_Nissu As Decimal _
                                , ByRef PO_NobeNissu As Decimal _
                                , ByVal PI_Simebi As Integer)

        Dim W_ERR_MSG As String = ""

        Try
            ' All three outputs start at 0. An invalid or reversed range, or a category not
            ' handled below, leaves the months and days at 0.
            PO_Tukisu = 0
            PO_Nissu = 0
            PO_NobeNissu = 0


            If PI_StartYmd.Trim = "" OrElse PI_EndYmd.Trim = "" Then
                Exit Try
            End If

            Dim StartYmd = ToYMDFormat(PI_StartYmd, FORMAT_DATE_TYPE.SLASH_YMD)
            Dim EndYmd = ToYMDFormat(PI_EndYmd, FORMAT_DATE_TYPE.SLASH_YMD)

            Dim StartDate As Date
            Dim EndDate As Date
            If IsDate(StartYmd) AndAlso IsDate(EndYmd) AndAlso StartYmd <= EndYmd Then
                StartDate = CDate(StartYmd)
                EndDate = CDate(EndYmd)
            Else
                Exit Try
            End If

            PO_NobeNissu = DateDiff(DateInterval.DayOfYear _
                                        , StartDate _
                                        , EndDate) + 1

            Select Case PI_HinSyuBnr
                ' These categories are counted in days only, so the day count is the whole
                ' inclusive span.
                Case genmHinSyuBnr.Rent_Ikkatu, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                    PO_Tukisu = 0
                    PO_Nissu = PO_NobeNissu

                Case genmHinSyuBnr.Rent_TukigimeOnly
                    PO_Nissu = 0
                    If PI_Simebi = 0 Then
                        ' Without a closing day, the count is the number of calendar-month
                        ' boundaries crossed, plus one when the end day is not before the start
                        ' day. Example: 20240115 to 20240314 gives 2, and 20240115 to 20240315
                        ' gives 3.
                        Dim w_Tukisu As Integer = CInt(DateDiff(DateInterval.Month, StartDate, EndDate))
                        If StartDate.Day <= EndDate.Day Then
                            w_Tukisu += 1
                        End If
                        PO_Tukisu = w_Tukisu
                    Else
                        Dim w_CheckYmd As String
                        PO_Tukisu = 1
                        ' This needs PI_StartYmd and PI_EndYmd in yyyyMMdd form, because the
                        ' string is cut by position and compared directly. Counting starts at 1
                        ' for the first period, and each cutoff date after the start and before
                        ' the end adds one.
                        w_CheckYmd = Com06_99toDD(PI_StartYmd.Substring(0, 6) & PI_Simebi.ToString("00"))
                        ' Example with closing day 20, start 20240110 and end 20240305, if the
                        ' cutoffs come out as 20240120 and 20240220: each is after the start and
                        ' before the end, so the result is 3, and 20240320 ends the loop.
                        Do While w_CheckYmd < PI_EndYmd
                            If PI_StartYmd < w_CheckYmd Then
                                PO_Tukisu += 1
                            End If

                            ' December rolls over to January of the next year; any other month
                            ' just increments the month digits. The closing day is reapplied each
                            ' time.
                            If w_CheckYmd.Substring(4, 2) = "12" Then
                                w_CheckYmd = CInt(w_CheckYmd.Substring(0, 4)) + 1 _
                                           & "01" _
                                           & PI_Simebi.ToString("00")
                            Else
                                w_CheckYmd = w_CheckYmd.Substring(0, 4) _
                                           & (CInt(w_CheckYmd.Substring(4, 2)) + 1).ToString("00") _
                                           & PI_Simebi.ToString("00")
                            End If
                            w_CheckYmd = Com06_99toDD(w_CheckYmd)
                        Loop

                    End If

                Case genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                    ' Months are the boundaries crossed plus one when the end day is later than
                    ' the start day. The candidate end of that many whole months is the day before
                    ' start plus months; AddMonths clamps to the month end, for example January 31
                    ' plus 1 month gives February 29 in 2024.
                    Dim w_Tukisu As Integer = CInt(DateDiff(DateInterval.Month, StartDate, EndDate))
                    If StartDate.Day < EndDate.Day Then
                        w_Tukisu += 1
                    End If
                    Dim w_Date As Date = DateAdd(DateInterval.Month, w_Tukisu, StartDate)
                    Dim w_EndDate As Date = DateAdd(DateInterval.DayOfYear, -1, w_Date)

                    Select Case EndDate
                        ' The end falls exactly on a whole-month boundary, so there are no extra
                        ' days.
                        Case w_EndDate
                            PO_Tukisu = CDec(w_Tukisu)
                            PO_Nissu = 0

                        ' The end falls before the candidate boundary, so one month is dropped and
                        ' the remaining days run inclusively from start plus the reduced months to
                        ' the end. With zero months, the whole span counts as days.
                        Case Is < w_EndDate
                            '前月
                            w_Tukisu -= 1
                            PO_Tukisu = CDec(w_Tukisu)
                            If w_Tukisu = 0 Then
                                PO_Nissu = PO_NobeNissu
                            Else
                                w_Date = DateAdd(DateInterval.Month, w_Tukisu, StartDate)
                                PO_Nissu = CDec(DateDiff(DateInterval.DayOfYear _
                                                           , w_Date _
                                                           , EndDate) + 1)
                            End If

                        ' The end falls past the candidate boundary, so the extra days run
                        ' inclusively from that boundary to the end date.
                        Case Else
                            PO_Tukisu = CDec(w_Tukisu)
                            PO_Nissu = CDec(DateDiff(DateInterval.DayOfYear _
                                                       , w_Date _
                                                       , EndDate) + 1)
                    End Select

            End Select


        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub


    '=========================================================================================
    ' 機能　　：施工、変更等日数計算(開始・終了日指定方式)
    ' 返り値　：月数、日数、延べ日数
    '=========================================================================================
    Public Sub CalcNissuTukisu(ByVal PI_StartYmd As String, ByVal PI_EndYmd As String _
                     , ByRef PO_Tukisu As Decimal _
                     , ByRef PO_Nissu As Decimal _
                     , ByRef PO_NobeNissu As Decimal)

        ' This applies the same month-and-day split as the two categories in CalcYoteiNissu,
        ' without a category or a closing day.
        Dim W_ERR_MSG As String = ""

        Try
            PO_Tukisu = 0
            PO_Nissu = 0
            PO_NobeNissu = 0


            If PI_StartYmd.Trim = "" OrElse PI_EndYmd.Trim = "" Then
                Exit Try
            End If

            Dim StartYmd = ToYMDFormat(PI_StartYmd, FORMAT_DATE_TYPE.SLASH_YMD)
            Dim EndYmd = ToYMDFormat(PI_EndYmd, FORMAT_DATE_TYPE.SLASH_YMD)

            Dim StartDate As Date
            Dim EndDate As Date
            If IsDate(StartYmd) AndAlso IsDate(EndYmd) AndAlso StartYmd <= EndYmd Then
                StartDate = CDate(StartYmd)
                EndDate = CDate(EndYmd)
            Else
                Exit Try
            End If

            PO_NobeNissu = DateDiff(DateInterval.DayOfYear _
                                        , StartDate _
                                        , EndDate) + 1

            ' Example: start 20240115 and end 20240214 give 1 month, with a boundary of 20240214
            ' equal to the end, so the result is 1 month and 0 days.
            Dim w_Tukisu As Integer = CInt(DateDiff(DateInterval.Month, StartDate, EndDate))
            If StartDate.Day < EndDate.Day Then
                w_Tukisu += 1
            End If
            Dim w_Date As Date = DateAdd(DateInterval.Month, w_Tukisu, StartDate)
            Dim w_EndDate As Date = DateAdd(DateInterval.DayOfYear, -1, w_Date)

            Select Case EndDate
                Case w_EndDate
                    PO_Tukisu = CDec(w_Tukisu)
                    PO_Nissu = 0

                ' Example: start 20240115 and end 20240220 give a candidate of 2 months with
                ' boundary 20240314. Since the end is earlier, the result becomes 1 month and days
                ' from 20240215 to 20240220, which is 6.
                Case Is < w_EndDate
                    '前月
                    w_Tukisu -= 1
                    PO_Tukisu = CDec(w_Tukisu)
                    If w_Tukisu = 0 Then
                        PO_Nissu = PO_NobeNissu
                    Else
                        w_Date = DateAdd(DateInterval.Month, w_Tukisu, StartDate)
                        PO_Nissu = CDec(DateDiff(DateInterval.DayOfYear _
                                                   , w_Date _
                                                   , EndDate) + 1)
                    End If

                ' Example: start 20240115 and end 20240315 give 2 months with boundary 20240314.
                ' The end is later, so the result is 2 months and 1 day, counted from 20240315.
                Case Else
                    PO_Tukisu = CDec(w_Tukisu)
                    PO_Nissu = CDec(DateDiff(DateInterval.DayOfYear _
                                               , w_Date _
                                               , EndDate) + 1)
            End Select


        Catch ex As Exception
            Dim st As StackFrame = New StackTrace().GetFrame(0)
            W_ERR_MSG = ex.Message & vbNewLine _
                    & vbNewLine _
                    & st.GetMethod().ReflectedType.ToString() & vbNewLine _
                    & st.GetMethod().Name

        Finally

            If W_ERR_MSG <> "" Then
                MessageBox.Show(W_ERR_MSG, C_MODULE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

End Module
