' Imports a CMS template into a target site group of the current database; the template is an XML
' export made of table nodes that hold RECORD elements. The main bExecute walks the table nodes
' twice. The first pass gives each record key of a table configured in tsCMSTransfer a target ID
' and caches it in the per-type collections. The second pass rewrites each record's key and
' reference fields through those caches, removes a clashing row and inserts the record, and hands
' DataView, Print and InfoPrint nodes to the data-view and print-section importers. Mappings are
' also stored in tdCMSTransferMapping under msTemplate, so bExecute must set msTemplate before any
' mapping lookup. Negative DataView and DesignerID values mark rows that are still being remapped
' and are turned positive again later.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Base.Main
Imports dorrador.Sys
Imports dorrador.Base
Imports dorrador.BusinessTasks
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataViews
Imports dorrador.BusinessTasks.TimeReports
Imports dorrador.FrontendSystem
Imports dorrador.Sys.FileObjects
Imports dorrador.BusinessTasks.Projects
Imports dorrador.BusinessTasks.Calendar
Imports dorrador.BusinessTasks.CMS
Imports dorrador.BusinessTasks.CMS.CMSBaseUpdates
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMSTools


''' <summary>
''' Holds the ID caches of one import run, so each bExecute call relies on a fresh instance or on
''' caches that still fit the same template and target database.
''' </summary>
Public Class ImportTemplate


    ''' <summary>
    ''' Maps "ID" plus an original ContentID to its target ContentID as a string. The first pass of
    ''' bExecute fills it through msGetMappingID, and msGetTransferID reads it.
    ''' </summary>
    Dim mcolContents As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Format cache keyed "ID" plus the original FormatID. A format that already exists in the
    ''' target maps to itself; any other format gets a new ID.
    ''' </summary>
    Dim mcolFormats As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Status cache keyed "ID" plus the original StatusID. It holds positive IDs only, because
    ''' negative status IDs are passed through unchanged everywhere.
    ''' </summary>
    Dim mcolStatus As New dorrador.Sys.Tools.Collection
    Dim mcolSites As New dorrador.Sys.Tools.Collection
    Dim mcolStyles As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Layout cache keyed "ID" plus the original LayoutID. Its values are the target LayoutIDs that
    ''' bExecute walks at the end to transfer each layout's print design.
    ''' </summary>
    Dim mcolLayouts As New dorrador.Sys.Tools.Collection
    Dim mcolSiteTypes As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Content-type cache. When content types are not copied, each original ID maps to itself. The
    ''' original main layout content type is never added to it.
    ''' </summary>
    Dim mcolContentTypes As New dorrador.Sys.Tools.Collection
    Dim mcolSiteGroups As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Filled lazily by msGetTransferID for MemberTypeID values as 1000 plus the mapped site type,
    ''' never in the first pass.
    ''' </summary>
    Dim mcolMemberTypes As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Filled lazily by msGetTransferID for MemberID values; each miss creates a new print section.
    ''' </summary>
    Dim mcolMembers As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Filled lazily by msGetTransferID; each unseen original ActionID gets the next
    ''' tdPrintFormsAction record ID.
    ''' </summary>
    Dim mcolActions As New dorrador.Sys.Tools.Collection


    ''' <summary>
    ''' Properties named "ID" plus the original content type ID, holding the target ID.
    ''' mbImportPrint uses them to rewrite content-type prefixes in print designs.
    ''' </summary>
    Dim moContentTypes As New DynamicObject
    ''' <summary>
    ''' Properties named "ID" plus the original LayoutID, holding the target LayoutID. mbImportPrint
    ''' uses them to rewrite "Design:" references in print designs.
    ''' </summary>
    Dim moLayouts As New DynamicObject

    ''' <summary>
    ''' Template name set at the start of the main bExecute; gsGetMappingID scopes every mapping row
    ''' read or written to it.
    ''' </summary>
    Dim msTemplate As String = String.Empty

    ''' <summary>
    ''' Loads the template's export.xml by name and runs the full import with content types copied.
    ''' Returns False when the file cannot be read.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, _
                             ByVal lTargetSiteGroupID As Integer, _
                             ByVal lMainLayoutContentTypeID As Integer, _
                             ByVal sTemplate As String) As Boolean

        ' Resolves the template's folder from tsCMSContentTemplates; an unknown name gives an
        ' empty path, and the load below then points at the base Templates folder.
        Dim sTemplatePath As String = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "TemplatePath", "tsCMSContentTemplates", "TemplateName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sTemplate), String.Empty, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Dim oXml As New dorrador.Sys.Xml.XmlDocument()


        ' The export is expected at
        ' <AppPath>\template\cms\System\Templates\<TemplatePath>\export.xml.
        oXml.load(oClientInfo.sAppPath + "\template\cms\System\Templates\" + sTemplatePath + "\export.xml")
        ' An empty document after load is treated as a missing or unreadable template; the error
        ' is reported through oClientInfo.oErrors.
        If oXml.xml.Length = 0 Then
            oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Template konnte nicht ermittelt werden!"))
            bExecute = False
            Exit Function
        Else
            ' Always passes True for bCopyContentTypes, so content types from the template become
            ' new target records rather than being reused by ID.
            bExecute = bExecute(oClientInfo, lTargetSiteGroupID, lMainLayoutContentTypeID, sTemplate, oXml, True)
        End If

    End Function

    ''' <summary>
    ''' Runs the import from an already loaded export document. It returns True only when it reaches
    ''' the end. Every GoTo myend leaves the result at its default of False, so rows written up to
    ''' that point stay in the database.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, _
                             ByVal lTargetSiteGroupID As Integer, _
                             ByVal lMainLayoutContentTypeID As Integer, _
                             ByVal sTemplate As String, _
                             ByVal oXml As dorrador.Sys.Xml.XmlDocument, _
                             ByVal bCopyContentTypes As Boolean) As Boolean


        Dim oFormat As New dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFormat
        Dim oRecord As XmlNode
        Dim oRecord2 As XmlNode
        Dim oCMSNode As XmlNode
        Dim oTableNode As XmlNode
        Dim oNode As XmlNode
        Dim bPrint As Boolean
        Dim bDataView As Boolean
        Dim bInfoPrint As Boolean
        Dim bMainInfo As Boolean
        Dim rs As Recordset
        Dim sKeyField As String
        Dim sSubKeyField As String
        Dim ary() As String
        Dim sTemp As String = String.Empty
        Dim sSubKeyValue As String
        Dim lViewID As Integer
        Dim lNewDataViewID As Integer
        Dim sParentGroupTree As String = String.Empty
        Dim lOldMainLayoutContentTypeID As Integer
        Dim lOldExpSiteGroupID As Integer
        Dim sErrDesc As String = String.Empty
        Dim sTempTable As String
        Dim sSubKey As String
        Dim sItem As String
        Dim sTempField As String
        Dim oXmlRecord As XmlDocument

        ' The target group's description is appended to imported descriptions by
        ' mChangeDescriptions, so copies of the same template in different groups can be told
        ' apart.
        Dim sTargetGroupDesc As String = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SiteGroupDesc", "tdCMSSiteGroups", "SiteGroupID=" & lTargetSiteGroupID)

        ' Must be set before any mapping call, because gsGetMappingID filters and writes
        ' tdCMSTransferMapping by this name.
        msTemplate = sTemplate
        ' Moves the tdPrintFormMembers record-ID counter to the highest MemberID in
        ' tdPrintFormsMemberContent, so print sections created during this import get IDs above
        ' that value.
        dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, "update tsRecordIDs set MaxRecordID=(select max(MemberID) from tdPrintFormsMemberContent) where tablename = 'tdPrintFormMembers'")

        oCMSNode = oXml.selectSingleNode("//CMSConfiguration")

        ' The main layout handling applies only when a target main layout content type is given.
        ' In that case the template's own main layout type is read, and it is redirected to
        ' lMainLayoutContentTypeID instead of being copied.
        If lMainLayoutContentTypeID > 0 Then
            If Not oCMSNode.selectSingleNode("//CMSConfiguration/CMSMainInfo/MainLayoutContentTypeID") Is Nothing Then
                lOldMainLayoutContentTypeID = glCInt(oCMSNode.selectSingleNode("//CMSConfiguration/CMSMainInfo/MainLayoutContentTypeID").text)
                ' Refuses the import when the target site group already contains the chosen main
                ' layout content type; nothing has been written yet apart from the record-ID
                ' counter above.
                If dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "ContentTypeID", "tdCMSSiteGroupContents", "SiteGroupID=" & lTargetSiteGroupID & " AND ContentTypeID=" & lMainLayoutContentTypeID) = True Then
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Hauptlayout wird bereits in der Seitengruppe verwendet und kann nicht ein weiteres Mal überschrieben werden!"))
                    GoTo myend
                End If
            Else
                ' Without the template's main layout ID, lOldMainLayoutContentTypeID stays 0, so
                ' no content type is treated as the main layout; the import continues after the
                ' log entry.
                dorrador.Sys.Tools.BasicFunctions.LogSysEvent("lOldMainLayoutContentTypeID konnte nicht ermittelt werden! (//CMSConfiguration/CMSMainInfo/MainLayoutContentTypeID)", "dorrador")
            End If
        End If

        ' The exported root site group's ID is kept, so the second pass can merge that group into
        ' the target group instead of creating it.
        If Not oCMSNode.selectSingleNode("//CMSConfiguration/CMSMainInfo/ExportSiteGroup") Is Nothing Then
            lOldExpSiteGroupID = glCInt(oCMSNode.selectSingleNode("//CMSConfiguration/CMSMainInfo/ExportSiteGroup").text)
        End If

        ' Clears earlier mappings of this template, so every original ID in this run is looked up
        ' or allocated afresh. Importing the same template twice therefore creates a second set of
        ' records.
        dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSTransferMapping", "TemplateName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sTemplate))

        ' First pass: only assigns target IDs and edits descriptions in the XML nodes; no records
        ' are inserted yet. The second pass needs every mapping ready before any reference is
        ' rewritten.
        For Each oTableNode In oCMSNode.childNodes()

            sTempTable = oTableNode.nodeName

            ' tsCMSTransfer describes each exportable table: its KeyField and the
            ' semicolon-separated lists of fields that refer to other ID types. A node without a
            ' row there is skipped in this pass.
            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                            "*", _
                            "tsCMSTransfer", _
                            "CMSTable=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sTempTable), , , _
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            For Each oNode In oTableNode.selectNodes("RECORD")

                If Not rs.EOF Then
                    sKeyField = rs("KeyField").sValue

                    sSubKeyValue = String.Empty

                    ' Records that lack the key element get neither a mapping nor a description
                    ' change.
                    oRecord2 = oNode.selectSingleNode(sKeyField)
                    If Not oRecord2 Is Nothing Then
                        Select Case sKeyField
                            Case "ContentID"
                                ' Kontrollieren ob Inhalt bereits verwendet. Falls ja den vorhandenen verwenden, ansonsten Insert
                                sSubKeyValue = msGetMappingID(oClientInfo, mcolContents, "tdCMSContents", sKeyField, oRecord2.text, True, True)


                            Case "FormatID"
                                ' A FormatID that already exists in the table named by this node
                                ' is kept as is, so shared formats are not duplicated. Only
                                ' unknown formats get a new ID.
                                If dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, _
                                                                             "*", _
                                                                             sTempTable, _
                                                                             sKeyField & "=" & dorrador.Sys.Data.DataTools.gsStr2Sql(oRecord2.text)) Then
                                    If Not mcolFormats.bItemExists("ID" & oRecord2.text) Then
                                        mcolFormats.Add(oRecord2.text, "ID" & oRecord2.text)
                                    End If
                                Else
                                    sSubKeyValue = msGetMappingID(oClientInfo, mcolFormats, "tdCMSFormats", sKeyField, oRecord2.text, True, True)
                                End If


                            Case "LayoutID"
                                sSubKeyValue = msGetMappingID(oClientInfo, mcolLayouts, "tdCMSLayouts", sKeyField, oRecord2.text, True, True)
                                ' The first mapping seen for an original layout is kept for the
                                ' print-design rewrite.
                                If Not moLayouts.bPropExists("ID" & oRecord2.text) Then
                                    moLayouts.Prop("ID" & oRecord2.text) = sSubKeyValue
                                End If

                            Case "SiteID"
                                sSubKeyValue = msGetMappingID(oClientInfo, mcolSites, "tdCMSSites", sKeyField, oRecord2.text, True, True)

                            Case "StyleID"
                                sSubKeyValue = msGetMappingID(oClientInfo, mcolStyles, "tdCMSStyles", sKeyField, oRecord2.text, True, True)

                            Case "SiteGroupID"
                                sSubKeyValue = msGetMappingID(oClientInfo, mcolSiteGroups, "tdCMSSiteGroups", sKeyField, oRecord2.text, True, True)

                            Case "SiteTypeID"
                                sSubKeyValue = msGetMappingID(oClientInfo, mcolSiteTypes, "tdCMSSiteTypes", sKeyField, oRecord2.text, True, True)

                            Case "StatusID"
                                ' Negative status IDs are kept unchanged in the result, e.g. -1
                                ' stays -1, and never enter mcolStatus.
                                If glCInt(oRecord2.text) < 0 Then
                                    sSubKeyValue = glCInt(oRecord2.text)
                                Else
                                    sSubKeyValue = msGetMappingID(oClientInfo, mcolStatus, "tdCMSStatus", sKeyField, oRecord2.text, True, True)
                                End If

                            Case "ContentTypeID"
                                ' With copying on, every content type except the template's main
                                ' layout type gets a target ID. With copying off, each type maps
                                ' to itself, so records point to existing target types.
                                If bCopyContentTypes Then
                                    If glCInt(oRecord2.text) <> lOldMainLayoutContentTypeID Then
                                        sSubKeyValue = msGetMappingID(oClientInfo, mcolContentTypes, "tdCMSContentTypes", sKeyField, oRecord2.text, True, True)
                                        ' A new ID equal to the old main layout ID would be caught
                                        ' by the main-layout text replacement in the second pass.
                                        ' The mapping is therefore dropped from the cache and the
                                        ' database and fetched again, which allocates a fresh
                                        ' record ID. Example: old main type 4 and type 9 mapped to
                                        ' 4, so type 9 is remapped to the next ID.
                                        If glCInt(sSubKeyValue) = lOldMainLayoutContentTypeID Then
                                            mcolContentTypes.Remove("ID" & oRecord2.text)
                                            dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSTransferMapping", "TableName=" & dorrador.Sys.Data.DataTools.gsStr2Sql("tdCMSContentTypes") & " AND OrigID=" & dorrador.Sys.Data.DataTools.gsStr2Sql(oRecord2.text) & " AND TemplateName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(msTemplate))
                                            sSubKeyValue = msGetMappingID(oClientInfo, mcolContentTypes, "tdCMSContentTypes", sKeyField, oRecord2.text, True, True)
                                        End If
                                        ' The first target ID recorded per original type is the
                                        ' one the print-design rewrite uses.
                                        If Not moContentTypes.bPropExists("ID" & oRecord2.text) Then
                                            moContentTypes.Prop("ID" & oRecord2.text) = sSubKeyValue
                                        End If
                                    End If
                                Else
                                    If glCInt(oRecord2.text) <> lOldMainLayoutContentTypeID Then
                                        If Not mcolContentTypes.bItemExists("ID" & oRecord2.text) Then
                                            mcolContentTypes.Add(oRecord2.text, "ID" & oRecord2.text)
                                        End If
                                    End If
                                End If


                            ' Event names are not IDs, so they are not mapped; msGetTransferID
                            ' later passes them through unchanged.
                            Case "EventName"
                                GoTo NextSubTable


                        End Select

