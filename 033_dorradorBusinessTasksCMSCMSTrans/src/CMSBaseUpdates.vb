Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml

Namespace Global.dorrador.BusinessTasks.CMS.CMSBaseUpdates

    ''' <summary>Layouts (tdCMSLayouts) designed in the print designer.</summary>
    Public Class Layouts
        ''' <summary>
        ''' Makes the layout's design (tdCMSLayouts.Design) from its designer section
        ''' (PrintServices.Section.gsGetSectionXML): a table with a row per section row and a cell
        ''' per field holding its content. A section without fields leaves the design as it is.
        ''' </summary>
        Public Shared Function gbTransferLayoutContent(ByVal oClientInfo As ClientInfo, ByVal sSectionXML As String, ByVal lLayoutID As Integer) As Boolean
            Dim oXML As New XmlDocument
            If sSectionXML = "" OrElse Not oXML.loadXML(sSectionXML) Then Return False
            If oXML.documentElement.selectSingleNode("wfSectionRow/wfSectionField") Is Nothing Then Return True
            Dim oHTML As New dorrador.Sys.Tools.FastString
            oHTML.bAppend("<TABLE>")
            For Each oRow As XmlNode In oXML.documentElement.selectNodes("wfSectionRow")
                oHTML.bAppend("<TR>")
                For Each oField As XmlNode In oRow.selectNodes("wfSectionField")
                    oHTML.bAppend("<TD")
                    For Each sAttribute As String In {"Colspan", "Rowspan", "Align", "VAlign", "Width", "Height"}
                        Dim sValue As String = oField.selectSingleNode(sAttribute).text.Trim()
                        If sValue <> "" Then oHTML.bAppend(" " & sAttribute.ToLower() & "=""" & sValue & """")
                    Next
                    oHTML.bAppend(">" & oField.selectSingleNode("Content").text & "</TD>")
                Next
                oHTML.bAppend("</TR>")
            Next
            oHTML.bAppend("</TABLE>")
            Return DataMethods2.gbUpdateMemo(oClientInfo, "tdCMSLayouts", "Design", oHTML.sString, "LayoutID=" & lLayoutID)
        End Function
    End Class

End Namespace
