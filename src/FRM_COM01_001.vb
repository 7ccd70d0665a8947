' FRM_COM01_001 — common base form of the entry/print screens (missing from src; also its Designer part).
' FRM_DL18_001 inherits it and its Designer manipulates the controls below. Only the members the existing
' files use are declared.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms

Public Class FRM_COM01_001
    Inherits System.Windows.Forms.Form

    ''' <summary>Function buttons F1..F12 of the footer (only F5..F11 are referenced). Values GUESS
    ''' (index = function-key number).</summary>
    Public Enum SyoriBtnIdxCom
        F5 = 5   ' GUESS
        F6 = 6   ' GUESS
        F7 = 7   ' GUESS
        F8 = 8   ' GUESS
        F9 = 9   ' GUESS
        F10 = 10 ' GUESS
        F11 = 11 ' GUESS
    End Enum

    ''' <summary>State set by SyoriBtnChg. Values GUESS.</summary>
    Public Enum SyoriBtnState
        CanUse = 0   ' GUESS
        OutOfUse = 1 ' GUESS
    End Enum

    ''' <summary>Title bar panel (docked top; holds lblFrmTitle and titleMenu).</summary>
    Friend WithEvents pnlTitle As Panel
    ''' <summary>Footer panel (docked bottom; holds the function buttons).</summary>
    Friend WithEvents pnlFoot As Panel
    ''' <summary>Main area panel; derived forms add their controls to it.</summary>
    Friend WithEvents pnl1 As Panel
    ''' <summary>Screen title label (derived Designer sets Text).</summary>
    Friend WithEvents lblFrmTitle As Label
    ''' <summary>Title menu (filled by FK01_SetTitleMenu; Items are ToolStripMenuItem).</summary>
    Friend WithEvents titleMenu As MenuStrip
    Friend WithEvents btnF5 As Button
    Friend WithEvents btnF6 As Button
    Friend WithEvents btnF7 As Button
    Friend WithEvents btnF8 As Button
    Friend WithEvents btnF9 As Button
    Friend WithEvents btnF10 As Button
    Friend WithEvents btnF11 As Button

    Public Sub New()
    End Sub

    ''' <summary>Enables/disables (and styles) the function button idx.</summary>
    Protected Sub SyoriBtnChg(ByVal idx As SyoriBtnIdxCom, ByVal state As SyoriBtnState)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Action of F5 (button click or key, only while enabled); overridden by derived forms.</summary>
    Protected Overridable Sub SubF5Syori()
    End Sub
    ''' <summary>Action of F6.</summary>
    Protected Overridable Sub SubF6Syori()
    End Sub
    ''' <summary>Action of F7.</summary>
    Protected Overridable Sub SubF7Syori()
    End Sub
    ''' <summary>Action of F8.</summary>
    Protected Overridable Sub SubF8Syori()
    End Sub
    ''' <summary>Action of F9.</summary>
    Protected Overridable Sub SubF9Syori()
    End Sub
    ''' <summary>Action of F10.</summary>
    Protected Overridable Sub SubF10Syori()
    End Sub
    ''' <summary>Action of F11.</summary>
    Protected Overridable Sub SubF11Syori()
    End Sub

End Class
