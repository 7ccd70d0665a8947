' MDL_FK26 — shared definitions of the FK26 billing family. Must not declare any name that
' MDL_FK26_SEIQ declares (unqualified uses would become ambiguous).
Option Strict On
Option Explicit On

Imports System

Public Module MDL_FK26

    ''' <summary>Closing type embedded into SQL as a number.</summary>
    Public Enum enmFk26SimeType
        Nomal = 0
    End Enum

End Module
