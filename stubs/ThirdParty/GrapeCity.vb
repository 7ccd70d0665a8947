' Stand-in (代替) for GrapeCity InputMan for Windows Forms (namespace GrapeCity.Win.Editors). Only the types and
' members that the code in src/ uses (Designer files included) are declared. Class chain follows the vendor
' reference: EditBase (MustInherit) : Control; GcTextBox, GcComboBox : EditBase; GcDate : FieldsEditorControl
' : EditBase; GcShortcut : Component. Enum members: only those the files use; numeric values are placeholders
' (not the vendor values).
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.GrapeCity.Win.Editors

    Public Enum CrLfMode
        Disable = 0
    End Enum

    Public Enum TabCharMode
        Disable = 0
    End Enum

    Public Enum AllowSpace
        Disable = 0
    End Enum

    Public Enum EllipsisMode
        EllipsisEnd = 0
    End Enum

    Public Enum FlatStyleEx
        Flat = 0
    End Enum

    Public Enum LengthUnit
        [Byte] = 0
    End Enum

    ''' <summary>GcDate.HighlightText (GcTextBox.HighlightText is Boolean).</summary>
    Public Enum HighlightText
        All = 0
    End Enum

    ''' <summary>Action on an invalid value (Ctl_GcColorDate.orgInvalidValueAction).</summary>
    Public Enum ValueProcessOption
        Revert = 0
    End Enum

    ''' <summary>Shortcut-key component (Designer: New GcShortcut(components); passed to SetShortcuts).</summary>
    Public Class GcShortcut
        Inherits Component
        Public Sub New(ByVal container As IContainer)
        End Sub
    End Class

    ''' <summary>Base of the InputMan text editors. Vendor: MustInherit, derives (indirectly) from Control.</summary>
    Public MustInherit Class EditBase
        Inherits Control
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property AcceptsCrLf As CrLfMode
        Public Property ContentAlignment As ContentAlignment
        Public Property DisabledBackColor As Color
        Public Property DisabledForeColor As Color
        Public Property FlatStyle As FlatStyleEx
    End Class

    ''' <summary>Base of field-based editors (GcDate). Vendor: MustInherit.</summary>
    Public MustInherit Class FieldsEditorControl
        Inherits EditBase
    End Class

    ''' <summary>Text box (base of MiteRio.Ctl_GcCdBox).</summary>
    Public Class GcTextBox
        Inherits EditBase
        Public Sub New()
        End Sub
        Public Property AcceptsTabChar As TabCharMode
        Public Property AllowSpace As AllowSpace
        Public Property Ellipsis As EllipsisMode
        Public Property Format As String
        Public Property HighlightText As Boolean
        Public Property MaxLength As Integer
        Public Property MaxLengthUnit As LengthUnit
    End Class

    ''' <summary>Date editor (base of MiteRio.Ctl_GcColorDate).</summary>
    Public Class GcDate
        Inherits FieldsEditorControl
        Public Sub New()
        End Sub
        Public Property HighlightText As HighlightText
        Public Property PromptChar As Char
        Public Property Value As Nullable(Of DateTime)
    End Class

    ''' <summary>Item of a GcComboBox list (SelectedItem.Tag carries the code).</summary>
    Public Class ListItem
        Public Property Tag As Object
    End Class

    ''' <summary>GcComboBox.DropDown settings.</summary>
    Public Class DropDownSettings
        Public Property AllowResize As Boolean
    End Class

    ''' <summary>GcComboBox.ListDisabledItemStyle.</summary>
    Public Class ItemStyle
        Public Property BackColor As Color
        Public Property ForeColor As Color
    End Class

    ''' <summary>GcComboBox.ListHeaderPane.</summary>
    Public Class ListHeaderPane
        Public Property Visible As Boolean
    End Class

    ''' <summary>Combo box (base of MiteRio.Ctl_GcColorCombo).</summary>
    Public Class GcComboBox
        Inherits EditBase
        Public Sub New()
        End Sub
        Public ReadOnly Property DropDown As DropDownSettings
            Get
                Return Nothing
            End Get
        End Property
        Public Property DropDownStyle As ComboBoxStyle
        Public ReadOnly Property ListDisabledItemStyle As ItemStyle
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ListHeaderPane As ListHeaderPane
            Get
                Return Nothing
            End Get
        End Property
        Public Property SelectedItem As ListItem
    End Class

End Namespace
