' 基本フォーム FRM_COM01_001 のファンクションキーと Com05 の INI ファイル
Imports System.Windows.Forms

Public Class BaseFormTests

    ' F10 の処理を数える派生フォーム
    Private Class W_Frm
        Inherits FRM_COM01_001
        ''' <summary>
        ''' Counts how many times the base form dispatched F10 to the SubF10Syori override, so the
        ''' test can tell whether a key press reached the handler.
        ''' </summary>
        Public F10Cnt As Integer
        Protected Overrides Sub SubF10Syori()
            F10Cnt += 1
        End Sub
        Public Sub BtnChg(ByVal PI_State As SyoriBtnState)
            SyoriBtnChg(SyoriBtnIdxCom.F10, PI_State)
        End Sub
        ''' <summary>
        ''' Calls ProcessCmdKey directly with an empty Message, so key handling runs without a shown
        ''' window or message loop; the result tells whether the base form consumed the key.
        ''' </summary>
        Public Function PressKey(ByVal PI_Key As Keys) As Boolean
            Dim w_Msg As New Message()
            Return ProcessCmdKey(w_Msg, PI_Key)
        End Function
    End Class

    <Fact>
    Public Sub FunctionKey_CallsSubFnSyoriOnlyWhileButtonEnabled()
        Using w_Frm As New W_Frm()
            Assert.True(w_Frm.KeyPreview)
            Assert.True(w_Frm.PressKey(Keys.F10))
            Assert.Equal(1, w_Frm.F10Cnt)
            w_Frm.BtnChg(FRM_COM01_001.SyoriBtnState.OutOfUse)
            w_Frm.PressKey(Keys.F10)
            Assert.Equal(1, w_Frm.F10Cnt)                      ' 使用不可の間は呼ばない
            ' 派生フォームの KeyDown が処理済みにしたキーは二重に処理しない
            w_Frm.BtnChg(FRM_COM01_001.SyoriBtnState.CanUse)
            ' This handler marks only F10 as handled, so the base form must see e.Handled and skip
            ' SubF10Syori even though the button is usable again; the count stays at 1.
            AddHandler w_Frm.KeyDown, Sub(s, e) e.Handled = (e.KeyCode = Keys.F10)
            w_Frm.PressKey(Keys.F10)
            Assert.Equal(1, w_Frm.F10Cnt)
        End Using
    End Sub

    <Fact>
    Public Sub Com05_IniSetAndGet_RoundTripBySection()
        ' GetTempFileName creates an empty file, so the INI starts with no sections; the Finally
        ' block deletes it even when an assertion fails.
        Dim w_Path As String = System.IO.Path.GetTempFileName()
        Dim w_Val As String = ""
        Try
            Assert.Equal(0, Com05_IniSet(w_Path, "FRM_A", "SimeYmd", "20240331"))
            Com05_IniSet(w_Path, "FRM_B", "SimeYmd", "20240430")
            Com05_IniSet(w_Path, "FRM_A", "SimeYmd", "20240229")     ' 上書き
            ' The key is looked up as "simeymd" but was written as "SimeYmd", so lookup ignores
            ' case; FRM_A returns its overwritten value while FRM_B keeps its own.
            Assert.Equal(0, Com05_IniGet(w_Path, "FRM_A", "simeymd", w_Val))
            Assert.Equal("20240229", w_Val)
            Com05_IniGet(w_Path, "FRM_B", "SimeYmd", w_Val)
            Assert.Equal("20240430", w_Val)
            ' A key missing from the section returns 15 and clears the out value instead of
            ' leaving the earlier "20240430" in it.
            Assert.Equal(15, Com05_IniGet(w_Path, "FRM_B", "Preview", w_Val))
            Assert.Equal("", w_Val)                                  ' ないキーは空
        Finally
            System.IO.File.Delete(w_Path)
        End Try
    End Sub

End Class
