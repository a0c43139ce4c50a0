' Stand-in for the wfPrintTools COM library (Interop.wfPrintTools, DHTMLEditTools /
' DHTMLEditToolsClass), which measured the height of HTML text in an edit control and can't be
' had here. It keeps only the members the print engine calls and measures through 007
' wfSysHTMLTools: dCalculateTextHeight takes a width like "5cm" and returns the height in cm.
Namespace Interop.wfPrintTools

    Public Interface DHTMLEditTools
        Function bInitControl() As Boolean
        Function lGetDPI() As Integer
        Function dCalculateTextHeight(ByVal sHTML As String, ByVal sWidth As String, ByVal lDPI As Integer, ByVal lMode As Integer) As Double
    End Interface

    Public Class DHTMLEditToolsClass
        Implements DHTMLEditTools

        Public Function bInitControl() As Boolean Implements DHTMLEditTools.bInitControl
            Return True
        End Function

        Public Function lGetDPI() As Integer Implements DHTMLEditTools.lGetDPI
            Return 96
        End Function

        Public Function dCalculateTextHeight(ByVal sHTML As String, ByVal sWidth As String, ByVal lDPI As Integer, ByVal lMode As Integer) As Double Implements DHTMLEditTools.dCalculateTextHeight
            Dim cWidthMM As Decimal = Decimal.Parse(sWidth.Replace("cm", "").Replace(",", "."), Globalization.CultureInfo.InvariantCulture) * 10
            Return CDbl(wfSysHTMLTools.MeasureTools.gcGetHeighInMM(sHTML, cWidthMM)) / 10
        End Function
    End Class

End Namespace