NextSubTable:

                        ' Changes the node itself, so the serialized record built in the second
                        ' pass already carries the longer descriptions.
                        mChangeDescriptions(oNode, sTargetGroupDesc)

                    End If

                End If


            Next


        Next

        ' Second pass: rewrites and inserts records table by table in document order. Print nodes
        ' here look up layouts by their negated DesignerID, so layout records must come before
        ' Print nodes in the export.
        For Each oTableNode In oCMSNode.childNodes()

            sTempTable = oTableNode.nodeName

            ' Node names classify the special tables: "Print" followed by a designer ID,
            ' "DataView" in any case followed by a view ID, "InfoPrint" and "CMSMainInfo". Each of
            ' these skips the ordinary record import.
            bPrint = dorrador.Sys.Tools.StringFunctions.Left(oTableNode.nodeName, 5) = "Print"
            bDataView = dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(oTableNode.nodeName, 8)) = "DATAVIEW"
            bInfoPrint = oTableNode.nodeName = "InfoPrint"
            bMainInfo = oTableNode.nodeName = "CMSMainInfo"

            If Not bPrint And Not bDataView And Not bInfoPrint And Not bMainInfo Then

                rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                                "*", _
                                "tsCMSTransfer", _
                                "CMSTable=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sTempTable), , , _
                                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

                If Not rs.EOF Then
                    sKeyField = rs("KeyField").sValue
                    For Each oNode In oTableNode.selectNodes("RECORD")
                        oRecord2 = oNode.selectSingleNode(sKeyField)
                        ' A key whose integer value is 0 is neither mapped nor inserted.
                        If glCInt(oRecord2.text) = 0 Then
                        ElseIf oRecord2.text <> String.Empty Then
                            If sTempTable = "tdCMSContentTypes" Then
                                ' Content-type records are inserted only when types are copied and
                                ' the record is not the template's main layout type; otherwise the
                                ' target keeps its own types.
                                If Not (glCInt(oRecord2.text) <> lOldMainLayoutContentTypeID AndAlso bCopyContentTypes) Then
                                    GoTo myNext1
                                End If
                            End If
                            ' Reads the mapping built in the first pass; a key missing from the
                            ' cache gives an empty string.
                            sSubKeyValue = msGetTransferID(oClientInfo, sKeyField, oRecord2.text)
                            sSubKeyField = rs("SubKeyField").sValue
                            ' Builds extra delete criteria from the SubKeyField list. Example:
                            ' "SiteID;Lang" with SiteID 12 mapped to 57 adds " AND SiteID = " plus
                            ' quoted 57, then " AND Lang = " plus the unchanged quoted Lang value,
                            ' because unknown key types keep their value here.
                            ary = dorrador.Sys.Tools.StringFunctions.Split(sSubKeyField, ";")
                            sSubKey = String.Empty
                            For Each sItem In ary
                                If sItem <> String.Empty Then
                                    sSubKey = sSubKey & " AND " & sItem & " = " & dorrador.Sys.Data.DataTools.gsStr2Sql(msGetTransferID(oClientInfo, sItem, oNode.selectSingleNode(sItem).text, True))
                                End If
                            Next

                            sTempField = rs("CMSInfoFields").sValue

                            ' Runs before oNode.xml is read, because it edits the node's text in
                            ' place and the changes must reach the serialized record.
                            mReplaceCMSInfoField(oClientInfo, sTempField, oNode)

                            sTemp = oNode.xml

                            ' IDs are replaced as text in the serialized record: the exact element
                            ' "<Key>old</Key>" becomes "<Key>new</Key>", and this repeats for each
                            ' reference field list below.
                            sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sKeyField & ">" & oRecord2.text & "</" & sKeyField & ">", "<" & sKeyField & ">" & sSubKeyValue & "</" & sKeyField & ">")


                            ' Link and menu records keep IDs of several types in one column; the
                            ' type column decides which cache applies.
                            sTemp = msReplaceSpecial(oClientInfo, oNode, sTempTable, sTemp)

                            sTempField = rs("LayoutFields").sValue
                            sTemp = msReplaceField(oClientInfo, "LayoutID", sTempField, oNode, sTemp)
                            sTempField = rs("FormatFields").sValue
                            sTemp = msReplaceField(oClientInfo, "FormatID", sTempField, oNode, sTemp)
                            sTempField = rs("ContentFields").sValue
                            sTemp = msReplaceField(oClientInfo, "ContentID", sTempField, oNode, sTemp)
                            sTempField = rs("StatusFields").sValue
                            sTemp = msReplaceField(oClientInfo, "StatusID", sTempField, oNode, sTemp)
                            sTempField = rs("SiteFields").sValue
                            sTemp = msReplaceField(oClientInfo, "SiteID", sTempField, oNode, sTemp)
                            sTempField = rs("StyleFields").sValue
                            sTemp = msReplaceField(oClientInfo, "StyleID", sTempField, oNode, sTemp)
                            sTempField = rs("SiteGroupFields").sValue
                            sTemp = msReplaceField(oClientInfo, "SiteGroupID", sTempField, oNode, sTemp)
                            sTempField = rs("SiteTypeFields").sValue
                            sTemp = msReplaceField(oClientInfo, "SiteTypeID", sTempField, oNode, sTemp)

                            ' A record that refers to the template's main layout type by a
                            ' ContentTypeID element is pointed at the chosen target main layout.
                            ' The ContentTypeFields list is then not applied to that record.
                            If dorrador.Sys.Tools.StringFunctions.InStr(-1, sTemp, "<ContentTypeID>" & lOldMainLayoutContentTypeID & "</ContentTypeID>") > 0 Then
                                sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<ContentTypeID>" & lOldMainLayoutContentTypeID & "</ContentTypeID>", "<ContentTypeID>" & lMainLayoutContentTypeID & "</ContentTypeID>")
                            Else
                                sTempField = rs("ContentTypeFields").sValue
                                sTemp = msReplaceField(oClientInfo, "ContentTypeID", sTempField, oNode, sTemp)
                            End If


                            If sTempTable <> "tdCMSSiteGroups" Then

                                ' Stores the layout's DesignerID negated, e.g. 15 becomes -15. The
                                ' print import later finds the layout by -15 to create its new
                                ' section and then writes the new DesignerID over it.
                                If sTempTable = "tdCMSLayouts" Then
                                    oRecord = oNode.selectSingleNode("DesignerID")
                                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<DesignerID>" & oRecord.text & "</DesignerID>", "<DesignerID>" & "-" & oRecord.text & "</DesignerID>")
                                End If

                                ' gbInsertFromXML is given a RECORDSET element wrapping the single
                                ' RECORD.
                                sTemp = "<RECORDSET>" & sTemp & "</RECORDSET>"

                                oXmlRecord = New dorrador.Sys.Xml.XmlDocument
                                oXmlRecord.loadXML(sTemp)

                                ' Deletes any row already holding the new key and subkey values,
                                ' so a repeated insert replaces it instead of clashing.
                                dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, sTempTable, sKeyField & "=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sSubKeyValue) & sSubKey)

                                ' On failure the negated DataView markers are made positive again
                                ' before stopping. Records inserted so far stay.
                                If Not dorrador.Sys.Data.DataTools.gbInsertFromXML(oClientInfo, sTempTable, oXmlRecord.selectSingleNode("RECORDSET")) Then
                                    oClientInfo.LogSysEvent("Fehler CMS Import - " & sTempTable & ":" & sSubKeyValue)
                                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-DataView", "DataView<0")
                                    GoTo myend
                                End If

                            Else
                                ' Site groups are not inserted like the other tables; they are
                                ' merged into the target group or created through the group-tree
                                ' API, so their place in the hierarchy is built in the target.
                                Dim sSQL As String = String.Empty

                                oXmlRecord = New dorrador.Sys.Xml.XmlDocument
                                oXmlRecord.loadXML(sTemp)

                                Dim oDynObj As New DynamicObject
                                Dim rsTargetGrp As Recordset
                                ' The "1=2" condition returns no rows, only the table's columns,
                                ' which serve as the field template for the update expression.
                                rsTargetGrp = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdCMSSiteGroups WHERE 1=2")

                                ' oXmlRecord's root is the RECORD itself here, because sTemp was
                                ' not wrapped in RECORDSET; each child becomes one property named
                                ' after the field.
                                For Each oRecord2 In oXmlRecord.documentElement.childNodes
                                    oDynObj.Prop(oRecord2.nodeName) = oRecord2.text
                                Next

                                Dim lSiteGroupID As Integer
                                lSiteGroupID = glCInt(oNode.selectSingleNode("SiteGroupID").text)

                                sSubKeyValue = msGetTransferID(oClientInfo, "SiteGroupID", lSiteGroupID)

                                ' The exported root group is not created. Contents already
                                ' inserted under its mapped ID are moved to the target group, and
                                ' the target group's fields are updated from the record.
                                ' SiteGroupDesc and CheckRights are removed from the column
                                ' template first, so the update leaves them out.
                                If lOldExpSiteGroupID = lSiteGroupID Then
                                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSSiteGroupContents", "SiteGroupID=" & lTargetSiteGroupID, "SiteGroupID=" & sSubKeyValue)
                                    rsTargetGrp.Fields.Remove("SiteGroupDesc")
                                    rsTargetGrp.Fields.Remove("CheckRights")
                                    dorrador.Sys.Data.DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynObj, rsTargetGrp, "SiteGroupTree,SiteGroupID", sSQL)
                                    oDynObj.gbClear()
                                    rsTargetGrp.Close()
                                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSSiteGroups", sSQL, "SiteGroupID=" & lTargetSiteGroupID)
                                ElseIf dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & sSubKeyValue) = "" Then

                                    Dim sNew As String = String.Empty
                                    Dim sTargetGroupTree As String = String.Empty
                                    Dim lActualGroupID As Integer = 0
                                    Dim lTargetGroupID As Integer = 0
                                    Dim sSelect As String = String.Empty

                                    dorrador.Sys.Data.DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynObj, rsTargetGrp, "SiteGroupTree,SiteGroupID", sSQL)
                                    oDynObj.gbClear()
                                    rsTargetGrp.Close()

                                    sNew = oNode.selectSingleNode("SiteGroupTree").text
                                    ' sTargetGroupTree holds the record's SiteGroupDesc and
                                    ' becomes the description of the inserted row.
                                    sTargetGroupTree = oNode.selectSingleNode("SiteGroupDesc").text
                                    If sNew <> "" Then
                                        ' Drops the last five characters to get the parent's tree,
                                        ' e.g. "0000100002" gives "00001".
                                        sParentGroupTree = dorrador.Sys.Tools.StringFunctions.Left(sNew, sNew.Length - 5)
                                    End If

                                    ' Finds the exported group with that parent tree. A child of
                                    ' the exported root goes under the target group; any other
                                    ' child goes under the mapped ID of its parent.
                                    For Each oRecord2 In oTableNode.selectNodes("RECORD")

                                        If oRecord2.selectSingleNode("SiteGroupTree").text = sParentGroupTree Then
                                            lActualGroupID = glCInt(oRecord2.selectSingleNode("SiteGroupID").text)
                                            If lActualGroupID = lOldExpSiteGroupID Then
                                                lTargetGroupID = lTargetSiteGroupID
                                            Else
                                                lTargetGroupID = glCInt(msGetTransferID(oClientInfo, "SiteGroupID", lActualGroupID))
                                            End If
                                            Exit For
                                        End If

                                    Next

                                    ' When no parent is found, e.g. for a top-level group, the
                                    ' group is placed under the target site group.
                                    If lTargetGroupID = 0 Then
                                        lTargetGroupID = lTargetSiteGroupID
                                    End If

                                    ' A bare row with ID and description is inserted first, so the
                                    ' field update and gbInsertGroupTree below have a row to act
                                    ' on.
                                    If Not gbDBExists(oClientInfo, _
                                                  "SiteGRoupID", _
                                                  "tdCMSSiteGroups", _
                                                  "SiteGroupID=" & sSubKeyValue) Then

                                        sSelect = "INSERT tdCMSSiteGroups(SiteGroupID,SiteGroupDesc) VALUES($1$,$2$)"
                                        sSelect = dorrador.Sys.Tools.StringFunctions.Replace(sSelect, "$1$", sSubKeyValue)
                                        sSelect = dorrador.Sys.Tools.StringFunctions.Replace(sSelect, "$2$", dorrador.Sys.Data.DataTools.gsStr2Sql(sTargetGroupTree))

                                        glDBExecute(oClientInfo, sSelect)

                                    End If

                                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSSiteGroups", sSQL, "SiteGroupID=" & sSubKeyValue)

                                    ' Links the new group below lTargetGroupID in the
                                    ' CMSSiteGroups tree; sErrDesc receives the error text and the
                                    ' result is not checked.
                                    Call dorrador.BusinessTasks.Base.General.GroupTreesT.gbInsertGroupTree(oClientInfo, _
                                                                         "CMSSiteGroups", _
                                                                         lTargetGroupID, _
                                                                         sSubKeyValue, _
                                                                         3, _
                                                                         sErrDesc)


                                End If


                            End If

                        Else
                            ' Leerer Key
                        End If

