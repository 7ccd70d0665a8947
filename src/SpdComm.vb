' SpdComm — FarPoint Spread helpers . Module: FRM_FK26_SEIQ.vb:99 calls SpdComm.SetFocusIndicator and
' FRM_DL18_001.2.vb:251 calls it unqualified.
Option Strict On
Option Explicit On

Imports System
Imports FarPoint.Win.Spread

Public Module SpdComm

    ''' <summary>Applies the standard focus indicator (active-cell rendering) to a grid.</summary>
    Public Sub SetFocusIndicator(ByVal spd As FpSpread)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Applies the standard key input maps (Enter/arrow behaviour) to a grid.</summary>
    Public Sub ChangeInputmap(ByVal spd As FpSpread)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Registers a named text cell style; 0 = OK (FRM_DL18_001.2.vb:268). Home module guessed.</summary>
    Public Function AddNamedStyle_Text(ByVal spd As FpSpread, ByVal styleName As String, ByRef errMsg As String, ByVal maxLength As Integer,
                                       ByVal flag As Boolean, ByVal hAlign As CellHorizontalAlignment, ByVal vAlign As CellVerticalAlignment,
                                       ByVal format As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Registers a named currency cell style; 0 = OK (FRM_DL18_001.2.vb:277). min/max receive Long literals
    ''' from a Strict On file, so they are Decimal. Home module guessed.</summary>
    Public Function AddNamedStyle_Currency(ByVal spd As FpSpread, ByVal styleName As String, ByVal decimalPlaces As Integer,
                                           ByVal minValue As Decimal, ByVal maxValue As Decimal, ByVal flag1 As Boolean, ByRef errMsg As String,
                                           ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal flag4 As Boolean,
                                           ByVal hAlign As CellHorizontalAlignment, ByVal vAlign As CellVerticalAlignment,
                                           ByVal leadingZero As FarPoint.Win.Spread.CellType.LeadingZero) As Integer
        Throw New NotImplementedException()
    End Function

End Module
