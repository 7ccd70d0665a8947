' Ctl_GcCdBox — InputMan code box that validates a master code and shows its name in a label . Properties as
' serialised by FRM_DL18_001.Designer.vb:221-292.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class Ctl_GcCdBox
    Inherits GrapeCity.Win.Editors.GcTextBox

    ''' <summary>Master the code belongs to. Values GUESS.</summary>
    Public Enum CdBoxMstType
        Toksk = 0 ' GUESS (customer)
        Seqsk = 1 ' GUESS (payer)
    End Enum

    Public Sub New(ByVal container As IContainer)
    End Sub

    ''' <summary>Linked site-code box (Nothing in DL18). Type GUESS.</summary>
    Public Property orgGenbaCdText As Ctl_GcCdBox
    ''' <summary>Linked customer-code box (Nothing in DL18). Type GUESS.</summary>
    Public Property orgTokskCdText As Ctl_GcCdBox
    ''' <summary>Linked item-class code boxes 1..3 (Nothing in DL18). Type GUESS.</summary>
    Public Property orgHinBnrCd1Text As Ctl_GcCdBox
    Public Property orgHinBnrCd2Text As Ctl_GcCdBox
    Public Property orgHinBnrCd3Text As Ctl_GcCdBox
    ''' <summary>Clear the text when the code is invalid.</summary>
    Public Property orgInvalidCdClear As Boolean
    ''' <summary>Labels filled with name 1 / name 2 / short name of the looked-up record.</summary>
    Public Property orgLabelNm1 As Label
    Public Property orgLabelNm2 As Label
    Public Property orgLabelRm As Label
    ''' <summary>Item filters (-1 = no filter).</summary>
    Public Property orgNeedHinKouseihinFl As Short
    Public Property orgNeedHinSyokeihiFl As Short
    Public Property orgNeedTanpinFl As Short
    ''' <summary>Open the look-up dialog on a key press.</summary>
    Public Property orgNeedKeyDownSansyo As Boolean
    ''' <summary>Validate the code on leave.</summary>
    Public Property orgNeedValidCheck As Boolean
    Public Property orgNeedZaikoYou As Boolean
    ''' <summary>Usage-state filter of the look-up.</summary>
    Public Property orgSiyoFlg As FK02.FK02Siyokbn
    ''' <summary>Master to check against.</summary>
    Public Property orgTargetMaster As CdBoxMstType

    ''' <summary>Validates the current code against orgTargetMaster and fills orgLabelRm (FRM_DL18_001.aspx.vb:243).</summary>
    Public Sub CdCheck()
        Throw New NotImplementedException()
    End Sub

End Class
