' FKCom — a GLOBAL namespace (not MiteRio.FKCom): a file has "Imports FKCom.Validate(Of
' FKCom.Com08Def.INPmode)", and an unresolved type argument in an Imports is an error (BC30002); the
' unresolved FKCom.Validate / FKCom.Db / FKCom.FKDef stay warnings (BC40056).
Option Strict On
Option Explicit On

Imports System

Namespace Global.FKCom

    Public NotInheritable Class Com01Def
        ''' <summary>Success code (qualified FKCom.Com01Def.C_RTN_NORMAL).</summary>
        Public Const C_RTN_NORMAL As Integer = 0
    End Class

    Public NotInheritable Class Com08Def
        ''' <summary>Input mode; only used as a type argument in an Imports. The member is a placeholder
        ''' (an Enum needs one member); no file uses it.</summary>
        Public Enum INPmode
            None = 0 ' placeholder, not used
        End Enum
    End Class

End Namespace
