' MDL_FK26 — shared definitions of the FK26 billing family (missing from src). Must not declare any name that
' MDL_FK26_SEIQ declares (unqualified uses would become ambiguous).
Option Strict On
Option Explicit On

Imports System

Public Module MDL_FK26

    ''' <summary>Closing type embedded into SQL as a number (MDL_DL18_001.vb:1287).</summary>
    Public Enum enmFk26SimeType
        Nomal = 0 ' MDL_FK26_SEIQ.vb:997/1127 hard-code "H.SIME_TYPE = 0" for the same filter
    End Enum

End Module
