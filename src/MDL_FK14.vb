' MDL_FK14 — tax-class master (M01_KAZEI) and tax rates . FK14_GetZeirit is called unqualified
' (FK23Uri.5.vb:98/500); FK23Uri.5.vb also imports MiteRio.FK14, which is left unresolved (warning). Declaring
' FK14_GetZeirit in both would make the call ambiguous.
Option Strict On
Option Explicit On

Imports System

Public Module MDL_FK14

    ''' <summary>One tax class (M01_KAZEI) with its dated rates. No field is read by the existing files.</summary>
    Public Structure gtypFK14Kazei
    End Structure

    ''' <summary>Loads the tax classes into arr; 15 = empty (FK23Uri.vb:65).</summary>
    Public Function FK14_SetKazeiInfo(ByRef arr() As gtypFK14Kazei, ByRef errMsg As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Tax rate (%) of a tax class at a date (must return Integer: Strict On FK23Uri.5.vb:98).</summary>
    Public Function FK14_GetZeirit(ByVal arr() As gtypFK14Kazei, ByVal kazeiCd As String, ByVal ymd As String) As Integer
        Throw New NotImplementedException()
    End Function

End Module
