' Com05 — ini-file and file-system helpers . Module: called unqualified from FRM_DL18_001.2.vb (Strict On),
' which does not import it.
Option Strict On
Option Explicit On

Imports System

Public Module Com05

    ''' <summary>Reads key from section of the ini file iniPath into value; 0 = found (FRM_DL18_001.2.vb:49).
    ''' value must be ByRef String (Strict On FRM_FK26_SEIQ.vb:62).</summary>
    Public Function Com05_IniGet(ByVal iniPath As String, ByVal section As String, ByVal key As String, ByRef value As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Writes key = value into section of the ini file (FRM_DL18_001.2.vb:207). Result never used.</summary>
    Public Function Com05_IniSet(ByVal iniPath As String, ByVal section As String, ByVal key As String, ByVal value As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Checks that a file exists; 0 = exists (FRM_DL18_001.3.vb:47). flag: meaning unknown (False passed).</summary>
    Public Function Com05_CheckFileExist(ByVal path As String, ByVal flag As Boolean) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Joins a folder and a file name into path (ByRef String: Strict On FRM_FK26_SEIQ.vb:836). Result never used.</summary>
    Public Function Com05_PathBuild(ByVal dir As String, ByVal fileName As String, ByRef path As String) As Integer
        Throw New NotImplementedException()
    End Function

End Module
