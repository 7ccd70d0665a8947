' FK07 — slip-kind (C06_DENKU) and item-kind (M62_HIN_SYU) list loaders .
Option Strict On
Option Explicit On

Imports System

Public Module FK07

    ''' <summary>One slip kind (C06_DENKU row). No field is read by the existing files.</summary>
    Public Structure gtypFK07Denku
    End Structure

    ''' <summary>One item kind (M62_HIN_SYU row; must carry HIN_SYU_CD/HIN_SYU_BNR for FK07_ReturnHinSyuBnr).
    ''' No field is read by the existing files.</summary>
    Public Structure gtypFK07Hinsyu
    End Structure

    ''' <summary>Loads the slip kinds of slip class denBnrCd ("5" = sales) into lst (and optionally a combo);
    ''' 15 = master data short (CLS_D11_Uri.vb:50, FK23Uri.vb:76).</summary>
    Public Function FK07_SetDenkuLst(ByVal denBnrCd As String, ByRef lst() As gtypFK07Denku, ByVal ctl As Object, ByRef errMsg As String,
                                     ByVal mode As Integer, ByVal filter As String, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Loads the item kinds into lst; 15 = master data short (CLS_D11_Uri.vb:62).</summary>
    Public Function FK07_SetHinsyuLst(ByVal flag1 As Boolean, ByRef lst() As gtypFK07Hinsyu, ByVal ctl As Object, ByRef errMsg As String,
                                      ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Classification of item kind hinSyuCd (CLS_D11_Uri.4.vb:309).</summary>
    Public Function FK07_ReturnHinSyuBnr(ByVal lst() As gtypFK07Hinsyu, ByVal hinSyuCd As String) As FKDef.genmHinSyuBnr
        Throw New NotImplementedException()
    End Function

End Module