myNext1:

                    Next
                End If

            ElseIf bDataView Then

                ' Takes the old view ID from the node name after its first eight characters, e.g.
                ' "DataView42" gives 42.
                lViewID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(oTableNode.nodeName, 9))

                ' Each imported view gets a fresh tsUserDataViews ID, so views are never
                ' overwritten.
                lNewDataViewID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViews")

                ' On failure the result is set to False, the negated markers are restored and the
                ' import stops.
                If Not dorrador.Sys.DataViews.DataViewTools.gbImportDataView(oClientInfo, lNewDataViewID, oTableNode.xml) Then
                    bExecute = False
                    oClientInfo.LogSysEvent("Fehler CMS Import - DataView_alt:" & lViewID & " Neu:" & lNewDataViewID)
                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-DataView", "DataView<0")
                    GoTo myend
                Else
                    ' Points data views of this template's transferred site types from the old
                    ' view ID to the new one, stored negated. A later view whose old ID equals
                    ' this new ID therefore cannot match the same rows again. The SET text carries
                    ' a FROM clause with joins that restricts the update to site types mapped for
                    ' this template.
                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-" & lNewDataViewID & " FROM tdCMSDataViews inner join tdCMSSiteTypes on tdCMSDataViews.SiteTypeID = tdCMSSiteTypes.SiteTypeID inner join tdCMSTransferMapping on tdCMSTransferMapping.TransferID = tdCMSSiteTypes.SiteTypeID", "DataView=" & lViewID & " and TemplateName= " & dorrador.Sys.Data.DataTools.gsStr2Sql(sTemplate) & " and TableName='tdCMSSiteTypes'")
                End If

            End If

            ' Called for every node and returns True when the node is neither Print nor InfoPrint.
            ' A False result ends the import.
            If Not mbImportPrint(oClientInfo, oTableNode, bPrint, bInfoPrint) Then
                GoTo myend
            End If

        Next

        'import images manually because they differ from content to content
        Dim sImageTemplatePath As String = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "TemplatePath", "tsCMSContentTemplates", "TemplateName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sTemplate), String.Empty, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' Falls back to the template name as folder name when tsCMSContentTemplates has no path.
        If sImageTemplatePath = String.Empty Then
            sImageTemplatePath = sTemplate
        End If
        mCopyImages(oClientInfo, sImageTemplatePath)

        ' Turns every negated DataView marker positive, which finishes the remapping started
        ' above.
        dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-DataView", "DataView<0")

        ' Called with the CacheLayout column of tdCMSLayouts and empty value and criteria
        ' arguments.
        dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, _
                                     "tdCMSLayouts", _
                                     "CacheLayout", _
                                     "", _
                                     "")

        'PrintDesign für alle übertragenen Layouts kopieren
        Dim sSection As String
        Dim lDesgnSectionID As Integer
        ' Iterates the cache values, i.e. target LayoutIDs. Each layout's DesignerID, already
        ' replaced by mbImportPrint, selects the print section whose XML is handed to
        ' gbTransferLayoutContent.
        For Each sTargetDesignerID As String In mcolLayouts
            lDesgnSectionID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DesignerID", "tdCMSLayouts", "LayoutID=" & sTargetDesignerID, 0)
            sSection = dorrador.BusinessTasks.PrintServices.Section.gsGetSectionXML(oClientInfo, 0, lDesgnSectionID)
            dorrador.BusinessTasks.CMS.CMSBaseUpdates.Layouts.gbTransferLayoutContent(oClientInfo, sSection, glCInt(sTargetDesignerID))
        Next

        ' Errors while saving the format file are ignored and do not fail the import.
        Try
            oFormat.bSaveFormatFile(oClientInfo)
        Catch ex As Exception

        End Try

        ' Runs after all views are imported and remapped; it is called with an empty second
        ' argument.
        dorrador.FrontendSystem.DataView.DataViewTools.bDeleteUnused(oClientInfo, "")

        ' Reached only when no step jumped to myend.
        bExecute = True

