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

    ''' <summary>
    ''' The CMS update that runs after a template import: the content conversion that the general
    ''' property UpdateCMSContentConvert (-1) asks for.
    ''' </summary>
    Public Class AutoUpdate
        ''' <summary>
        ''' Makes each layout's design from its designer section (Layouts.gbTransferLayoutContent) and
        ''' clears the request; without it set to -1 nothing is converted.
        ''' </summary>
        Public Sub gConvertContent(ByVal oClientInfo As ClientInfo)
            If DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='UpdateCMSContentConvert'") <> "-1" Then Exit Sub
            Dim rs As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "LayoutID,DesignerID", "tdCMSLayouts", "DesignerID<>0")
            Do While Not rs.EOF
                Layouts.gbTransferLayoutContent(oClientInfo, dorrador.BusinessTasks.PrintServices.Section.gsGetSectionXML(oClientInfo, 0, rs("DesignerID").lValue), rs("LayoutID").lValue)
                rs.MoveNext()
            Loop
            rs.Close()
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdGeneralProperties SET PropertyValue='0' WHERE PropertyName='UpdateCMSContentConvert'")
        End Sub
    End Class

    ''' <summary>The search-engine entries (tdCMSDirectPage) of the sites of this database.</summary>
    Public Class Sites
        ''' <summary>Writes one entry per site with a SearchEngineKey (SiteGroupID 0), replacing the old ones.</summary>
        Public Function gbSetSiteEntry(ByVal oClientInfo As ClientInfo) As Boolean
            Return gbSetDirectPages(oClientInfo, "tdCMSSites", "SiteID", "$ID$,0")
        End Function
    End Class

    ''' <summary>The search-engine entries (tdCMSDirectPage) of the site groups of this database.</summary>
    Public Class SiteGroups
        ''' <summary>Writes one entry per site group with a SearchEngineKey (SiteID 0), replacing the old ones.</summary>
        Public Function gbSetSiteGroupEntry(ByVal oClientInfo As ClientInfo) As Boolean
            Return gbSetDirectPages(oClientInfo, "tdCMSSiteGroups", "SiteGroupID", "0,$ID$")
        End Function
    End Class

    ''' <summary>
    ''' The CMS change log (tdCMSChangeLog) that a full template import starts anew: records changed
    ''' here (listed) and records kept out of imports (HasChanged set).
    ''' </summary>
    Public Module BaseUpdateTools
        ''' <summary>Takes the changed records (HasChanged not set) off the change log.</summary>
        Public Function gbResetChanges(ByVal oClientInfo As ClientInfo) As Boolean
            DataMethods2.glDBDelete(oClientInfo, "tdCMSChangeLog", "HasChanged=0")
            Return True
        End Function

        ''' <summary>Takes the records kept out of imports (HasChanged set) off the change log.</summary>
        Public Function gbResetBlocked(ByVal oClientInfo As ClientInfo) As Boolean
            DataMethods2.glDBDelete(oClientInfo, "tdCMSChangeLog", "HasChanged<>0")
            Return True
        End Function

        ''' <summary>
        ''' Replaces this database's entries of the table's kind (the key's column in tdCMSDirectPage not
        ''' 0) by one per record with a SearchEngineKey; sIDs gives SiteID,SiteGroupID.
        ''' </summary>
        Friend Function gbSetDirectPages(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sKeyField As String, ByVal sIDs As String) As Boolean
            Dim oParams As New QueryParams("Database", oClientInfo.oClientProperties.sCurrentDatabase(False))
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdCMSDirectPage WHERE DatabaseName=@Database AND " & sKeyField & "<>0", oParams)
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCMSDirectPage(PageName,CategoryPath,SiteID,SiteGroupID,DatabaseName,DirectCategoryName) " &
                "SELECT SearchEngineKey,NULL," & sIDs.Replace("$ID$", sKeyField) & ",@Database,DirectCategoryName FROM " & sTable & " WHERE SearchEngineKey<>''", oParams)
            Return True
        End Function
    End Module

End Namespace
