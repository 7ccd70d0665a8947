' KbnDef — classification enums ; only KbnDef.gyo_syu_fl.Normal is used.
Option Strict On
Option Explicit On

Imports System

Public Module KbnDef

    ''' <summary>Line kind of a sales line (GYO_SYU_FL).</summary>
    Public Enum gyo_syu_fl
        Normal = 0
    End Enum

End Module