' Error exits land here with the result still False, except the DataView failure, which sets it
' explicitly.
myend:

    End Function

    ''' <summary>
    ''' Returns the target ID for an original ID, looking first in the given cache, then in
    ''' tdCMSTransferMapping through gsGetMappingID, which may allocate a new ID. Example: orig "17"
    ''' not cached gives, say, new ID "230", which is cached as "ID17" and then returned again for
    ''' later calls.
    ''' </summary>
    Private Function msGetMappingID(ByVal oClientinfo As ClientInfo, _
                                    ByVal oCollection As dorrador.Sys.Tools.Collection, _
                                    ByVal sTableName As String, _
                                    ByVal sPKField As String, _
                                    ByVal sOrigID As String, _
                                    ByVal bGetNewRecordID As Boolean, _
                                    ByVal bAddNewToCollection As Boolean) As String

        msGetMappingID = String.Empty

        If oCollection.bItemExists("ID" & sOrigID) Then
            msGetMappingID = oCollection.Item("ID" & sOrigID)
        Else
            ' "0" means no reference and maps to itself without a database lookup or a new ID.
            If sOrigID <> "0" Then
                msGetMappingID = gsGetMappingID(oClientinfo, sTableName, sPKField, sOrigID, bGetNewRecordID)
            Else
                msGetMappingID = sOrigID
            End If

            ' Caches even an empty result from gsGetMappingID, so the same original ID is not
            ' looked up again in this run.
            If bAddNewToCollection Then
                oCollection.Add(msGetMappingID, "ID" & sOrigID)
            End If
        End If

    End Function

    ''' <summary>
    ''' Strict form: key types without their own case map to an empty string.
    ''' </summary>
    Private Function msGetTransferID(ByVal oClientInfo As ClientInfo, _
                                     ByVal sKey As String, _
                                     ByVal sValue As String) As String

        Return msGetTransferID(oClientInfo, sKey, sValue, False)

    End Function

    ''' <summary>
    ''' Translates an original ID of the given key type into its target ID, using the caches filled
    ''' in bExecute's first pass. Member types, members and actions are created on first use. Any
    ''' lookup that throws, such as a missing cache key, yields an empty string; an empty value also
    ''' returns empty.
    ''' </summary>
    Private Function msGetTransferID(ByVal oClientInfo As ClientInfo, _
                                     ByVal sKey As String, _
                                     ByVal sValue As String, _
                                     ByVal bValueasDefault As Boolean) As String

        Dim lTemp As Integer
        Dim rs As Recordset
        Dim sTemp As String

        If sValue = String.Empty Then
            msGetTransferID = String.Empty
        Else
            Try
                Select Case sKey
                    Case "ContentID"
                        msGetTransferID = mcolContents.Item("ID" & sValue)

                    Case "FormatID"
                        msGetTransferID = mcolFormats.Item("ID" & sValue)

                    Case "LayoutID"
                        msGetTransferID = mcolLayouts.Item("ID" & sValue)

                    Case "SiteID"
                        Try
                            msGetTransferID = mcolSites.Item("ID" & sValue)
                        Catch ex As Exception
                            msGetTransferID = ""
                        End Try

                    Case "SiteTypeID"
                        msGetTransferID = mcolSiteTypes.Item("ID" & sValue)

                    Case "StyleID"
                        msGetTransferID = mcolStyles.Item("ID" & sValue)

                    Case "StatusID"
                        ' Negative status IDs are kept as they are, matching the first pass.
                        If glCInt(sValue) < 0 Then
                            msGetTransferID = sValue
                        Else
                            msGetTransferID = mcolStatus.Item("ID" & sValue)
                        End If


                    Case "EventName"
                        msGetTransferID = sValue

                    Case "SiteGroupID"
                        Try
                            msGetTransferID = mcolSiteGroups.Item("ID" & sValue)
                        Catch ex As Exception
                            msGetTransferID = ""
                        End Try

                    Case "SiteTypeID"
                        msGetTransferID = mcolSiteTypes.Item("ID" & sValue)

                    Case "ContentTypeID"
                        msGetTransferID = mcolContentTypes.Item("ID" & sValue)

                    ' Member type IDs are built as 1000 plus a site type ID. The site type part is
                    ' mapped and the 1000 added back, e.g. "1005" becomes site type 5, mapped to
                    ' 40, giving "1040". That value is cached under the original string.
                    Case "MemberTypeID"
                        Try
                            msGetTransferID = mcolMemberTypes.Item("ID" & sValue)
                        Catch ex As Exception

                            lTemp = glCInt(sValue)
                            ' Values up to 1000 are used directly as the site type ID before
                            ' mapping.
                            If lTemp > 1000 Then
                                lTemp = lTemp - 1000
                            End If

                            lTemp = glCInt(mcolSiteTypes.Item("ID" & lTemp)) + 1000

                            mcolMemberTypes.Add(lTemp, "ID" & sValue)

                            msGetTransferID = gsCStr(lTemp)
                        End Try


                    ' On a miss, finds the layout that the second pass stored with DesignerID set
                    ' to the negated original, and creates a new print section named after its
                    ' site type. The section's member type is 1000 plus that target SiteTypeID,
                    ' the same form used for MemberTypeID.
                    Case "MemberID"
                        Try
                            msGetTransferID = mcolMembers.Item("ID" & sValue)
                        Catch ex As Exception

                            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                                "DesignerID,SiteTypeDesc ,s.SiteTypeID", _
                                "tdcmsLayouts as l inner Join tdCMSSiteTypes as s on l.SiteTypeID = s.SiteTypeID", _
                                "DesignerID=-" & sValue)

                            ' This runs only after the layout records are inserted, otherwise the
                            ' recordset has no row to read.
                            sTemp = gsCStr(dorrador.BusinessTasks.PrintServices.Section.glCreateNewSection(oClientInfo, _
                                                              rs("SiteTypeDesc").sValue, _
                                                              1000 + rs("SiteTypeID").lValue))
                            mcolMembers.Add(sTemp, "ID" & sValue)
                            msGetTransferID = sTemp

                        End Try


                    Case "ActionID"
                        Try
                            msGetTransferID = mcolActions.Item("ID" & sValue)
                        Catch ex As Exception

                            ' Each unseen action gets a fresh record ID; the action row itself is
                            ' inserted later by mbImportPrint.
                            sTemp = gsCStr(dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPrintFormsAction"))
                            mcolActions.Add(sTemp, "ID" & sValue)
                            msGetTransferID = sTemp

                        End Try

                    Case Else
                        ' With bValueasDefault, an unknown key type keeps its original value,
                        ' which is how subkey fields and non-ID columns survive.
                        If bValueasDefault Then
                            msGetTransferID = sValue
                        Else
                            msGetTransferID = ""
                        End If
                End Select
            Catch ex As Exception
                msGetTransferID = ""
            End Try

        End If

    End Function

    'replace fieldentries by actual IDs
    Private Function msReplaceField(ByVal oClientInfo As ClientInfo, _
                                    ByVal sKey As String, _
                                    ByVal sFields As String, _
                                    ByVal oNode As XmlNode, _
                                    ByVal sTemp As String) As String

        Dim ary() As String
        Dim oNode2 As XmlNode
        Dim sSubKeyValue As String

        If sFields <> "" Then

            ary = dorrador.Sys.Tools.StringFunctions.Split(sFields, ";")

            For Each sItem As String In ary

                oNode2 = oNode.selectSingleNode(sItem)

                If Not oNode2 Is Nothing Then
                    sSubKeyValue = msGetTransferID(oClientInfo, sKey, oNode2.text)
                    ' Replaces every occurrence of that exact element text in the record, not only
                    ' the first.
                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sItem & ">" & oNode2.text & "</" & sItem & ">", "<" & sItem & ">" & sSubKeyValue & "</" & sItem & ">")
                End If

            Next

        End If

        msReplaceField = sTemp

    End Function

    ''' <summary>
    ''' Rewrites status IDs inside "$CMSInfo:Status_n" and "$CMSInfo:temp_Status_n" tokens in the
    ''' text of each listed field, changing the XML node in place. The same token logic as
    ''' msReplaceCMSInfoField is applied per field, so the node's serialized form carries the new
    ''' IDs.
    ''' </summary>
    Private Sub mReplaceCMSInfoField(ByVal oClientInfo As ClientInfo, _
                                     ByVal sFields As String, _
                                     ByVal oNode As XmlNode)

        Dim ary() As String
        Dim sItem As String
        Dim lPosStart As Integer
        Dim lPosend As Integer
        Dim sTempField As String
        Dim oNode2 As XmlNode
        Dim bEnd As Boolean
        Dim lStatusID As Integer
        Dim sStatusID As String
        Dim sTemplate As String
        Dim sCMSInfoFieldname As String

        If sFields <> "" Then

            ary = dorrador.Sys.Tools.StringFunctions.Split(sFields, ";")

            For Each sItem In ary

                oNode2 = oNode.selectSingleNode(sItem)

                If Not oNode2 Is Nothing Then
                    ' sTemplate mirrors the field text, so that the search continues on the text
                    ' after earlier tokens were rewritten.
                    sTemplate = oNode2.text

                    bEnd = False
                    lPosend = 0

                    While bEnd = False


                        ' The search resumes at the previous closing "$", so each token is visited
                        ' once.
                        lPosStart = dorrador.Sys.Tools.StringFunctions.InStr(lPosend, sTemplate, "$CMSInfo:", True)
                        If lPosStart > 0 Then
                            lPosend = dorrador.Sys.Tools.StringFunctions.InStr(lPosStart + 1, sTemplate, "$", True)
                            ' Extracts the text between "$CMSInfo:" and the next "$"; the part
                            ' before the first ";" names the info field.
                            sTempField = dorrador.Sys.Tools.StringFunctions.Mid(sTemplate, lPosStart + dorrador.Sys.Tools.StringFunctions.Len("$CMSInfo:"), lPosend - lPosStart - dorrador.Sys.Tools.StringFunctions.Len("$CMSInfo:"))

                            Dim tempArray() As String
                            tempArray = dorrador.Sys.Tools.StringFunctions.Split(sTempField, ";")

                            sCMSInfoFieldname = tempArray(0)

                            If dorrador.Sys.Tools.StringFunctions.Left(sCMSInfoFieldname, 7) = "Status_" Then
                                lStatusID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(sCMSInfoFieldname, 8))
                            Else
                                lStatusID = 0
                            End If

                            If lStatusID <> 0 Then
                                sStatusID = msGetTransferID(oClientInfo, "StatusID", lStatusID)
                                ' Rewritten tokens are marked "$CMSInfoTransfer:" so they no
                                ' longer match "$CMSInfo:". A new ID that equals another old ID is
                                ' therefore not mapped a second time. Both the ";" and "$"
                                ' terminators are covered.
                                oNode2.text = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Tools.StringFunctions.Replace(oNode2.text, "$CMSInfo:" & "Status_" & lStatusID & ";", "$CMSInfoTransfer:Status_" & sStatusID & ";"), "$CMSInfo:" & "Status_" & lStatusID & "$", "$CMSInfoTransfer:Status_" & sStatusID & "$")
                                sTemplate = oNode2.text
                            End If

                            If dorrador.Sys.Tools.StringFunctions.Left(sCMSInfoFieldname, 12) = "temp_Status_" Then
                                lStatusID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(sCMSInfoFieldname, 13))
                            Else
                                lStatusID = 0
                            End If

                            If lStatusID <> 0 Then
                                sStatusID = msGetTransferID(oClientInfo, "StatusID", lStatusID)
                                oNode2.text = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Tools.StringFunctions.Replace(oNode2.text, "$CMSInfo:" & "temp_Status_" & lStatusID & ";", "$CMSInfoTransfer:temp_Status_" & sStatusID & ";"), "$CMSInfo:" & "temp_Status_" & lStatusID & "$", "$CMSInfoTransfer:temp_Status_" & sStatusID & "$")
                                sTemplate = oNode2.text
                            End If


                        Else
                            bEnd = True
                        End If

                    End While

                    ' After all tokens are mapped, the markers go back to "$CMSInfo:", e.g.
                    ' "$CMSInfo:Status_5$" with 5 mapped to 12 ends as "$CMSInfo:Status_12$".
                    oNode2.text = dorrador.Sys.Tools.StringFunctions.Replace(oNode2.text, "$CMSInfoTransfer:Status_", "$CMSInfo:Status_", True)
                    oNode2.text = dorrador.Sys.Tools.StringFunctions.Replace(oNode2.text, "$CMSInfoTransfer:temp_Status_", "$CMSInfo:temp_Status_", True)

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' String form of mReplaceCMSInfoField for a whole print design: it maps status IDs in
    ''' "$CMSInfo:Status_n" and "$CMSInfo:temp_Status_n" tokens and returns the rewritten text.
    ''' lPosend starts at its default of 0 for the first search.
    ''' </summary>
    Private Function msReplaceCMSInfoField(ByVal oClientInfo As ClientInfo, _
                                           ByVal sHTML As String) As String

        Dim ary() As String
        Dim lPosStart As Integer
        Dim lPosend As Integer
        Dim sTempField As String
        Dim bEnd As Boolean = False
        Dim lStatusID As Integer
        Dim sStatusID As String
        Dim sCMSInfoFieldname As String

        While bEnd = False

            lPosStart = dorrador.Sys.Tools.StringFunctions.InStr(lPosend, sHTML, "$CMSInfo:", True)
            If lPosStart > 0 Then
                lPosend = dorrador.Sys.Tools.StringFunctions.InStr(lPosStart + 1, sHTML, "$", True)
                sTempField = dorrador.Sys.Tools.StringFunctions.Mid(sHTML, lPosStart + dorrador.Sys.Tools.StringFunctions.Len("$CMSInfo:"), lPosend - lPosStart - dorrador.Sys.Tools.StringFunctions.Len("$CMSInfo:"))

                ary = dorrador.Sys.Tools.StringFunctions.Split(sTempField, ";")
                sCMSInfoFieldname = ary(0)

                If dorrador.Sys.Tools.StringFunctions.Left(sCMSInfoFieldname, 7) = "Status_" Then
                    lStatusID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(sCMSInfoFieldname, 8))
                Else
                    lStatusID = 0
                End If

                If lStatusID <> 0 Then
                    sStatusID = msGetTransferID(oClientInfo, "StatusID", lStatusID)
                    ' Marking rewritten tokens as "$CMSInfoTransfer:" keeps the loop from matching
                    ' them again and avoids chains, e.g. 5 to 12 followed by 12 to 30.
                    sHTML = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Tools.StringFunctions.Replace(sHTML, "$CMSInfo:" & "Status_" & lStatusID & ";", "$CMSInfoTransfer:Status_" & sStatusID & ";"), "$CMSInfo:" & "Status_" & lStatusID & "$", "$CMSInfoTransfer:Status_" & sStatusID & "$")
                End If

                If dorrador.Sys.Tools.StringFunctions.Left(sCMSInfoFieldname, 12) = "temp_Status_" Then
                    lStatusID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(sCMSInfoFieldname, 13))
                Else
                    lStatusID = 0
                End If

                If lStatusID <> 0 Then
                    sStatusID = msGetTransferID(oClientInfo, "StatusID", lStatusID)
                    sHTML = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Tools.StringFunctions.Replace(sHTML, "$CMSInfo:" & "temp_Status_" & lStatusID & ";", "$CMSInfoTransfer:temp_Status_" & sStatusID & ";"), "$CMSInfo:" & "temp_Status_" & lStatusID & "$", "$CMSInfoTransfer:temp_Status_" & sStatusID & "$")
                End If


            Else
                bEnd = True
            End If

        End While

        ' Markers are turned back into "$CMSInfo:" only after the loop, so the final text uses the
        ' usual token form.
        sHTML = dorrador.Sys.Tools.StringFunctions.Replace(sHTML, "$CMSInfoTransfer:Status_", "$CMSInfo:Status_", True)
        sHTML = dorrador.Sys.Tools.StringFunctions.Replace(sHTML, "$CMSInfoTransfer:temp_Status_", "$CMSInfo:temp_Status_", True)

        Return sHTML

    End Function

    ''' <summary>
    ''' Maps the ID in a link's Param or a menu's AbsoluteGroup, whose meaning depends on a type
    ''' column: TargetType for links, BaseEntityTree for menus. Other types and tables are returned
    ''' unchanged.
    ''' </summary>
    Private Function msReplaceSpecial(ByVal oClientInfo As ClientInfo, _
                                      ByVal oNode As XmlNode, _
                                      ByVal sTable As String, _
                                      ByVal sTemp As String) As String

        Dim oTypeNode As XmlNode
        Dim oTargetNode As XmlNode
        Dim sKey As String
        Dim sTargetID As String

        If sTable = "tdCMSLinks" Then
            sKey = "Param"
            oTypeNode = oNode.selectSingleNode("TargetType")
            oTargetNode = oNode.selectSingleNode(sKey)
            Select Case oTypeNode.text
                Case "CMSSites"
                    sTargetID = msGetTransferID(oClientInfo, "SiteID", oTargetNode.text)
                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sKey & ">" & oTargetNode.text & "</" & sKey & ">", "<" & sKey & ">" & sTargetID & "</" & sKey & ">")
                Case "CMSSiteGroups"
                    sTargetID = msGetTransferID(oClientInfo, "SiteGroupID", oTargetNode.text)
                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sKey & ">" & oTargetNode.text & "</" & sKey & ">", "<" & sKey & ">" & sTargetID & "</" & sKey & ">")
                Case "CMSStatus"
                    sTargetID = msGetTransferID(oClientInfo, "StatusID", oTargetNode.text)
                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sKey & ">" & oTargetNode.text & "</" & sKey & ">", "<" & sKey & ">" & sTargetID & "</" & sKey & ">")

            End Select

        End If

        If sTable = "tdCMSMenu" Then
            sKey = "AbsoluteGroup"
            oTypeNode = oNode.selectSingleNode("BaseEntityTree")
            oTargetNode = oNode.selectSingleNode(sKey)
            Select Case oTypeNode.text
                Case "CMSSiteGroups"
                    sTargetID = msGetTransferID(oClientInfo, "SiteGroupID", oTargetNode.text)
                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sKey & ">" & oTargetNode.text & "</" & sKey & ">", "<" & sKey & ">" & sTargetID & "</" & sKey & ">")
                Case "CMSStatus"
                    sTargetID = msGetTransferID(oClientInfo, "StatusID", oTargetNode.text)
                    sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, "<" & sKey & ">" & oTargetNode.text & "</" & sKey & ">", "<" & sKey & ">" & sTargetID & "</" & sKey & ">")
            End Select

        End If

        msReplaceSpecial = sTemp

    End Function

    ''' <summary>
    ''' Copies every file from the template's Images folder into the Webshop folder under DocPath.
    ''' That folder is named by gsEncryptString of the current database name and is created first. A
    ''' missing source folder ends the copy quietly.
    ''' </summary>
    Private Sub mCopyImages(ByVal oClientInfo As ClientInfo, ByVal sTemplatePath As String)

        Dim sSource As String = String.Empty
        Dim sTarget As String = String.Empty
        Dim oFolderExport As Folder = Nothing
        Dim oFileExport As File = Nothing
        Dim sPath As String = String.Empty

        sPath = oClientInfo.sDocPath & "\" & dorrador.Sys.Tools.StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase) & "\Webshop\"
        dorrador.Sys.FileObjects.FileSystem.gbCreateFolder(sPath)

        sPath = oClientInfo.sAppPath & "\template\cms\System\Templates\" & sTemplatePath & "\Images\"
        oFolderExport = dorrador.Sys.FileObjects.FileSystem.GetFolder(sPath)

        If oFolderExport Is Nothing Then
            Exit Sub
        End If

        For Each oFileExport In oFolderExport.Files

            sTarget = oClientInfo.sDocPath & "\" & dorrador.Sys.Tools.StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase) & "\Webshop\" & oFileExport.Name
            sSource = sPath & oFileExport.Name

            dorrador.Sys.FileObjects.FileSystem.CopyFile(sSource, sTarget, True)
        Next

    End Sub

    ''' <summary>
    ''' Imports print data for one table node. InfoPrint nodes bring member types, members and
    ''' actions. A Print node brings one designer section, whose IDs, content-type prefixes, layout
    ''' references and format IDs are remapped before import. Returns True for other nodes as well.
    ''' </summary>
    Private Function mbImportPrint(ByVal oClientInfo As ClientInfo, _
                                       ByVal oTable As XmlNode, _
                                       ByVal bPrint As Boolean, _
                                       ByVal bInfoPrint As Boolean) As Boolean

        Dim lDesignerID As Integer
        Dim lTempDesignerID As Integer
        Dim oRecord As XmlNode
        Dim oRecord2 As XmlNode
        Dim oDesignXml As XmlDocument
        Dim oXmlRecord As XmlDocument
        Dim sTemp As String
        Dim lContentTypeID As Integer
        Dim oNodeList As XmlNodeList
        Dim oDynProp As dorrador.Sys.Tools.DynamicObjectProperty

        ' Each child of an InfoPrint node holds RECORDSET lists for the three print tables,
        ' processed in an order that maps member types before the members and actions that refer
        ' to them.
        If bInfoPrint Then
            For Each oRecord In oTable.childNodes

                For Each oRecord2 In oRecord.selectNodes("tdPrintFormsMemberTypes/RECORDSET/RECORD")
                    sTemp = oRecord2.xml
                    sTemp = msReplaceField(oClientInfo, _
                                        "MemberTypeID", _
                                        "MemberTypeID", _
                                        oRecord2, sTemp)
                    sTemp = "<RECORDSET>" & sTemp & "</RECORDSET>"

                    oXmlRecord = New dorrador.Sys.Xml.XmlDocument
                    oXmlRecord.loadXML(sTemp)

                    ' Deletes the row at the mapped member type ID before inserting, so repeated
                    ' imports replace it; insert failures are not acted on.
                    dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsMemberTypes", "MemberTypeID=" & dorrador.Sys.Data.DataTools.gsStr2Sql(oXmlRecord.selectSingleNode("RECORDSET/RECORD/MemberTypeID").text))

                    If Not dorrador.Sys.Data.DataTools.gbInsertFromXML(oClientInfo, "tdPrintFormsMemberTypes", oXmlRecord.selectSingleNode("RECORDSET")) Then

                    End If
                Next

                For Each oRecord2 In oRecord.selectNodes("tdPrintFormMembers/RECORDSET/RECORD")

                    sTemp = oRecord2.xml
                    ' Mapping MemberID here creates the new print section on first use, through
                    ' msGetTransferID.
                    sTemp = msReplaceField(oClientInfo, _
                                        "MemberID", _
                                        "MemberID", _
                                        oRecord2, sTemp)
                    sTemp = msReplaceField(oClientInfo, _
                                        "MemberTypeID", _
                                        "MemberTypeID", _
                                        oRecord2, sTemp)

                    sTemp = "<RECORDSET>" & sTemp & "</RECORDSET>"

                    oXmlRecord = New dorrador.Sys.Xml.XmlDocument
                    oXmlRecord.loadXML(sTemp)

                    dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPrintFormMembers", "MemberID=" & dorrador.Sys.Data.DataTools.gsStr2Sql(oXmlRecord.selectSingleNode("RECORDSET/RECORD/MemberID").text))

                    If Not dorrador.Sys.Data.DataTools.gbInsertFromXML(oClientInfo, "tdPrintFormMembers", oXmlRecord.selectSingleNode("RECORDSET")) Then

                    End If
                Next

                ' Actions are inserted without a prior delete, because each original ActionID
                ' receives a fresh record ID.
                For Each oRecord2 In oRecord.selectNodes("tdPrintFormsAction/RECORDSET/RECORD")

                    sTemp = oRecord2.xml
                    sTemp = msReplaceField(oClientInfo, "MemberID", "MemberID", oRecord2, sTemp)
                    sTemp = msReplaceField(oClientInfo, "MemberTypeID", "MemberTypeID", oRecord2, sTemp)
                    sTemp = msReplaceField(oClientInfo, "ActionID", "ActionID", oRecord2, sTemp)

                    sTemp = "<RECORDSET>" & sTemp & "</RECORDSET>"

                    oXmlRecord = New dorrador.Sys.Xml.XmlDocument
                    oXmlRecord.loadXML(sTemp)

                    If Not dorrador.Sys.Data.DataTools.gbInsertFromXML(oClientInfo, "tdPrintFormsAction", oXmlRecord.selectSingleNode("RECORDSET")) Then

                    End If
                Next

            Next
        End If

        If bPrint Then

            ' The old designer ID follows the "Print" prefix in the node name, e.g. "Print15"
            ' gives 15. It is mapped to a new section ID through the layout stored with DesignerID
            ' -15.
            lDesignerID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(oTable.nodeName, 6))
            ' MemberID ermitteln und evtl einsetzen
            lTempDesignerID = glCInt(msGetTransferID(oClientInfo, "MemberID", gsCStr(lDesignerID)))

            ' ActionID and MemberType values of section fields are mapped on the node itself
            ' before the page is serialized.
            For Each oRecord In oTable.selectNodes("wfSectionPage/wfSectionRow/wfSectionField/ActionID")

                oRecord.text = msGetTransferID(oClientInfo, "ActionID", oRecord.text)

            Next

            For Each oRecord In oTable.selectNodes("wfSectionPage/wfSectionRow/wfSectionField/MemberType")

                oRecord.text = msGetTransferID(oClientInfo, "MemberTypeID", oRecord.text)

            Next

            sTemp = oTable.selectSingleNode("wfSectionPage").xml

            ' Inhaltstypen Replacen
            For Each oDynProp In moContentTypes
                lContentTypeID = glCInt(oDynProp.vntValue)
                Dim sPrefix As String
                sPrefix = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, _
                            "ContentPrefix", _
                            "tdCMSContentTypeClasses inner join tdCMSContentTypes on tdCMSContentTypeClasses.ContentTypeClassID = tdCMSContentTypes.ContentTypeClassID", _
                            "ContentTypeID=" & lContentTypeID)
                sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, sPrefix & dorrador.Sys.Tools.StringFunctions.Mid(oDynProp.sName, 3), sPrefix & "Temp_" & dorrador.Sys.Tools.StringFunctions.Mid(oDynProp.sName, 3))

            Next

            ' Second step: every Temp_ placeholder becomes the prefix followed by the target
            ' content type ID.
            For Each oDynProp In moContentTypes
                lContentTypeID = glCInt(oDynProp.vntValue)
                Dim sPrefix As String
                sPrefix = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, _
                            "ContentPrefix", _
                            "tdCMSContentTypeClasses inner join tdCMSContentTypes on tdCMSContentTypeClasses.ContentTypeClassID = tdCMSContentTypes.ContentTypeClassID", _
                            "ContentTypeID=" & lContentTypeID)
                sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sTemp, sPrefix & "Temp_" & dorrador.Sys.Tools.StringFunctions.Mid(oDynProp.sName, 3), sPrefix & gsCStr(lContentTypeID))
            Next

            ' The "(?!\d)" lookahead keeps "Design:1" from matching the start of "Design:12". The
            ' Temp_ step again avoids chained replacements between old and new layout IDs.
            For Each oDynProp In moLayouts
                lContentTypeID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(oDynProp.sName, 3))
                sTemp = System.Text.RegularExpressions.Regex.Replace(sTemp, "Design:" & lContentTypeID & "(?!\d)", "Design:Temp_" & lContentTypeID)
            Next

            For Each oDynProp In moLayouts
                lContentTypeID = glCInt(dorrador.Sys.Tools.StringFunctions.Mid(oDynProp.sName, 3))
                sTemp = System.Text.RegularExpressions.Regex.Replace(sTemp, "Design:Temp_" & lContentTypeID & "(?!\d)", "Design:" & gsCStr(oDynProp.vntValue))
            Next

            ' Status IDs in CMSInfo tokens of the design are mapped last, on the fully rewritten
            ' text.
            sTemp = msReplaceCMSInfoField(oClientInfo, sTemp)

            oDesignXml = New dorrador.Sys.Xml.XmlDocument
            oDesignXml.loadXML(sTemp)

            ' CustomFieldParams hold their settings as text that contains txtFormatID and
            ' txtFormatIDExt tags, so they are edited as strings, not as XML nodes.
            oNodeList = oDesignXml.documentElement.selectNodes("wfSectionRow/wfSectionField/CustomFieldParams")

            Dim sFormatID As String = String.Empty
            Dim sFormatIDExt As String = String.Empty
            Dim sFormatExt As String = String.Empty

            For Each oRecord In oNodeList

                Try

                    ' 13 is the length of "<txtFormatID>", so Mid takes the text between the
                    ' opening and closing tags. Any exception here, such as missing tags, is
                    ' caught and the field is left unchanged.
                    sFormatID = dorrador.Sys.Tools.StringFunctions.Mid(oRecord.text, dorrador.Sys.Tools.StringFunctions.InStr(-1, oRecord.text, "<txtFormatID>", True) + 13, dorrador.Sys.Tools.StringFunctions.InStr(-1, oRecord.text, "</txtFormatID>", True) - (dorrador.Sys.Tools.StringFunctions.InStr(-1, oRecord.text, "<txtFormatID>", True) + 13))

                    If sFormatID.Length > 0 Then

                        ' Goes through the format collection, so a format kept under its own ID
                        ' stays; one without any mapping gets a new ID here.
                        oRecord.text = dorrador.Sys.Tools.StringFunctions.Replace(oRecord.text, _
                                                                                   "<txtFormatID>" & sFormatID & "</txtFormatID>", _
                                                                                   "<txtFormatID>" & msGetMappingID(oClientInfo, mcolFormats, "tdCMSFormats", "FormatID", sFormatID, True, True) & "</txtFormatID>")

                        Try

                            ' 16 is the length of "<txtFormatIDExt>". The value between the tags
                            ' is replaced by the FormatDesc of the mapped format, which
                            ' msGetMappingID returns from the cache this time.
                            sFormatIDExt = dorrador.Sys.Tools.StringFunctions.Mid(oRecord.text, dorrador.Sys.Tools.StringFunctions.InStr(-1, oRecord.text, "<txtFormatIDExt>", True) + 16, dorrador.Sys.Tools.StringFunctions.InStr(-1, oRecord.text, "</txtFormatIDExt>", True) - (dorrador.Sys.Tools.StringFunctions.InStr(-1, oRecord.text, "<txtFormatIDExt>", True) + 16))
                            sFormatExt = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "FormatDesc", "tdCMSFormats", "FormatID=" & msGetMappingID(oClientInfo, mcolFormats, "tdCMSFormats", "FormatID", sFormatID, True, True))

                            oRecord.text = dorrador.Sys.Tools.StringFunctions.Replace(oRecord.text, _
                                                                                       "<txtFormatIDExt>" & sFormatIDExt & "</txtFormatIDExt>", _
                                                                                       "<txtFormatIDExt>" & sFormatExt & "</txtFormatIDExt>")

                        Catch ex As Exception
                            sFormatIDExt = String.Empty
                        End Try

                    End If

                Catch ex As Exception
                    sFormatID = String.Empty
                End Try

            Next

            ' The section is imported under the new designer ID, and layouts still carrying the
            ' negated old ID are then pointed at it, which ends the negative-marker step begun in
            ' bExecute.
            If dorrador.BusinessTasks.PrintServices.Section.gbSectionImport(oClientInfo, CStr(lTempDesignerID), oDesignXml) Then
                dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCMSLayouts", "DesignerID=" & lTempDesignerID, "DesignerID=-" & lDesignerID)
            Else
                ' This branch logs the failure and returns True, so bExecute carries on with the
                ' next node.
                mbImportPrint = True
                oClientInfo.LogSysEvent("Fehler CMS Import - Design_alt:" & lDesignerID & " Neu:" & lTempDesignerID)
                Exit Function
            End If
        End If
        mbImportPrint = True
    End Function

    ''' <summary>
    ''' Reads the target ID stored for a table and original ID under the current msTemplate. When
    ''' none exists and bGetNewRecordID is set, it takes the table's next record ID and records the
    ''' mapping; otherwise a missing mapping returns an empty string.
    ''' </summary>
    Public Function gsGetMappingID(ByVal oClientInfo As ClientInfo, _
                           ByVal sTableName As String, _
                           ByVal sPKField As String, _
                           ByVal sOrigID As String, _
                           ByVal bGetNewRecordID As Boolean) As String

        Dim sSql As String
        Dim sID As String

        sID = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "TransferID", "tdCMSTransferMapping", "TableName = " & dorrador.Sys.Data.DataTools.gsStr2Sql(sTableName) & " AND OrigID=" & dorrador.Sys.Data.DataTools.gsStr2Sql(sOrigID) & " AND TemplateName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(msTemplate))

        If bGetNewRecordID And sID = String.Empty Then
            ' Allocating the ID and writing the mapping row together means a later lookup in this
            ' run, even without the cache, returns the same target ID.
            sID = gsCStr(dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, sTableName))
            sSql = "Insert Into tdCMSTransferMapping(TableName,OrigID,TransferID,TemplateName) Values($1$,$2$,$3$,$4$)"
            sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", dorrador.Sys.Data.DataTools.gsStr2Sql(sTableName))
            sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", dorrador.Sys.Data.DataTools.gsStr2Sql(sOrigID))
            sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", dorrador.Sys.Data.DataTools.gsStr2Sql(sID))
            sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$4$", dorrador.Sys.Data.DataTools.gsStr2Sql(msTemplate))
            glDBExecute(oClientInfo, sSql)
        End If

        gsGetMappingID = sID

    End Function

    ''' <summary>
    ''' Appends a space and the target group's description to each description column present in the
    ''' record, cutting the result to the column length. Example: "Home" with group "Shop" gives
    ''' "Home Shop". StatusDesc is limited to 50 characters, the other columns to 100.
    ''' </summary>
    Private Sub mChangeDescriptions(ByVal oRecord As XmlNode, ByVal sTargetGroupDesc As String)

        sTargetGroupDesc = " " + sTargetGroupDesc

        If Not oRecord.selectSingleNode("ContentDesc") Is Nothing Then
            oRecord.selectSingleNode("ContentDesc").text = dorrador.Sys.Tools.StringFunctions.Left(oRecord.selectSingleNode("ContentDesc").text + sTargetGroupDesc, 100)
        End If

        If Not oRecord.selectSingleNode("ContentTypeDesc") Is Nothing Then
            oRecord.selectSingleNode("ContentTypeDesc").text = dorrador.Sys.Tools.StringFunctions.Left(oRecord.selectSingleNode("ContentTypeDesc").text + sTargetGroupDesc, 100)
        End If

        If Not oRecord.selectSingleNode("LayoutDesc") Is Nothing Then
            oRecord.selectSingleNode("LayoutDesc").text = dorrador.Sys.Tools.StringFunctions.Left(oRecord.selectSingleNode("LayoutDesc").text + sTargetGroupDesc, 100)
        End If

        If Not oRecord.selectSingleNode("SiteTypeDesc") Is Nothing Then
            oRecord.selectSingleNode("SiteTypeDesc").text = dorrador.Sys.Tools.StringFunctions.Left(oRecord.selectSingleNode("SiteTypeDesc").text + sTargetGroupDesc, 100)
        End If

        If Not oRecord.selectSingleNode("StatusDesc") Is Nothing Then
            oRecord.selectSingleNode("StatusDesc").text = dorrador.Sys.Tools.StringFunctions.Left(oRecord.selectSingleNode("StatusDesc").text + sTargetGroupDesc, 50)
        End If

    End Sub
End Class
