' FRM_COM01_Preview — print preview / direct print of a VB-Report document .
Option Strict On
Option Explicit On

Imports System

Public Class FRM_COM01_Preview
    Inherits System.Windows.Forms.Form

    ''' <summary>docName: document title; path: temp path (gstrMyTmpDirNm\docName); printerName: printer to use
    ''' (FRM_DL18_001.3.vb:281).</summary>
    Public Sub New(ByVal docName As String, ByVal path As String, ByVal printerName As String)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Sets the document to show/print (result of CellReport.GetDocument) (FRM_DL18_001.3.vb:283).</summary>
    Public Sub SetDocument(ByVal document As AdvanceSoftware.VBReport.Document)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Prints without showing the preview (FRM_DL18_001.3.vb:288).</summary>
    Public Sub PrintDirect()
        Throw New NotImplementedException()
    End Sub

End Class
