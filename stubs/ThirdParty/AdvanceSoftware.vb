' Stand-in (代替) for AdvanceSoftware VB-Report (namespace AdvanceSoftware.VBReport). Only the members that the
' code in src/ uses are declared; bodies are empty.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace Global.AdvanceSoftware.VBReport

    ''' <summary>CellReport.Report: document-level operations.</summary>
    Public Class ReportObject
        ''' <summary>Start a named document; the code passes 0 as the mode.</summary>
        Public Sub Start(ByVal mode As Integer, ByVal name As String)
        End Sub
        ''' <summary>Open the template file given by CellReport.FileName.</summary>
        Public Sub File()
        End Sub
        Public Sub [End]()
        End Sub
        Public Sub SavePdf(ByVal fileName As String)
        End Sub
    End Class

    ''' <summary>CellReport.Page: page-level operations (Page.Start is only called from the missing MakeNewPage*).</summary>
    Public Class PageObject
        Public Sub [End]()
        End Sub
    End Class

    ''' <summary>CellReport.Pdf: PDF output settings.</summary>
    Public Class PdfSettings
        Public Property EmbedFonts As String()
    End Class

    ''' <summary>Cell attributes (Attr.Format).</summary>
    Public Class CellAttr
        Public Property Format As String
    End Class

    ''' <summary>Result of CellReport.Cell(tag, x, y).</summary>
    Public Class CellObject
        Public Property Value As Object
        Public ReadOnly Property Attr As CellAttr
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>Arguments of CellReport.Error.</summary>
    Public Class ReportErrorEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub ReportErrorEventHandler(ByVal sender As Object, ByVal e As ReportErrorEventArgs)

    ''' <summary>Report document handed to a preview (GetDocument result).</summary>
    Public Class Document
    End Class

    ''' <summary>The Excel-template report component (Designer: New CellReport(components)).</summary>
    Public Class CellReport
        Inherits Component

        Public Sub New(ByVal container As IContainer)
        End Sub

        Public Property TemporaryPath As String
        Public Property FileName As String
        Public Property OverFit As Boolean
        Public ReadOnly Property Pdf As PdfSettings
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Report As ReportObject
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Page As PageObject
            Get
                Return Nothing
            End Get
        End Property

        Public Function Cell(ByVal tag As String, ByVal offsetX As Integer, ByVal offsetY As Integer) As CellObject
            Return Nothing
        End Function

        Public Function GetDocument(ByVal name As String) As Document
            Return Nothing
        End Function

        Public Event [Error] As ReportErrorEventHandler
    End Class

End Namespace
