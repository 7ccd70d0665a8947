' CtlDef — shared control definitions/helpers . "Imports MiteRio.CtlDef" (FRM_DL18_001.2.vb:5) and qualified
' uses. Module so that SetShortcuts resolves unqualified.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms

Public Module CtlDef

    ''' <summary>Background colour of read-only display fields (Color: Strict On FRM_FK26_SEIQ.vb:219).</summary>
    Public ReadOnly lockedBackColor As Color

    ''' <summary>True while a custom control's drop-down (combo/calendar) is open; the form then ignores
    ''' function keys (FRM_DL18_001.2.vb:226).</summary>
    Public Function GetCustomControlIsDroppedDown(ByVal ctl As Control) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Registers the standard shortcut keys of a form on a GcShortcut (FRM_DL18_001.2.vb:188).
    ''' Home module guessed (called unqualified from a file importing only FK01 and CtlDef).</summary>
    Public Sub SetShortcuts(ByVal frm As Form, ByVal shortcut As GrapeCity.Win.Editors.GcShortcut, ByVal target As Object, ByVal flag As Boolean)
        Throw New NotImplementedException()
    End Sub

End Module
