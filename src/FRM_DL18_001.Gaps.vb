' members of FRM_DL18_001 that no file in src defines (a partial file of the form is missing). Private nested
' types topPageType etc. are declared in FRM_DL18_001.8.vb.
Option Explicit On

Imports System
Imports System.Data

Partial Public Class FRM_DL18_001

    ''' <summary>Ends the current VB-Report page and starts a new invoice page of pageType on the template
    ''' sheet for m_nowDocNm ("請求書"/"請求書2", "_控" variants); sets m_design_meisaiCnt (26 or 34), resets
    ''' m_SeiqNow.cy/meisaiCnt, counts pageNo up and writes the header (Kagami also writes the payments and
    ''' site-total blocks). &lt; 0 = error (callers then stop without a message). Called 26 times
    ''' (FRM_DL18_001.5.vb:54-723, .6.vb:71, .7.vb:136-452, .8.vb:240).</summary>
    Private Function MakeNewPage(ByVal pageType As topPageType, ByVal tokskCd As String, ByVal genbaCd As String,
                                 ByVal tokskNm As String, ByVal genbaNm As String) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Starts page pageNo of the "合計請求書" (group summary) sheet for the member rows of a payment
    ''' group and writes its header; ends the previous page when pageNo &gt; 1. &lt; 0 = error (FRM_DL18_001.8.vb:297/305).</summary>
    Private Function MakeNewPage_GokeiSeq(ByVal pageNo As Integer, ByVal rows() As DataRow) As Integer
        Throw New NotImplementedException()
    End Function

End Class
