' the WebReport module (electronic-ledger upload; real module name unknown — "MDL_WebReport" is a guess). Its
' members are called unqualified from FRM_DL18_001.4.vb / .aspx.vb, so it must be a Module.
Option Strict On
Option Explicit On

Imports System

Public Module MDL_WebReport

    ''' <summary>Upload record passed to WRUploadProcess (FRM_DL18_001.4.vb:302-322).</summary>
    Public Structure gtypWRUploadData
        ''' <summary>Ledger kind ("tk").</summary>
        Public TKbn As String
        ''' <summary>Data number ("S" + closing date).</summary>
        Public DataNo As String
        ''' <summary>Slip number ("" here; max 255 bytes).</summary>
        Public DenNo As String
        ''' <summary>Slip date (closing date).</summary>
        Public DenYmd As String
        Public TorihikiskCd As String
        Public TorihikiskNm1 As String
        Public TorihikiskNm2 As String
        ''' <summary>Full path of the PDF to upload.</summary>
        Public FilePath As String
        Public PgId As String
        Public PgNm As String
        ''' <summary>Total amount of the document.</summary>
        Public GokeiKin As Decimal
        Public Inpman As String
        ''' <summary>Resets the fields (lower-case name as called at FRM_DL18_001.4.vb:303).</summary>
        Public Sub initialize()
            Throw New NotImplementedException()
        End Sub
    End Structure

    ''' <summary>WebReport DB connection (BeginTrans/Commit/RollBack/Close/Dispose; FRM_DL18_001.4.vb:133-437).</summary>
    Public gcnnWReport As Com01

    ''' <summary>Opens gcnnWReport (a new instance per call: callers Dispose it); 0 = OK (FRM_DL18_001.4.vb:39).</summary>
    Public Function ConnectToWebReportDB(ByRef errMsg As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Reads the WebReport contract information; 0 = OK (FRM_DL18_001.4.vb:48).</summary>
    Public Function GetWRKeiyakuInfo(ByRef errMsg As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Reads the storage (Azure) settings; 0 = OK (FRM_DL18_001.4.vb:57).</summary>
    Public Function GetWRAzureInfo(ByRef errMsg As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Looks up a WebReport user: 0 = existing user, 15 = not linked, &lt; 0 = error
    ''' (FRM_DL18_001.4.vb:74/162, .aspx.vb:127; callers pass an Object column value under Strict Off).</summary>
    Public Function GetWRUser(ByVal userName As String, ByRef errMsg As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Checks/creates the ledger (帳簿) history record of a document; 0 = OK (FRM_DL18_001.4.vb:176).</summary>
    Public Function ChoboRecordCheck(ByVal tKbn As String, ByVal wrTorihikisk As String, ByVal pgId As String, ByVal dataNo As String,
                                     ByVal pgNm As String, ByVal inpMan As String, ByRef errMsg As String, ByVal mode As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Uploads the file and registers it; 0 = OK (FRM_DL18_001.4.vb:326).</summary>
    Public Function WRUploadProcess(ByVal data As gtypWRUploadData, ByVal mode As Integer, ByVal wrTorihikisk As String,
                                    ByRef errMsg As String, ByVal mode2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function

End Module
