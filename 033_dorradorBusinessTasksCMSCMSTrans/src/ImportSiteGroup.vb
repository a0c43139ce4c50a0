' Imports a CMS export, an XML document read from the application's Template\CMS folder, into a
' target site group of the current database, remapping every exported ID to an ID valid there.
' bExecute makes two passes over the children of CMSConfiguration. The first fills the per-entity
' collections with old-to-new IDs, drawing new IDs and persisting them in tdCMSTransferMapping
' through gsGetMappingID. The second rewrites each record's XML through msGetTransferID and the
' replace helpers, then inserts or updates rows as the change log allows. DataView, InfoPrint and
' Print nodes are imported separately, with some new IDs held negated until the final flips.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.FileObjects.FileSystem
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendSystem.DataView

Public Class ImportSiteGroup
#Region "Memberdefinitions"
    ''' <summary>
    ''' Each of these collections maps the key "ID" followed by an original ID from the export to
    ''' the target ID as a string, for one entity type. The first pass of bExecute fills most of
    ''' them through msGetMappingID, and msGetTransferID reads them, so an ID never seen in the
    ''' first pass resolves to an empty string or to a fallback.
    ''' </summary>
    Private mcolContents As New dorrador.Sys.Tools.Collection
    Private mcolFormats As New dorrador.Sys.Tools.Collection
    Private mcolStatus As New dorrador.Sys.Tools.Collection
    Private mcolSites As New dorrador.Sys.Tools.Collection
    Private mcolLayouts As New dorrador.Sys.Tools.Collection
    Private mcolSiteTypes As New dorrador.Sys.Tools.Collection
    Private mcolStyles As New dorrador.Sys.Tools.Collection
    Private mcolContentTypes As New dorrador.Sys.Tools.Collection
    Private mcolSiteGroups As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Filled lazily by msGetTransferID, not by the first pass: a member type missing here is
    ''' derived from the site type mapping with an offset of 1000 and then cached.
    ''' </summary>
    Private mcolMemberTypes As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Also filled lazily: the first lookup of an unmapped MemberID creates a new print section and
    ''' caches its ID, so later lookups of the same original reuse that section.
    ''' </summary>
    Private mcolMembers As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Lazily filled with a fresh tdPrintFormsAction record ID for each original ActionID seen for
    ''' the first time.
    ''' </summary>
    Private mcolActions As New dorrador.Sys.Tools.Collection
    Private mcolSearchCategories As New dorrador.Sys.Tools.Collection
    Private mcolSearchDefinitions As New dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Property "ID" plus original ContentTypeID holding the target ContentTypeID; mbImportPrint
    ''' walks it to rewrite content prefixes inside print designs.
    ''' </summary>
    Private moContentTypes As New dorrador.Sys.Tools.DynamicObject 'Zuordnung alte/neue ContentTypeIDs
    ''' <summary>
    ''' Property "ID" plus original LayoutID holding the target LayoutID; mbImportPrint uses it to
    ''' rewrite "Design:&lt;id&gt;" references in print designs.
    ''' </summary>
    Private moLayouts As New dorrador.Sys.Tools.DynamicObject 'Zuordnung alte/neue LayoutIDs
    ''' <summary>
    ''' Set from the mapping lookup of the export's root site group; a nonzero mapping to a group
    ''' other than the target stops the import.
    ''' </summary>
    Private lMainInfoExportSiteGroup As Int32 'ID der Seitengruppe, in die der Export bereits importiert wurde
    ''' <summary>
    ''' Template folder name below Template\CMS, and also the TemplateName value that scopes every
    ''' row read or written in tdCMSTransferMapping, so mappings from different templates are kept
    ''' apart.
    ''' </summary>
    Private msMappingName As String
    ''' <summary>
    ''' CMSTemplate property of CMS 1. When it equals msMappingName, existing formats, status
    ''' entries and matching site and content types keep their own IDs, and unmapped sites and site
    ''' groups resolve to existing IDs instead of an empty string.
    ''' </summary>
    Private msInternalName As String
    ''' <summary>
    ''' Semicolon-terminated list of original DefinitionIDs gathered in the first pass, for example
    ''' "12;15;", read by msReplaceSpecial.
    ''' </summary>
    Private msDefinitionIDs As String = String.Empty
    ''' <summary>
    ''' When set, gsGetMappingID returns original IDs unchanged and only raises the tsRecordIDs
    ''' counters, and the DataView remapping drops the tdCMSTransferMapping join.
    ''' </summary>
    Private mbRepair As Boolean  'Für das Nachbearbeiten von Datenbanken, die schon durch Import verändert wurden
#End Region

    ''' <summary>
    ''' Shortest overload: an empty template, which bExecute turns into "SiteGroups", and the
    ''' CMSTemplate property as mapping name, with both overwrite flags set.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lTargetSiteGroupID As Int32) As Boolean
        Return Me.bExecute(oClientInfo, lTargetSiteGroupID, "")
    End Function
    ''' <summary>
    ''' Passes an empty mapping name, so the CMSTemplate property is used, and sets both overwrite
    ''' flags.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lTargetSiteGroupID As Int32, ByVal sTemplate As String) As Boolean
        Return Me.bExecute(oClientInfo, lTargetSiteGroupID, sTemplate, "", True, True)
    End Function
    ''' <summary>
    ''' Same as the full overload with both overwrite flags set, so changed-field columns are
    ''' written and the change flags of written entities are cleared.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lTargetSiteGroupID As Int32, ByVal sTemplate As String, ByVal sMappingName As String) As Boolean
        Return Me.bExecute(oClientInfo, lTargetSiteGroupID, sTemplate, sMappingName, True, True)
    End Function
    ''' <summary>
    ''' Full import. bOverwriteChangedFields and bOverwriteChangedFields2 decide whether columns
    ''' listed in ChangedFields and ChangedFields2 of tsCMSTransfer are overwritten on entities the
    ''' change log marks as changed; the second flag also lets the DataView and search definition
    ''' remaps touch site types and definitions found in the change log. Returns False when a
    ''' precondition fails, with a message in oClientInfo.oErrors.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lTargetSiteGroupID As Int32, ByVal sTemplate As String, ByVal sMappingName As String, ByVal bOverwriteChangedFields As Boolean, ByVal bOverwriteChangedFields2 As Boolean) As Boolean
        Dim oDoc As XmlDocument
        Dim oXMLDoc As XmlDocument
        Dim oRows As XmlNode
        Dim oNodeRecord As XmlNode
        Dim oNode As XmlNode
        Dim oNode0 As XmlNode
        Dim oNodeRecordloop As XmlNode
        Dim oNodeRecordloop0 As XmlNode
        Dim oChildNode As XmlNode
        Dim oRecEx As XmlNode
        Dim oRCn As XmlNode
        Dim oDoF As XmlNode
        Dim oRec As Recordset
        Dim oRecordset As Recordset
        Dim oRecordset2 As Recordset
        Dim lOrigID As Int32
        Dim lPos As Int32
        Dim lResult As Int32
        Dim lDesignerID As Int32
        Dim lNewDataviewID As Int32
        Dim lLoopParentID As Int32
        Dim lParent As Int32
        Dim lNewParentGroupID As Int32
        Dim sRecords As String
        Dim sTargetID As String
        Dim sGroupTree As String
        Dim sRootName As String
        Dim sFields As String
        Dim sKeyField As String
        Dim sWhere As String
        Dim sSQL As String
        Dim sAllConditions() As String
        Dim sAdditionalKeyField As String
        Dim sParentGroupName As String
        Dim sNewGroupDesc As String
        Dim testweise As String
        Dim bEntityChanged As Boolean
        Dim bEntityHasChanged As Boolean
        Dim bMainInfo As Boolean
        Dim bDataview As Boolean
        Dim bInfoPrint As Boolean
        Dim bPrint As Boolean

        Dim sOldGroupTree As String = String.Empty
        Dim sNewGroupTree As String = String.Empty
        Dim oCMSFormat As New dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFormat
        Dim sParent As String = ""
        Dim sInsertGroupTree As String = ""
        bEntityChanged = False
        bEntityHasChanged = False
        Dim sOrigGroupTree As String = String.Empty
        Dim oDynRecord As New dorrador.Sys.Tools.DynamicObject
        Dim sEntityName As String = String.Empty
        sWhere = String.Empty
        Dim sKeyValue As String = String.Empty
        Dim bError As Boolean = False

        ' Except for the Workplace template, the target group must already sit in a hierarchy,
        ' meaning it has a non-empty SiteGroupTree; new groups are later attached beneath it with
        ' gbInsertGroupTree.
        If sTemplate <> "Workplace" Then
            If DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & gsCStr(lTargetSiteGroupID)).Length = 0 Then
                bExecute = False
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Es kann nur in Seitengruppen importiert werden, die einer Hierachie zugeordnet sind!"))
                Exit Function
            End If
        End If
        ' Aligns the stored MaxRecordID for tdPrintFormMembers with the highest MemberID in
        ' tdPrintFormsMemberContent before the import draws any IDs.
        DataMethods2.glDBExecute(oClientInfo, "update tsRecordIDs set MaxRecordID=(select max(MemberID) from tdPrintFormsMemberContent) where tablename = 'tdPrintFormMembers'")
        ' CMSTemplate property of CMS 1, "Default" when the property is missing; compared with
        ' msMappingName throughout to decide whether IDs may be kept as they are.
        msInternalName = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName='CMSTemplate' and CMSID=1", "Default")
        If String.IsNullOrEmpty(sTemplate) Then sTemplate = "SiteGroups"

        If String.IsNullOrEmpty(sMappingName) Then sMappingName = msInternalName
        msMappingName = sMappingName

        ' Workplace exports sit at <mapping>\Workplace\export.xml and fall back to the Default
        ' mapping folder if loading fails; other templates load from
        ' <mapping>\SiteGroups\<template>\export.xml with no fallback.
        oDoc = New XmlDocument
        If sTemplate = "Workplace" Then
            If Not oDoc.load(oClientInfo.sAppPath & "\Template\CMS\" & msMappingName & "\" & sTemplate & "\export.xml") Then
                msMappingName = "Default"
                oDoc.load(oClientInfo.sAppPath & "\Template\CMS\" & msMappingName & "\" & sTemplate & "\export.xml")
            End If
        Else
            oDoc.load(oClientInfo.sAppPath & "\Template\CMS\" & msMappingName & "\SiteGroups\" & sTemplate & "\export.xml")
        End If

        ' Each child of CMSConfiguration is either one table named after its node, holding RECORD
        ' elements, or one of the special nodes CMSMainInfo, DataView<n>, InfoPrint and Print<n>.
        oRows = oDoc.selectSingleNode("//CMSConfiguration")

        If sTemplate <> "Workplace" Then
            Try
                ' lPos is the root group ID in the source system. The lookup passes False twice,
                ' so it neither draws a new ID nor caches anything; a zero result means this
                ' export was not imported before under this template.
                lPos = glCInt(oRows.selectSingleNode("//CMSConfiguration/CMSMainInfo/ExportSiteGroup").text)
                lMainInfoExportSiteGroup = glCInt(msGetMappingID(oClientInfo, mcolSiteGroups, "tdCMSSiteGroups", "SiteGroupID", gsCStr(lPos), False, False))
                ' First import: the root group is mapped straight to the target group in
                ' tdCMSTransferMapping, so a later import of the same export under this template
                ' must go into the same group.
                If lMainInfoExportSiteGroup = 0 Then
                    'Mapping neu anlegen, wenn die Ursprungsseitengruppe noch nicht im TransferMapping steht
                    sSQL = "INSERT tdCMSTransferMapping(TableName,OrigID,TransferID,TemplateName) VALUES($1$,$2$,$3$,$4$)"
                    sSQL = Replace(sSQL, "$1$", gsStr2Sql("tdCMSSiteGroups"))
                    sSQL = Replace(sSQL, "$2$", gsStr2Sql(gsCStr(lPos)))
                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(gsCStr(lTargetSiteGroupID)))
                    sSQL = Replace(sSQL, "$4$", gsStr2Sql(msMappingName))
                    DataMethods2.glDBExecute(oClientInfo, sSQL)
                    lMainInfoExportSiteGroup = lPos
                Else
                    ' A repeated import must target the group chosen the first time; the error
                    ' names that group with its ID.
                    If lTargetSiteGroupID <> lMainInfoExportSiteGroup Then
                        'Import in eine andere Seitengruppe als die bereits verwendete ist nicht zulässig
                        bExecute = False
                        Dim sError As String = gsTranslate(oClientInfo, "Die Seitengruppe wurde bereits in die Seitengruppe '$01' importiert!")
                        sError = Replace(sError, "$01", DataMethods.gsGetDBValue(oClientInfo, "SiteGroupDesc + ' (ID: ' + CAST(SiteGroupID AS nvarchar(10)) + ')'", "tdCMSSiteGroups", "SiteGroupID=" & gsCStr(lMainInfoExportSiteGroup)))
                        oClientInfo.oErrors.bAdd(sError)
                        Exit Function
                    End If
                End If
                ' Seeds the root mapping, for example "ID3" to the target group ID when the root
                ' was 3, so the first pass finds it in the collection and draws no new ID for the
                ' root group.
                mcolSiteGroups.Add(lTargetSiteGroupID, "ID" & lPos)
            Catch ex As Exception
                bExecute = False
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Der angegebene Export ist inkompatibel und kann nicht mehr importiert werden! Fehler:") & ex.Message)
                Exit Function
            End Try
        Else
            Try
                ' Workplace exports may lack ExportSiteGroup; then 27 is used as the root ID that
                ' is seeded to the target group.
                lPos = glCInt(oRows.selectSingleNode("//CMSConfiguration/CMSMainInfo/ExportSiteGroup").text)
            Catch
                lPos = 27
            End Try
            mcolSiteGroups.Add(lTargetSiteGroupID, "ID" & lPos)
        End If

        ' First pass: for each table, map the IDs of its own key field as named in tsCMSTransfer,
        ' so every later rewrite can resolve references no matter in which order the tables
        ' appear.
        For Each oNodeRecordloop In oRows.childNodes
            'Collections aufbauen
            '--------------------
            sRootName = oNodeRecordloop.nodeName
            ' Tables without a tsCMSTransfer row give EOF here and are skipped in both passes.
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsCMSTransfer", "CMSTable=" & gsStr2Sql(sRootName), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            For Each oNode In oNodeRecordloop.selectNodes("RECORD")
                If Not oRecordset.EOF Then
                    sKeyField = oRecordset.Item("KeyField").sValue
                    sTargetID = String.Empty

                    ' Records without a key element get no mapping.
                    oNode0 = oNode.selectSingleNode(sKeyField)
                    If Not oNode0 Is Nothing Then
                        Select Case sKeyField
                            Case "ContentID"
                                ' New content IDs are drawn and stored in tdCMSTransferMapping for
                                ' any original not yet mapped under this template.
                                sTargetID = msGetMappingID(oClientInfo, mcolContents, "tdCMSContents", sKeyField, oNode0.text, True, True)
                            Case "FormatID"
                                'Direkte Übernahme bei Editor Formaten
                                If DataMethods.gbDBExists(oClientInfo, "FormatID", sRootName, sKeyField & "=" & glCInt(oNode0.text)) And msInternalName = msMappingName Then
                                    If Not mcolFormats.bItemExists("ID" & oNode0.text) Then
                                        mcolFormats.Add(oNode0.text, "ID" & oNode0.text)
                                    End If
                                Else
                                    sTargetID = msGetMappingID(oClientInfo, mcolFormats, "tdCMSFormats", sKeyField, oNode0.text, True, True)
                                End If
                            Case "LayoutID"
                                ' Layout mappings are also kept in moLayouts, the first value
                                ' winning, for rewriting Design references in print designs.
                                sTargetID = msGetMappingID(oClientInfo, mcolLayouts, "tdCMSLayouts", sKeyField, oNode0.text, True, True)
                                If Not moLayouts.bPropExists("ID" & oNode0.text) Then
                                    moLayouts.Prop("ID" & oNode0.text) = sTargetID
                                End If
                            Case "SiteID"
                                sTargetID = msGetMappingID(oClientInfo, mcolSites, "tdCMSSites", sKeyField, oNode0.text, True, True)
                            Case "StyleID"
                                sTargetID = msGetMappingID(oClientInfo, mcolStyles, "tdCMSStyles", sKeyField, oNode0.text, True, True)
                            Case "SiteGroupID"
                                sTargetID = msGetMappingID(oClientInfo, mcolSiteGroups, "tdCMSSiteGroups", sKeyField, oNode0.text, True, True)
                            Case "SiteTypeID"
                                'Im Internal gibt es keinen Key..... --> Text kopieren
                                If msInternalName = msMappingName Then
                                    oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteTypes", "SiteTypeID=" & glCInt(oNode0.text))
                                    If Not oRec.EOF Then
                                        oRCn = oDoc.selectSingleNode("//*/tdCMSSiteTypes")
                                        If Not oRCn Is Nothing Then
                                            For Each oRecEx In oRCn.selectNodes("RECORD")
                                                If oRecEx.selectSingleNode("SiteTypeID").text = oRec.Item("SiteTypeID").sValue And oRecEx.selectSingleNode("SiteTypeDesc").text = oRec.Item("SiteTypeDesc").sValue And oRecEx.selectSingleNode("SiteTypeClassID").text = oRec.Item("SiteTypeClassID").sValue Then
                                                    sTargetID = oNode0.text
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                If sTargetID.Length = 0 Then
                                    sTargetID = msGetMappingID(oClientInfo, mcolSiteTypes, "tdCMSSiteTypes", sKeyField, oNode0.text, True, True)
                                Else
                                    ' Kept IDs are cached as identity without a mapping row.
                                    If Not mcolSiteTypes.bItemExists("ID" & oNode0.text) Then mcolSiteTypes.Add(sTargetID, "ID" & oNode0.text)
                                End If

                            Case "StatusID"
                                ' Like formats, an existing status keeps its ID when importing the
                                ' installed template.
                                If DataMethods.gbDBExists(oClientInfo, "StatusID", sRootName, sKeyField & "=" & glCInt(oNode0.text)) And msInternalName = msMappingName Then
                                    'Kein Export, da es schon existiert, Text bleibt also erhalten
                                    If Not mcolStatus.bItemExists("ID" & oNode0.text) Then
                                        mcolStatus.Add(oNode0.text, "ID" & oNode0.text)
                                    End If
                                Else
                                    ' Negative status IDs pass through unchanged, for example -1
                                    ' stays -1, and are not cached; msGetTransferID also returns
                                    ' negative values as they are.
                                    If glCInt(oNode0.text) < 0 Then
                                        sTargetID = glCInt(oNode0.text)
                                    Else
                                        sTargetID = msGetMappingID(oClientInfo, mcolStatus, "tdCMSStatus", sKeyField, oNode0.text, True, True)
                                    End If
                                End If
                            Case "ContentTypeID"
                                'Im Internal gibt es keinen Key..... --> Text kopieren
                                If msInternalName = msMappingName Then
                                    oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCMSContentTypes", "ContentTypeID=" & glCInt(oNode0.text))
                                    If Not oRec.EOF Then
                                        oRCn = oDoc.selectSingleNode("//*/tdCMSContentTypes")
                                        If Not oRCn Is Nothing Then
                                            For Each oRecEx In oRCn.selectNodes("RECORD")
                                                If oRecEx.selectSingleNode("ContentTypeID").text = oRec.Item("ContentTypeID").sValue And oRecEx.selectSingleNode("ContentTypeDesc").text = oRec.Item("ContentTypeDesc").sValue And oRecEx.selectSingleNode("ContentTypeClassID").text = oRec.Item("ContentTypeClassID").sValue Then
                                                    sTargetID = oNode0.text
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                ' Whatever target ID results is also stored in moContentTypes, the
                                ' first value winning, for the content prefix rewrite in
                                ' mbImportPrint.
                                If sTargetID.Length = 0 Then
                                    sTargetID = msGetMappingID(oClientInfo, mcolContentTypes, "tdCMSContentTypes", sKeyField, oNode0.text, True, True)
                                Else
                                    If Not mcolContentTypes.bItemExists("ID" & oNode0.text) Then mcolContentTypes.Add(sTargetID, "ID" & oNode0.text)
                                End If

                                'ContentType Änderung für Layouts anlegen
                                If Not moContentTypes.bPropExists("ID" & oNode0.text) Then moContentTypes.Prop("ID" & oNode0.text) = sTargetID

                            ' EventName keys are not mapped; msGetTransferID returns their value
                            ' unchanged.
                            Case "EventName"
                            Case "CategoryID"
                                sTargetID = msGetMappingID(oClientInfo, mcolSearchCategories, "tdCMSBusinessSearchCategories", sKeyField, oNode0.text, True, True)
                            Case "DefinitionID"
                                sTargetID = msGetMappingID(oClientInfo, mcolSearchDefinitions, "tdCMSBusinessSearchDefinitions", sKeyField, oNode0.text, True, True)
                                ' The original ID is remembered so msReplaceSpecial can remap
                                ' DefinitionID elements nested in tdCMSSiteTypeBusinessSearch
                                ' records.
                                msDefinitionIDs = msDefinitionIDs & oNode0.text & ";"
                            Case Else
                                'Nicht bearbeitete KeyFelder
                        End Select

                    End If

                End If
            Next
            oRecordset.Close()

        Next

        sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lTargetSiteGroupID)

        ' Second pass: rewrite and write each table's records, then handle DataView and print
        ' nodes. Lookups here go through msGetTransferID, which reads the collections built in the
        ' first pass, apart from the lazily filled member, member type and action mappings.
        For Each oNodeRecordloop In oRows.childNodes
            'Recordsetname auslesen
            '----------------------
            sRootName = oNodeRecordloop.nodeName
            ' Node name prefixes pick the handler: "Print" and case-insensitive "DATAVIEW" carry
            ' an original ID after the prefix, "InfoPrint" holds print member data, and
            ' CMSMainInfo holds metadata; none of these is imported as a table.
            bPrint = Left(oNodeRecordloop.nodeName, 5) = "Print"
            bDataview = UCase(Left(oNodeRecordloop.nodeName, 8)) = "DATAVIEW"
            bInfoPrint = oNodeRecordloop.nodeName = "InfoPrint"
            bMainInfo = oNodeRecordloop.nodeName = "CMSMainInfo"
            If Not bPrint And Not bDataview And Not bInfoPrint And Not bMainInfo Then

                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsCMSTransfer", "CMSTable=" & gsStr2Sql(sRootName), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                If Not oRecordset.EOF Then
                    sKeyField = oRecordset.Item("KeyField").sValue

                    For Each oNodeRecord In oNodeRecordloop.selectNodes("RECORD")
                        ' Per-record state is reset because the update expressions, the sub-key
                        ' filter and the error flag are built anew for every record.
                        sOldGroupTree = String.Empty
                        sNewGroupTree = String.Empty
                        sKeyValue = String.Empty
                        bError = False
                        oNode = oNodeRecord.selectSingleNode(sKeyField)

                        ' A record with an empty key value is skipped.
                        If Not String.IsNullOrEmpty(oNode.text) Then

                            ' sTargetID is the target key; for site groups it is recomputed later
                            ' from SiteGroupID.
                            sTargetID = msGetTransferID(oClientInfo, sKeyField, oNode.text)
                            ' SubKeyField lists further key columns, separated by ";", that
                            ' identify a row together with the key. Each value is mapped with the
                            ' raw value as fallback for key names without a mapping. Example:
                            ' SubKeyField "SiteID" with exported SiteID 7 mapped to 42 yields "
                            ' AND SiteID = " plus gsStr2Sql of "42". An empty mapping means a
                            ' referenced row is absent in the target, and the record is skipped.
                            sFields = oRecordset.Item("SubKeyField").sValue
                            sAllConditions = Split(sFields, ";")
                            sWhere = ""

                            For Each sAdditionalKeyField In sAllConditions
                                If Not String.IsNullOrEmpty(sAdditionalKeyField) Then
                                    sKeyValue = msGetTransferID(oClientInfo, sAdditionalKeyField, oNodeRecord.selectSingleNode(sAdditionalKeyField).text, True)
                                    If String.IsNullOrEmpty(sKeyValue) Then
                                        bError = True
                                        Exit For
                                    End If
                                    sWhere = sWhere & " AND " & sAdditionalKeyField & " = " & gsStr2Sql(sKeyValue)
                                End If
                            Next

                            If bError Then
                                'Kein Import, wenn Primary oder Parent nicht existieren
                                Continue For
                            End If

                            ' The info and link rewriters change the text of the XML node itself,
                            ' so they must run before the record is serialized into sRecords.
                            sFields = oRecordset.Item("CMSInfoFields").sValue
                            'Replace CMSInfoField
                            Call mReplaceCMSInfoField(oClientInfo, sFields, oNodeRecord)

                            sFields = oRecordset.Item("CMSLinkFields").sValue
                            'Replace CMSLinkField
                            Call mReplaceCMSLinkField(oClientInfo, sFields, oNodeRecord)

                            sRecords = oNodeRecord.xml
                            ' Key replacement is textual on the serialized element, for example
                            ' <SiteID>7</SiteID> becomes <SiteID>42</SiteID>; it matches only
                            ' elements written exactly in that form.
                            sRecords = Replace(sRecords, "<" & sKeyField & ">" & oNode.text & "</" & sKeyField & ">", "<" & sKeyField & ">" & sTargetID & "</" & sKeyField & ">")

                            'Replace Spezial
                            sRecords = msReplaceSpecial(oClientInfo, oNodeRecord, sRootName, sRecords)

                            'Suchdefinition werden umgebaut, daher als Spezialfall behandeln
                            sFields = oRecordset.Item("SearchDefinitionFields").sValue
                            ' Each tsCMSTransfer column names, separated by ";", the record fields
                            ' that hold IDs of one entity type; msReplaceField rewrites each of
                            ' them using the values read from oNodeRecord.
                            sRecords = msReplaceField(oClientInfo, "DefinitionID", sFields, oNodeRecord, sRecords)

                            'Replace Felder
                            sFields = oRecordset.Item("LayoutFields").sValue
                            sRecords = msReplaceField(oClientInfo, "LayoutID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("FormatFields").sValue
                            sRecords = msReplaceField(oClientInfo, "FormatID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("ContentFields").sValue
                            sRecords = msReplaceField(oClientInfo, "ContentID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("StatusFields").sValue
                            sRecords = msReplaceField(oClientInfo, "StatusID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("SiteFields").sValue
                            sRecords = msReplaceField(oClientInfo, "SiteID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("StyleFields").sValue
                            sRecords = msReplaceField(oClientInfo, "StyleID", sFields, oNodeRecord, sRecords)

                            sFields = oRecordset.Item("StyleFields").sValue
                            sRecords = msReplaceField(oClientInfo, "StyleID", sFields, oNodeRecord, sRecords)

                            sFields = oRecordset.Item("SiteGroupFields").sValue
                            sRecords = msReplaceField(oClientInfo, "SiteGroupID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("SiteTypeFields").sValue
                            sRecords = msReplaceField(oClientInfo, "SiteTypeID", sFields, oNodeRecord, sRecords)
                            sFields = oRecordset.Item("ContentTypeFields").sValue
                            sRecords = msReplaceField(oClientInfo, "ContentTypeID", sFields, oNodeRecord, sRecords)
                            ' Status IDs embedded as CMSSetStatus_<id> markers anywhere in the
                            ' record text.
                            sRecords = msReplaceCMSSetStatusField(oClientInfo, sRecords)

                            ' The condition 1=2 returns no rows; the recordset serves as the
                            ' column set for gbBuildUpdateExpression.
                            oRecordset2 = DataMethods.grsGetDBRecordset(oClientInfo, "*", sRootName, "1=2")

                            If sRootName = "tdCMSSiteGroups" Then

                                ' Site group records are read directly from the rewritten RECORD
                                ' element; the target ID comes from the SiteGroupID mapping.
                                lNewParentGroupID = glCInt(oNodeRecord.selectSingleNode("SiteGroupID").text)
                                sTargetID = msGetTransferID(oClientInfo, "SiteGroupID", lNewParentGroupID)

                                ' sOrigGroupTree is reused as the comma list of columns
                                ' gbBuildUpdateExpression leaves out: tree and ID for site groups,
                                ' the key field for other tables, plus changed fields when they
                                ' must not be overwritten.
                                sOrigGroupTree = "SiteGroupTree,SiteGroupID"

                                oXMLDoc = New XmlDocument
                                oXMLDoc.loadXML(sRecords)
                                For Each oChildNode In oXMLDoc.documentElement.childNodes
                                    oDynRecord.Prop(oChildNode.nodeName) = oChildNode.text
                                Next

                            Else
                                ' Positive layout DesignerIDs are negated, for example 15 becomes
                                ' -15, marking the layout as waiting for its print design;
                                ' mbImportPrint later sets DesignerID to the new section ID where
                                ' it is -15, and the MemberID mapping finds the layout by that
                                ' negated value.
                                If sRootName = "tdCMSLayouts" Then
                                    oDoF = oNodeRecord.selectSingleNode("DesignerID")
                                    If glCInt(oDoF.text) > 0 Then
                                        sRecords = Replace(sRecords, "<DesignerID>" & oDoF.text & "</DesignerID>", "<DesignerID>-" & oDoF.text & "</DesignerID>")
                                    End If
                                End If

                                ' Wrapped in RECORDSET so the same document can be passed to
                                ' gbInsertFromXML if the row turns out to be new.
                                sRecords = "<RECORDSET>" & sRecords & "</RECORDSET>"
                                sOrigGroupTree = sKeyField

                                'Importiert werden Records für ChangeLog
                                oXMLDoc = New XmlDocument
                                oXMLDoc.loadXML(sRecords)
                                ' Field values are copied into oDynRecord, the source of both
                                ' update expressions.
                                For Each oChildNode In oXMLDoc.documentElement.selectSingleNode("RECORD").childNodes()
                                    oDynRecord.Prop(oChildNode.nodeName) = oChildNode.text
                                Next

                            End If

                            'ChangeLog dieser Items prüfen
                            sEntityName = msGetEntityName(sKeyField)
                            ' Only key fields known to msGetEntityName consult the change log; the
                            ' rest count as unchanged. gbGetItemValues fills both flags for the
                            ' target record.
                            If Not String.IsNullOrEmpty(sEntityName) Then
                                Call dorrador.BusinessTasks.CMS.CMSTools.ChangeLog.gbGetItemValues(oClientInfo, glCInt(sTargetID), sEntityName, bEntityChanged, bEntityHasChanged)
                            Else
                                bEntityChanged = False
                                bEntityHasChanged = False
                            End If

                            ' With bEntityHasChanged set the record is skipped entirely. With only
                            ' bEntityChanged set, changed-field columns are excluded unless the
                            ' matching overwrite flag allows them, and with both flags set the
                            ' whole record is written and the change flag is reset.
                            If Not bEntityHasChanged Then
                                If bEntityChanged Then
                                    If Not bOverwriteChangedFields Then
                                        If Not String.IsNullOrEmpty(oRecordset.Item("ChangedFields").sValue) Then
                                            sOrigGroupTree = sOrigGroupTree & "," & Replace(oRecordset.Item("ChangedFields").sValue, ";", ",")
                                        End If
                                    End If

                                    If Not bOverwriteChangedFields2 Then
                                        If Not String.IsNullOrEmpty(oRecordset.Item("ChangedFields2").sValue) Then
                                            sOrigGroupTree = sOrigGroupTree & "," & Replace(oRecordset.Item("ChangedFields2").sValue, ";", ",")
                                        End If
                                    End If

                                    If bOverwriteChangedFields And bOverwriteChangedFields2 Then
                                        'Der ganze Datensatz wird überschrieben, daher wird das Änderungsflag entfernt
                                        Call dorrador.BusinessTasks.CMS.CMSTools.ChangeLog.gbSetHasChanged(oClientInfo, glCInt(sTargetID), sEntityName, False, True)
                                    End If
                                End If

                                ' Two expressions are built from the same record: sNewGroupTree
                                ' without tree and ID, used to fill a newly created site group,
                                ' and sOldGroupTree without the excluded columns, used for updates
                                ' of existing rows.
                                Call DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynRecord, oRecordset2, "SiteGroupTree,SiteGroupID", sNewGroupTree)
                                Call DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynRecord, oRecordset2, sOrigGroupTree, sOldGroupTree)

                                ' oDynRecord is reused for every record, so it is cleared before
                                ' the next one.
                                sOrigGroupTree = String.Empty
                                oDynRecord.gbClear()
                                oRecordset2.Close()
                            Else
                                sOrigGroupTree = String.Empty
                                oDynRecord.gbClear()
                                oRecordset2.Close()
                                Continue For
                            End If

                            ' Tables other than site groups: an existing row, matched on key and
                            ' sub-keys, is updated when the expression has columns; otherwise the
                            ' rewritten record is inserted.
                            If sRootName <> "tdCMSSiteGroups" Then
                                'Wenn schon vorhanden
                                If DataMethods.gbDBExists(oClientInfo, sKeyField, sRootName, sKeyField & "=" & sTargetID & sWhere) Then
                                    'Keine Felder vorhanden, dann ist auch kein Update nötig
                                    If Not String.IsNullOrEmpty(sOldGroupTree) Then
                                        DataMethods2.glDBUpdate(oClientInfo, sRootName, sOldGroupTree, sKeyField & "=" & sTargetID & sWhere)
                                    End If
                                Else
                                    gbInsertFromXML(oClientInfo, sRootName, oXMLDoc.selectSingleNode("RECORDSET"))
                                End If
                            Else
                                ' The exported root group is not created; its fields update the
                                ' target group instead.
                                If lPos = lNewParentGroupID Then
                                    'Exportierte Hauptseitengruppe: Update der Zielseitengruppe
                                    DataMethods2.glDBUpdate(oClientInfo, "tdCMSSiteGroups", sOldGroupTree, "SiteGroupID=" & lTargetSiteGroupID)
                                Else

                                    'Wenn Seitengruppe existiert, nur die Felder updaten, nicht neu anlegen
                                    If String.IsNullOrEmpty(DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & sTargetID)) Then
                                        'Seitengruppe neu anlegen
                                        sParentGroupName = oNodeRecord.selectSingleNode("SiteGroupTree").text
                                        sNewGroupDesc = oNodeRecord.selectSingleNode("SiteGroupDesc").text

                                        'Eltern ermitteln
                                        If Not String.IsNullOrEmpty(sParentGroupName) Then
                                            ' The last five characters of SiteGroupTree are taken
                                            ' as the group's own segment, so the rest is the
                                            ' parent's tree; for example "0000100002" gives parent
                                            ' "00001".
                                            sParent = Left(sParentGroupName, sParentGroupName.Length - 5)
                                        End If

                                        lParent = 0
                                        ' The parent is looked up among the exported site group
                                        ' records by tree and translated through the mapping; no
                                        ' match leaves lParent at 0.
                                        For Each oNodeRecordloop0 In oNodeRecordloop.selectNodes("RECORD")
                                            If oNodeRecordloop0.selectSingleNode("SiteGroupTree").text = sParent Then
                                                lLoopParentID = glCInt(oNodeRecordloop0.selectSingleNode("SiteGroupID").text)
                                                lParent = glCInt(msGetTransferID(oClientInfo, "SiteGroupID", lLoopParentID))
                                                Exit For
                                            End If
                                        Next

                                        ' A group whose parent is not found in the export is
                                        ' attached directly under the target group.
                                        If lParent = Nothing Then
                                            'Wenn kein Parent existiert, ist die Zielseitengruppe der Parent
                                            lParent = lTargetSiteGroupID
                                        End If

                                        ' A bare row with ID and description is inserted first,
                                        ' then filled with all other fields, then placed in the
                                        ' group tree below lParent.
                                        If Not DataMethods.gbDBExists(oClientInfo, "SiteGRoupID", "tdCMSSiteGroups", "SiteGroupID=" & sTargetID) Then
                                            sSQL = "INSERT tdCMSSiteGroups(SiteGroupID,SiteGroupDesc) VALUES($1$,$2$)"
                                            sSQL = Replace(sSQL, "$1$", sTargetID)
                                            sSQL = Replace(sSQL, "$2$", gsStr2Sql(sNewGroupDesc))
                                            DataMethods2.glDBExecute(oClientInfo, sSQL)
                                        End If

                                        DataMethods2.glDBUpdate(oClientInfo, "tdCMSSiteGroups", sNewGroupTree, "SiteGroupID=" & sTargetID)

                                        dorrador.BusinessTasks.Base.General.GroupTreesT.gbInsertGroupTree(oClientInfo, "CMSSiteGroups", lParent, sTargetID, 3, sInsertGroupTree)

                                    Else
                                        ' An existing target group keeps its place in the tree and
                                        ' only gets its fields updated.
                                        DataMethods2.glDBUpdate(oClientInfo, "tdCMSSiteGroups", sOldGroupTree, "SiteGroupID=" & sTargetID)
                                    End If
                                End If
                            End If

                            '-------Search Engine -------------------------------------
                            If sRootName = "tdCMSSiteGroups" Then
                                ' After a site group is written, its SearchEngineKey, if set,
                                ' replaces the tdCMSDirectPage entry for that key and the current
                                ' database, with SiteID 0 and the group's direct category name.
                                lNewParentGroupID = glCInt(oNodeRecord.selectSingleNode("SiteGroupID").text)
                                sTargetID = msGetTransferID(oClientInfo, "SiteGroupID", lNewParentGroupID)
                                Dim sSearchEngineKey As String
                                Dim sDirectSearchCategory As String
                                sSearchEngineKey = DataMethods.gsGetDBValue(oClientInfo, "SearchEngineKey", "tdCMSSiteGroups", "SiteGroupID=" & glCInt(sTargetID))
                                sDirectSearchCategory = DataMethods.gsGetDBValue(oClientInfo, "DirectCategoryName", "tdCMSSiteGroups", "SiteGroupID=" & glCInt(sTargetID))
                                If sSearchEngineKey <> "" Then
                                    If DataMethods.gbDBExists(oClientInfo, "PageName", "tdCMSDirectPage", "PageName=" & gsStr2Sql(sSearchEngineKey) & " and DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                                        DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPage", "PageName=" & gsStr2Sql(sSearchEngineKey) & " and DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                                    End If
                                    sSQL = "INSERT tdCMSDirectPage(PageName,CategoryPath,SiteID,SiteGroupID,DatabaseName,DirectCategoryName)VALUES($1$,NULL,0,$2$,$3$,$4$)"
                                    sSQL = Replace(sSQL, "$1$", gsStr2Sql(sSearchEngineKey))
                                    sSQL = Replace(sSQL, "$2$", sTargetID)
                                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase))
                                    sSQL = Replace(sSQL, "$4$", gsStr2Sql(sDirectSearchCategory))
                                    DataMethods2.glDBExecute(oClientInfo, sSQL, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                                End If
                            End If
                            ' Sites get the same treatment, with SiteGroupID 0 and the site's
                            ' target ID.
                            If sRootName = "tdCMSSites" Then
                                Dim sSearchEngineKey As String
                                Dim sDirectSearchCategory As String
                                Dim lSiteID As Int32
                                lSiteID = glCInt(oNodeRecord.selectSingleNode("SiteID").text)
                                ' Zero means the record has no usable SiteID.
                                If lSiteID <> Nothing Then
                                    sTargetID = msGetTransferID(oClientInfo, "SiteID", lSiteID)
                                    sSearchEngineKey = DataMethods.gsGetDBValue(oClientInfo, "SearchEngineKey", "tdCMSSites", "SiteID=" & glCInt(sTargetID))
                                    sDirectSearchCategory = DataMethods.gsGetDBValue(oClientInfo, "DirectCategoryName", "tdCMSSiteGroups", "SiteGroupID=" & glCInt(sTargetID))
                                    If sSearchEngineKey <> "" Then
                                        If DataMethods.gbDBExists(oClientInfo, "PageName", "tdCMSDirectPage", "PageName=" & gsStr2Sql(sSearchEngineKey) & " and DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                                            DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPage", "PageName=" & gsStr2Sql(sSearchEngineKey) & " and DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                                        End If
                                        sSQL = "INSERT tdCMSDirectPage(PageName,CategoryPath,SiteID,SiteGroupID,DatabaseName,DirectCategoryName)VALUES($1$,NULL,$2$,0,$3$,$4$)"
                                        sSQL = Replace(sSQL, "$1$", gsStr2Sql(sSearchEngineKey))
                                        sSQL = Replace(sSQL, "$2$", sTargetID)
                                        sSQL = Replace(sSQL, "$3$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase))
                                        sSQL = Replace(sSQL, "$4$", gsStr2Sql(sDirectSearchCategory))
                                        DataMethods2.glDBExecute(oClientInfo, sSQL, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                                    End If
                                End If
                            End If

                        End If

                    Next
                End If
                oRecordset.Close()
            End If

            ' --------------------Dataview----------------------------------------
            If bDataview Then
                ' The original DataView ID follows the eight-character prefix, for example
                ' "DataView12" gives 12; the view is imported under a freshly drawn
                ' tsUserDataViews ID. A failed import logs both IDs and ends bExecute.
                lOrigID = glCInt(Mid(oNodeRecordloop.nodeName, 9))
                lNewDataviewID = RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViews")
                If Not dorrador.Sys.DataViews.DataViewTools.gbImportDataView(oClientInfo, lNewDataviewID, oNodeRecordloop.xml) Then
                    bExecute = True
                    oClientInfo.LogSysEvent("Fehler CMS Import - DataView_alt:" & lOrigID & " Neu:" & lNewDataviewID)
                    Exit Function
                End If

                'Seitentypen auf neue DataView umstellen
                sWhere = "DataView=" & lOrigID & " AND TemplateName=" & gsStr2Sql(msMappingName) & " AND TableName='tdCMSSiteTypes'"
                ' Unless second-level changes may be overwritten, site types listed in the change
                ' log keep their DataView.
                If Not bOverwriteChangedFields2 Then
                    sWhere = gsClauseAnd(sWhere, "tdCMSDataViews.SiteTypeID NOT IN (SELECT RecordID FROM tdCMSChangeLog WHERE EntityName='CMSSiteTypes')")
                End If
                ' Site type rows pointing at the original view are switched to the new ID stored
                ' negated, for example 12 to -30, so a later DataView node whose original ID is 30
                ' does not catch rows already moved. The normal path only touches site types
                ' mapped under this template in tdCMSTransferMapping; repair mode touches every
                ' row with the original view.
                If mbRepair Then
                    sWhere = "DataView=" & lOrigID
                    lResult = DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-" & lNewDataviewID & " FROM tdCMSDataViews inner join tdCMSSiteTypes on tdCMSDataViews.SiteTypeID = tdCMSSiteTypes.SiteTypeID", sWhere)
                Else
                    lResult = DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-" & lNewDataviewID & " FROM tdCMSDataViews inner join tdCMSSiteTypes on tdCMSDataViews.SiteTypeID = tdCMSSiteTypes.SiteTypeID inner join tdCMSTransferMapping on tdCMSTransferMapping.TransferID = tdCMSSiteTypes.SiteTypeID", sWhere)
                End If

                'Suchdefinitionen auf neue DataView umstellen
                sWhere = "UserDataViewID=" & lOrigID & " AND TemplateName= " & gsStr2Sql(msMappingName) & " AND TableName='tdCMSBusinessSearchDefinitions'"
                ' Search definitions get the same negated remapping, limited to definitions mapped
                ' under this template and, unless overwriting, not listed in the change log.
                If Not bOverwriteChangedFields2 Then
                    sWhere = gsClauseAnd(sWhere, "DefinitionID NOT IN (SELECT RecordID FROM tdCMSChangeLog WHERE EntityName='CMSBusinessSearchDefinitions')")
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdCMSBusinessSearchDefinitions", "UserDataViewID=-" & lNewDataviewID & " FROM tdCMSBusinessSearchDefinitions INNER JOIN tdCMSTransferMapping ON tdCMSTransferMapping.TransferID=tdCMSBusinessSearchDefinitions.DefinitionID", sWhere)

            End If

            ' Called for every node; it acts only for InfoPrint and Print nodes. The layouts it
            ' relinks must already carry negated DesignerIDs, so the layout table node has to come
            ' before the Print nodes in the export.
            If Not mbImportPrint(oClientInfo, oNodeRecordloop, bPrint, bInfoPrint) Then
                Exit Function
            End If

        Next

        ' Copies the template's image files once all records are written.
        mCopyImages(oClientInfo, msMappingName, sTemplate)

        'Negativ markierte DataView IDs zurücksetzen
        DataMethods2.glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-DataView", "DataView<0")

        DataMethods2.glDBUpdate(oClientInfo, "tdCMSBusinessSearchDefinitions", "UserDataViewID=-UserDataViewID", "UserDataViewID<0")

        'HtmlCache loeschen
        DataMethods2.gbUpdateMemo(oClientInfo, "tdCMSLayouts", "CacheLayout", "", "")

        ' Walks the target layout IDs from the first pass and passes the section XML of each
        ' layout's designer to gbTransferLayoutContent.
        For Each sTargetID In mcolLayouts
            lDesignerID = DataMethods.glGetDBValue(oClientInfo, "DesignerID", "tdCMSLayouts", "LayoutID=" & sTargetID, 0)
            testweise = dorrador.BusinessTasks.PrintServices.Section.gsGetSectionXML(oClientInfo, 0, lDesignerID)

            dorrador.BusinessTasks.CMS.CMSBaseUpdates.Layouts.gbTransferLayoutContent(oClientInfo, testweise, glCInt(sTargetID))
        Next

        ' A failure while saving the format file does not change the import result.
        Try
            Call oCMSFormat.bSaveFormatFile(oClientInfo)
        Catch ex As Exception

        End Try

        Call dorrador.FrontendSystem.DataView.DataViewTools.bDeleteUnused(oClientInfo)

        bExecute = True
    End Function

    ''' <summary>
    ''' Returns the target ID for one original: first from the collection, then, for any ID other
    ''' than "0", from gsGetMappingID, which may draw and store a new one; "0" maps to itself.
    ''' Example: "ID7" is missing, gsGetMappingID yields "42", and with bAddNewToCollection set it
    ''' is cached as "ID7", so the mapping table is queried once per original ID.
    ''' </summary>
    Private Function msGetMappingID(ByVal oClientinfo As ClientInfo, ByVal oCollection As dorrador.Sys.Tools.Collection, ByVal sTableName As String, ByVal sPKField As String, ByVal sOrigID As String, ByVal bGetNewRecordID As Boolean, ByVal bAddNewToCollection As Boolean) As String
        'Liefert die TransferID aus der Collection oder aus der Transfertabelle

        Dim sTransferID As String = String.Empty
        If oCollection.bItemExists("ID" & sOrigID) Then
            sTransferID = oCollection("ID" & sOrigID)
        Else
            If sOrigID <> "0" Then
                sTransferID = gsGetMappingID(oClientinfo, sTableName, sPKField, sOrigID, bGetNewRecordID)
            Else
                sTransferID = sOrigID
            End If
            If bAddNewToCollection Then
                oCollection.Add(sTransferID, "ID" & sOrigID)
            End If
        End If
        Return sTransferID
    End Function

    ''' <summary>
    ''' Translates a key field into the entity name used by the change log; unknown keys give an
    ''' empty string, which bExecute treats as unchanged.
    ''' </summary>
    Private Function msGetEntityName(ByVal sKeyField As String) As String
        Dim sEntityName As String = String.Empty
        Select Case sKeyField
            Case "ContentID"
                sEntityName = "CMSContents"
            Case "FormatID"
                sEntityName = "CMSFormats"
            Case "LayoutID"
                sEntityName = "CMSLayouts"
            Case "SiteID"
                sEntityName = "CMSSites"
            Case "StyleID"
                sEntityName = "CMSStyles"
            Case "SiteGroupID"
                sEntityName = "CMSSiteGroups"
            Case "StatusID"
                sEntityName = "CMSStatus"
            Case "SiteTypeID"
                sEntityName = "CMSSiteTypes"
            Case "ContentTypeID"
                sEntityName = "CMSContentTypes"
            Case "DefinitionID"
                sEntityName = "CMSBusinessSearchDefinitions"
            Case "CategoryID"
                sEntityName = "CMSBusinessSearchCategories"
            Case Else
                sEntityName = String.Empty
        End Select

        Return sEntityName

    End Function
    ''' <summary>
    ''' Key names without a case resolve to an empty string.
    ''' </summary>
    Private Function msGetTransferID(ByVal oClientInfo As ClientInfo, ByVal sKey As String, ByVal sValue As String) As String
        Return msGetTransferID(oClientInfo, sKey, sValue, False)
    End Function

    ''' <summary>
    ''' Resolves an original ID through the collections filled by the first pass. A failed
    ''' collection lookup raises an exception that the outer Catch turns into an empty string, so
    ''' callers put "" where an ID is unmapped. bValueasDefault only matters for key names without a
    ''' case, which then return the value itself.
    ''' </summary>
    Private Function msGetTransferID(ByVal oClientInfo As ClientInfo, ByVal sKey As String, ByVal sValue As String, ByVal bValueasDefault As Boolean) As String
        'TransferID aus den Collections ermitteln

        Dim sTransferID As String
        Dim oRec As Recordset
        Dim sNewID As String

        ' Empty input stays empty, which the sub-key check in bExecute treats as a missing
        ' reference.
        If String.IsNullOrEmpty(sValue) Then Return String.Empty

        Try
            Select Case sKey
                Case "ContentID"
                    sTransferID = mcolContents("ID" & sValue)
                Case "FormatID"
                    sTransferID = mcolFormats("ID" & sValue)
                Case "LayoutID"
                    sTransferID = mcolLayouts("ID" & sValue)
                Case "SiteID"
                    Try
                        sTransferID = mcolSites("ID" & sValue)
                    Catch ex As Exception
                        ' For the installed template an unmapped site resolves to its own ID if it
                        ' exists in the target, otherwise "0"; other templates get an empty
                        ' string.
                        If msInternalName = msMappingName Then
                            sTransferID = gsCStr(DataMethods.glGetDBValue(oClientInfo, "SiteID", "tdCMSSites", "SiteID=" & glCInt(sValue), 0))
                        Else
                            sTransferID = ""
                        End If
                    End Try
                Case "StyleID"
                    sTransferID = mcolStyles("ID" & sValue)
                Case "SiteTypeID"
                    sTransferID = mcolSiteTypes("ID" & sValue)
                Case "StatusID"
                    ' Negative status IDs are returned without mapping.
                    If (glCInt(sValue) < 0) Then
                        sTransferID = sValue
                    Else
                        sTransferID = mcolStatus("ID" & sValue)
                    End If
                Case "EventName"
                    sTransferID = sValue
                Case "SiteGroupID"
                    Try
                        sTransferID = mcolSiteGroups("ID" & sValue)
                    Catch ex As Exception
                        ' Same fallback for site groups, giving "0" when the group does not exist.
                        If msInternalName = msMappingName Then
                            sTransferID = DataMethods.gsGetDBValue(oClientInfo, "SiteGroupID", "tdCMSSiteGroups", "SiteGroupID=" & glCInt(sValue), "0")
                        Else
                            sTransferID = ""
                        End If
                    End Try
                Case "SiteTypeID"
                    'Sitetype must have an entity
                    sTransferID = mcolSiteTypes("ID" & sValue)
                Case "ContentTypeID"
                    'Contenttype must have an entity
                    sTransferID = mcolContentTypes("ID" & sValue)
                Case "MemberTypeID"
                    ' Member type IDs are site type IDs offset by 1000. Example: 1005 strips to
                    ' site type 5; if 5 maps to 42 the result is 1042, cached under "ID1005". A
                    ' value up to 1000 is used as the site type ID directly.
                    Try
                        sTransferID = mcolMemberTypes("ID" & sValue)
                    Catch ex As Exception
                        'MemberTypeID aus der verschobenen SiteTypeID ermitteln
                        Dim ilLoopSiteTypeID As Int32
                        ilLoopSiteTypeID = glCInt(sValue)
                        If ilLoopSiteTypeID > 1000 Then
                            ilLoopSiteTypeID = ilLoopSiteTypeID - 1000
                        End If
                        ilLoopSiteTypeID = glCInt(CStr(mcolSiteTypes("ID" & ilLoopSiteTypeID))) + 1000
                        mcolMemberTypes.Add(ilLoopSiteTypeID, "ID" & sValue)
                        sTransferID = gsCStr(ilLoopSiteTypeID)
                    End Try
                Case "MemberID"
                    ' An unmapped MemberID creates a new print section for the layout whose
                    ' DesignerID is the negated value, named after its site type description and
                    ' given 1000 plus the site type ID, which matches the member type offset; the
                    ' new section ID is cached.
                    Try
                        sTransferID = mcolMembers("ID" & sValue)
                    Catch ex As Exception
                        oRec = DataMethods.grsGetDBRecordset(oClientInfo, "DesignerID,SiteTypeDesc ,s.SiteTypeID", "tdcmsLayouts as l inner Join tdCMSSiteTypes as s on l.SiteTypeID = s.SiteTypeID", "DesignerID=-" & glCInt(sValue))
                        sNewID = gsCStr(dorrador.BusinessTasks.PrintServices.Section.glCreateNewSection(oClientInfo, oRec.Item("SiteTypeDesc").sValue, CStr(1000 + oRec.Item("SiteTypeID").lValue)))
                        mcolMembers.Add(sNewID, "ID" & sValue)
                        sTransferID = sNewID
                    End Try
                Case "ActionID"
                    ' Each unseen action gets the next tdPrintFormsAction ID.
                    Try
                        sTransferID = mcolActions("ID" & sValue)
                    Catch ex As Exception
                        sNewID = gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdPrintFormsAction"))
                        mcolActions.Add(sNewID, "ID" & sValue)
                        sTransferID = sNewID
                    End Try
                Case "DefinitionID"
                    sTransferID = mcolSearchDefinitions("ID" & sValue)
                Case "CategoryID"
                    sTransferID = mcolSearchCategories("ID" & sValue)
                ' For keys without a case the raw value is returned when bValueasDefault is set,
                ' otherwise an empty string.
                Case Else
                    If bValueasDefault Then
                        Return sValue
                    Else
                        Return ""
                    End If
            End Select
        Catch ex As Exception
            Return ""
        End Try

        Return sTransferID
    End Function

    ''' <summary>
    ''' Rewrites the elements named in sFields, separated by ";", inside the serialized record
    ''' sTemp, using the values from oNode. Example: sKey "LayoutID", sFields
    ''' "LayoutID;ParentLayoutID", and &lt;LayoutID&gt;9&lt;/LayoutID&gt; with 9 mapped to 31
    ''' becomes &lt;LayoutID&gt;31&lt;/LayoutID&gt;. An unmapped value becomes an empty element;
    ''' elements absent from oNode are left alone.
    ''' </summary>
    Private Function msReplaceField(ByVal oClientInfo As ClientInfo, ByVal sKey As String, ByVal sFields As String, ByVal oNode As XmlNode, ByVal sTemp As String) As String

        Dim oArray As String()
        Dim oNode0 As XmlNode
        Dim sField As String
        Dim sTransferID As String

        If Not String.IsNullOrEmpty(sFields) Then
            'Replace Felder
            oArray = Split(sFields, ";")
            For Each sField In oArray
                oNode0 = oNode.selectSingleNode(sField)
                If Not oNode0 Is Nothing Then
                    sTransferID = msGetTransferID(oClientInfo, sKey, oNode0.text)
                    sTemp = Replace(sTemp, "<" & sField & ">" & oNode0.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                End If
            Next
        End If
        Return sTemp
    End Function

    ''' <summary>
    ''' Remaps status IDs inside $CMSInfo:...$ placeholders in the text of each field named in
    ''' sFields, changing the XML node itself. The first segment may be Status_&lt;id&gt; or
    ''' temp_Status_&lt;id&gt;, and the sixth segment Status_&lt;id&gt;. Rewritten pieces carry a
    ''' Transfer marker so they are not matched again, and the markers are restored at the end.
    ''' </summary>
    Private Sub mReplaceCMSInfoField(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal oNode As XmlNode)
        Dim oArray As String()
        Dim oNode0 As XmlNode
        Dim sField As String
        Dim lStart As Integer
        Dim bEof As Boolean
        Dim lEnd As Integer
        Dim sHTML As String
        Dim sStatusField As String
        Dim sFieldArray As String()
        Dim sTransferID As String
        Dim lStatus As Int32
        Dim sTemp As String

        If Not String.IsNullOrEmpty(sFields) Then
            'Replace Felder
            oArray = Split(sFields, ";")
            For Each sField In oArray
                oNode0 = oNode.selectSingleNode(sField)
                If Not oNode0 Is Nothing Then
                    sHTML = oNode0.text
                    bEof = False
                    lEnd = 0

                    Do While Not bEof

                        ' Each placeholder runs from "$CMSInfo:" to the next "$"; lEnd moves the
                        ' next search on to that closing sign.
                        lStart = InStr(lEnd, sHTML, "$CMSInfo:")

                        If lStart > 0 Then
                            lEnd = InStr(lStart + 1, sHTML, "$")
                            ' The text between the prefix and the closing "$" is split on ";".
                            ' Example: "$CMSInfo:Status_3;x$" gives the segments "Status_3" and
                            ' "x".
                            sTemp = Mid(sHTML, lStart + Len("$CMSInfo:"), lEnd - lStart - Len("$CMSInfo:"))
                            sFieldArray = Split(sTemp, ";")
                            sStatusField = sFieldArray(0)

                            If Left(sStatusField, 7) = "Status_" Then
                                lStatus = glCInt(Mid(sStatusField, 8))
                            Else
                                lStatus = 0
                            End If

                            If lStatus <> 0 Then
                                sTransferID = msGetTransferID(oClientInfo, "StatusID", gsCStr(lStatus))
                                ' With status 3 mapped to 8, "$CMSInfo:Status_3;" becomes
                                ' "$CMSInfoTransfer:Status_8;". The marker keeps a chained mapping
                                ' such as 3 to 8 and 8 to 12 from turning the 8 into 12 on a later
                                ' match. All occurrences are replaced, and sHTML is refreshed so
                                ' the scan sees the new text.
                                oNode0.text = Replace(Replace(oNode0.text, "$CMSInfo:Status_" & gsCStr(lStatus) & ";", "$CMSInfoTransfer:Status_" & sTransferID & ";"), "$CMSInfo:Status_" & gsCStr(lStatus) & "$", "$CMSInfoTransfer:Status_" & sTransferID & "$")
                                sHTML = oNode0.text
                            End If

                            ' The temp_Status_ form is handled the same way, with the number after
                            ' twelve characters.
                            If Left(sStatusField, 12) = "temp_Status_" Then
                                lStatus = glCInt(Mid(sStatusField, 13))
                            Else
                                lStatus = 0
                            End If

                            If lStatus <> 0 Then
                                sTransferID = msGetTransferID(oClientInfo, "StatusID", gsCStr(lStatus))
                                oNode0.text = Replace(Replace(oNode0.text, "$CMSInfo:temp_Status_" & gsCStr(lStatus) & ";", "$CMSInfoTransfer:temp_Status_" & sTransferID & ";"), "$CMSInfo:temp_Status_" & gsCStr(lStatus) & "$", "$CMSInfoTransfer:temp_Status_" & sTransferID & "$")
                                sHTML = oNode0.text
                            End If

                            Try
                                ' A sixth segment holding Status_<id> is mapped using the
                                ' ";TransferStatus_" marker; placeholders with fewer segments
                                ' raise an index error that is ignored.
                                sStatusField = sFieldArray(5)
                                If Left(sStatusField, 7) = "Status_" Then
                                    lStatus = glCInt(Mid(sStatusField, 8))
                                Else
                                    lStatus = 0
                                End If

                                If lStatus <> 0 Then
                                    sTransferID = msGetTransferID(oClientInfo, "StatusID", gsCStr(lStatus))
                                    oNode0.text = Replace(Replace(oNode0.text, ";Status_" & gsCStr(lStatus) & ";", ";TransferStatus_" & sTransferID & ";"), ";Status_" & gsCStr(lStatus) & "$", ";TransferStatus_" & sTransferID & "$")
                                    sHTML = oNode0.text
                                End If

                            Catch

                            End Try

                        Else

                            bEof = True

                        End If
                    Loop

                    ' The markers are turned back into the normal forms once the scan has ended.
                    oNode0.text = Replace(oNode0.text, "$CMSInfoTransfer:Status_", "$CMSInfo:Status_")
                    oNode0.text = Replace(oNode0.text, "$CMSInfoTransfer:temp_Status_", "$CMSInfo:temp_Status_")
                    oNode0.text = Replace(oNode0.text, ";TransferStatus_", ";Status_")

                End If
            Next
        End If

    End Sub

    'Ersetzung der Status IDs in $CMSInfo Platzhaltern
    '---------------------------------------------------------------------
    Private Function msReplaceCMSInfoField(ByVal oClientInfo As ClientInfo, ByVal sHTML As String) As String
        ' String version of the $CMSInfo rewrite, used on print section designs: same segments,
        ' same Transfer markers and same final restore, returning the new text instead of changing
        ' a node.
        Dim lStart As Integer
        Dim bEof As Boolean
        Dim lEnd As Integer
        Dim sStatusField As String
        Dim sFieldArray As String()
        Dim sTransferID As String
        Dim lStatus As Int32
        Dim sTemp As String

        bEof = False

        Do While Not bEof

            lStart = InStr(lEnd, sHTML, "$CMSInfo:")

            If lStart > 0 Then
                lEnd = InStr(lStart + 1, sHTML, "$")
                sTemp = Mid(sHTML, lStart + Len("$CMSInfo:"), lEnd - lStart - Len("$CMSInfo:"))
                sFieldArray = Split(sTemp, ";")
                sStatusField = sFieldArray(0)

                If Left(sStatusField, 7) = "Status_" Then
                    lStatus = glCInt(Mid(sStatusField, 8))
                Else
                    lStatus = 0
                End If

                If lStatus <> 0 Then
                    sTransferID = msGetTransferID(oClientInfo, "StatusID", gsCStr(lStatus))
                    sHTML = Replace(Replace(sHTML, "$CMSInfo:Status_" & gsCStr(lStatus) & ";", "$CMSInfoTransfer:Status_" & sTransferID & ";"), "$CMSInfo:Status_" & gsCStr(lStatus) & "$", "$CMSInfoTransfer:Status_" & sTransferID & "$")
                End If

                If Left(sStatusField, 12) = "temp_Status_" Then
                    lStatus = glCInt(Mid(sStatusField, 13))
                Else
                    lStatus = 0
                End If

                If lStatus <> 0 Then
                    sTransferID = msGetTransferID(oClientInfo, "StatusID", gsCStr(lStatus))
                    sHTML = Replace(Replace(sHTML, "$CMSInfo:temp_Status_" & gsCStr(lStatus) & ";", "$CMSInfoTransfer:temp_Status_" & sTransferID & ";"), "$CMSInfo:temp_Status_" & gsCStr(lStatus) & "$", "$CMSInfoTransfer:temp_Status_" & sTransferID & "$")

                End If

                Try
                    sStatusField = sFieldArray(5)
                    If Left(sStatusField, 7) = "Status_" Then
                        lStatus = glCInt(Mid(sStatusField, 8))
                    Else
                        lStatus = 0
                    End If

                    If lStatus <> 0 Then
                        sTransferID = msGetTransferID(oClientInfo, "StatusID", gsCStr(lStatus))
                        sHTML = Replace(Replace(sHTML, ";Status_" & gsCStr(lStatus) & ";", ";TransferStatus_" & sTransferID & ";"), ";Status_" & gsCStr(lStatus) & "$", ";TransferStatus_" & sTransferID & "$")
                    End If

                Catch

                End Try

            Else

                bEof = True

            End If
        Loop

        sHTML = Replace(sHTML, "$CMSInfoTransfer:Status_", "$CMSInfo:Status_")
        sHTML = Replace(sHTML, "$CMSInfoTransfer:temp_Status_", "$CMSInfo:temp_Status_")
        sHTML = Replace(sHTML, ";TransferStatus_", ";Status_")

        Return sHTML
    End Function

    ''' <summary>
    ''' Remaps IDs inside link placeholders of a print design. "$CMSLink:" placeholders end at the
    ''' next "$", "$CMSLink2:" ones at "$CMSLink2$". Segments separated by ";" are: text, site
    ''' group, site, format, a comma list of status IDs, two copied segments, layout, and a final
    ''' copied segment.
    ''' </summary>
    Private Function msReplaceCMSLinkField(ByVal oClientInfo As ClientInfo, ByVal sHTML As String) As String
        Dim lStart As Integer
        Dim lEnd As Integer
        Dim sTemp As String
        Dim sField As String
        Dim sTemp2 As String
        Dim bEof As Boolean
        Dim bEof2 As Boolean
        Dim sFieldArray As String()
        Dim lStartPos As Integer
        Dim lEndPos As Integer
        Dim sFormat As String
        Dim sStatus As String

        bEof = False
        bEof2 = False
        Dim sLink As String = String.Empty

        ' CMSLink aufsplitten und erneuern
        '
        bEof = False
        bEof2 = False

        Do While Not bEof

            lStart = InStr(lEnd, sHTML, "$CMSLink:")

            If lStart > 0 Then
                lEnd = InStr(lStart + 1, sHTML, "$")
                sTemp = Mid(sHTML, lStart + Len("$CMSLink:"), lEnd - lStart - Len("$CMSLink:"))
                sFieldArray = Split(sTemp, ";")

                '$CMSLink:TEXT;SEITENGRUPPE;SITE;FORMAT;STATUS;...;LAYOUT;SPEZIALTEXT
                Try
                    ' Example: "$CMSLink:Home;4;7;2;3,5;a;b;9;c" with every ID mapped keeps the
                    ' same form with target IDs; the status list is mapped entry by entry and
                    ' keeps its commas.
                    sLink = sFieldArray(0) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "SiteGroupID", sFieldArray(1)) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "SiteID", sFieldArray(2)) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "FormatID", sFieldArray(3)) & ";"

                    sField = ""
                    'Alle Status durch Komma getrennt transferieren
                    For Each sStatus In Split(sFieldArray(4), ",")
                        If sField <> "" Then sField = sField & ","
                        sField = sField & msGetTransferID(oClientInfo, "StatusID", sStatus)
                    Next

                    sLink = sLink & sField & ";"
                    sLink = sLink & sFieldArray(5) & ";"
                    sLink = sLink & sFieldArray(6) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "LayoutID", sFieldArray(7)) & ";"
                    sLink = sLink & sFieldArray(8)
                Catch
                    sLink = Mid(sLink, 1, sLink.Length - 1)
                End Try
                ' The rewritten link carries "$CMSLinkTransfer:" so the next search does not find
                ' it again; the plain prefix is restored at the end.
                sHTML = Replace(sHTML, "$CMSLink:" & sTemp, "$CMSLinkTransfer:" & sLink)
            Else    'kein Magic Link mehr im HTML
                bEof = True
            End If

        Loop

        bEof2 = False
        lEnd = 0

        Do While Not bEof2

            lStart = InStr(lEnd, sHTML, "$CMSLink2:")

            If lStart > 0 Then
                lEnd = InStr(lStart + 1, sHTML, "$CMSLink2$")
                sTemp = Mid(sHTML, lStart + Len("$CMSLink2:"), lEnd - lStart - Len("$CMSLink2:"))

                sTemp2 = sTemp
                sFormat = ""
                ' A date format block from "$CMSFormatDateStart$" to "$CMSFormatDateEnd$" may
                ' contain ";", so it is swapped for a placeholder before splitting and put back
                ' into the first segment.
                lStartPos = InStr(0, sTemp, "$CMSFormatDateStart$")
                If lStartPos > 0 Then
                    lEndPos = InStr(lStartPos, sTemp, "$CMSFormatDateEnd$")
                    sFormat = Mid(sTemp, lStartPos, lEndPos - lStartPos + Len("$CMSFormatDateEnd$"))

                    sTemp = Replace(sTemp, sFormat, "$CMSFormatDateTransfer$")
                End If

                sFieldArray = Split(sTemp, ";")

                Try
                    sLink = sFieldArray(0) & ";"

                    'Datumsformatierung wieder einsetzen
                    sLink = Replace(sLink, "$CMSFormatDateTransfer$", sFormat)

                    sLink = sLink & msGetTransferID(oClientInfo, "SiteGroupID", sFieldArray(1)) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "SiteID", sFieldArray(2)) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "FormatID", sFieldArray(3)) & ";"

                    sField = ""
                    'Alle Status durch Komma getrennt transferieren
                    For Each sStatus In Split(sFieldArray(4), ",")
                        If sField <> "" Then sField = sField & ","
                        sField = sField & msGetTransferID(oClientInfo, "StatusID", sStatus)
                    Next

                    sLink = sLink & sField & ";"
                    sLink = sLink & sFieldArray(5) & ";"
                    sLink = sLink & sFieldArray(6) & ";"
                    sLink = sLink & msGetTransferID(oClientInfo, "LayoutID", sFieldArray(7)) & ";"
                    sLink = sLink & sFieldArray(8)
                Catch
                    sLink = Mid(sLink, 1, sLink.Length - 1)
                End Try
                ' The original body sTemp2, still holding the format block, is what gets replaced
                ' in the text.
                sHTML = Replace(sHTML, "$CMSLink2:" & sTemp2, "$CMSLink2Transfer:" & sLink)
            Else    'kein Magic Link mehr im HTML
                bEof2 = True
            End If

        Loop

        ' Both Transfer prefixes are restored once no untouched link remains.
        sHTML = Replace(sHTML, "$CMSLinkTransfer:", "$CMSLink:")
        sHTML = Replace(sHTML, "$CMSLink2Transfer:", "$CMSLink2:")

        Return sHTML
    End Function

    ''' <summary>
    ''' Maps the ID in "CMSSetStatus_&lt;id&gt;" markers, read up to the next "_" or "&lt;". Only occurrences
    ''' followed by "&lt;" or "_" are replaced, and an ID of 0 or non-numeric text is left alone.
    ''' The Transfer form no longer matches "CMSSetStatus_", so rewritten markers are not mapped
    ''' twice.
    ''' </summary>
    Private Function msReplaceCMSSetStatusField(ByVal oClientInfo As ClientInfo, ByVal sHTML As String) As String
        Dim sTemp As String = ""
        Dim lStartLink As Integer
        Dim lEndLink As Integer
        Dim lLen As Integer
        Dim sTransferID2 As String
        Dim bEof As Boolean

        bEof = False

        Do While Not bEof

            ' Each search starts at the end of the previous marker, so the scan moves forward
            ' through the text.
            lStartLink = InStr(lEndLink, sHTML, "CMSSetStatus_")

            If lStartLink > 0 Then
                lEndLink = InStr(lStartLink + Len("CMSSetStatus_"), sHTML, "_")
                lLen = InStr(lStartLink + Len("CMSSetStatus_"), sHTML, "<")
                ' The ID ends at whichever of "_" and "<" comes first; with neither, it runs to
                ' the end of the text.
                If lEndLink = 0 Or (lLen > 0 And lLen < lEndLink) Then lEndLink = lLen
                If lEndLink = 0 Then lEndLink = Len(sHTML) + 1
                lLen = lEndLink - lStartLink - Len("CMSSetStatus_")

                If lLen > 0 Then
                    sTemp = Mid(sHTML, lStartLink + Len("CMSSetStatus_"), lLen)
                End If

                ' Example: "CMSSetStatus_12<" with 12 mapped to 20 becomes
                ' "CMSSetStatusTransfer_20<" and, after the final restore, "CMSSetStatus_20<".
                If glCInt(sTemp) <> 0 Then
                    sTransferID2 = msGetTransferID(oClientInfo, "StatusID", sTemp)
                    sHTML = Replace(sHTML, "CMSSetStatus_" & sTemp & "<", "CMSSetStatusTransfer_" & sTransferID2 & "<")
                    sHTML = Replace(sHTML, "CMSSetStatus_" & sTemp & "_", "CMSSetStatusTransfer_" & sTransferID2 & "_")
                End If
            Else
                bEof = True
            End If
        Loop

        sHTML = Replace(sHTML, "CMSSetStatusTransfer_", "CMSSetStatus_")

        Return sHTML
    End Function

    ''' <summary>
    ''' Handles columns whose referenced entity is named in another column of the same record, plus
    ''' nested search definition IDs. For tdCMSLinks, Param is mapped according to TargetType; for
    ''' tdCMSMenu, AbsoluteGroup according to BaseEntityTree; other target types keep their value.
    ''' </summary>
    Private Function msReplaceSpecial(ByVal oClientInfo As ClientInfo, ByVal oNode As XmlNode, ByVal sTable As String, ByVal sTemp As String) As String
        Dim sField As String
        Dim oNode0 As XmlNode
        Dim oNode1 As XmlNode
        Dim sTransferID As String
        Dim sTargetType As String
        Dim sSearchDefinitionID As String

        If sTable = "tdCMSLinks" Then
            sField = "Param"
            oNode0 = oNode.selectSingleNode("TargetType")
            oNode1 = oNode.selectSingleNode(sField)
            sTargetType = oNode0.text
            Select Case sTargetType
                Case "CMSSites"
                    sTransferID = msGetTransferID(oClientInfo, "SiteID", oNode1.text)
                    sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                Case "CMSSiteGroups"
                    sTransferID = msGetTransferID(oClientInfo, "SiteGroupID", oNode1.text)
                    sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                Case "CMSStatus"
                    sTransferID = msGetTransferID(oClientInfo, "StatusID", oNode1.text)
                    sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
            End Select
        End If

        If sTable = "tdCMSMenu" Then
            sField = "AbsoluteGroup"
            oNode0 = oNode.selectSingleNode("BaseEntityTree")
            oNode1 = oNode.selectSingleNode(sField)
            sTargetType = oNode0.text
            Select Case sTargetType
                Case "CMSSiteGroups"
                    sTransferID = msGetTransferID(oClientInfo, "SiteGroupID", oNode1.text)
                    sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                Case "CMSStatus"
                    sTransferID = msGetTransferID(oClientInfo, "StatusID", oNode1.text)
                    sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
            End Select
        End If

        If sTable = "tdCMSSiteTypeBusinessSearch" Then
            sField = "SearchDefinitions"
            oNode1 = oNode.selectSingleNode(sField)
            If Not oNode1 Is Nothing Then
                ' Every DefinitionID element inside the record is remapped using the list gathered
                ' in the first pass. Example: msDefinitionIDs "12;15;" with 12 mapped to 40 turns
                ' <DefinitionID>12</DefinitionID> into <DefinitionID>40</DefinitionID>; the empty
                ' entry after the last ";" is skipped.
                For Each sSearchDefinitionID In Split(msDefinitionIDs, ";")
                    If sSearchDefinitionID.Length > 0 Then
                        sTransferID = msGetTransferID(oClientInfo, "DefinitionID", sSearchDefinitionID)
                        sTemp = Replace(sTemp, "<DefinitionID>" & sSearchDefinitionID & "</DefinitionID>", "<DefinitionID>" & sTransferID & "</DefinitionID>")
                    End If
                Next
            End If
        End If

        ' The category of a search definition is always mapped through the category collection.
        If sTable = "tdCMSBusinessSearchDefinitions" Then
            sField = "CategoryID"
            oNode1 = oNode.selectSingleNode(sField)
            sTransferID = msGetTransferID(oClientInfo, "CategoryID", oNode1.text)
            sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
        End If

        ' A status DefaultValue holds an ID of the entity named by DefaultType and is mapped
        ' through the matching collection; other types keep the value.
        If sTable = "tdCMSStatus" Then
            sField = "DefaultValue"
            oNode0 = oNode.selectSingleNode("DefaultType")
            oNode1 = oNode.selectSingleNode(sField)

            If Not oNode0 Is Nothing Then
                Select Case oNode0.text
                    Case "CMSLayouts"
                        sTransferID = msGetTransferID(oClientInfo, "LayoutID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSFormats"
                        sTransferID = msGetTransferID(oClientInfo, "FormatID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSContents"
                        sTransferID = msGetTransferID(oClientInfo, "ContentID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSStatus"
                        sTransferID = msGetTransferID(oClientInfo, "StatusID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSSites"
                        sTransferID = msGetTransferID(oClientInfo, "SiteID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSSiteGroups"
                        sTransferID = msGetTransferID(oClientInfo, "SiteGroupID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSSiteTypes"
                        sTransferID = msGetTransferID(oClientInfo, "SiteTypeID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSContentTypes"
                        sTransferID = msGetTransferID(oClientInfo, "ContentTypeID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                    Case "CMSStyles"
                        sTransferID = msGetTransferID(oClientInfo, "StyleID", oNode1.text)
                        sTemp = Replace(sTemp, "<" & sField & ">" & oNode1.text & "</" & sField & ">", "<" & sField & ">" & sTransferID & "</" & sField & ">")
                End Select
            End If
        End If
        Return sTemp
    End Function

    ''' <summary>
    ''' Copies every file from the template's Images folder into a Webshop folder below the document
    ''' path, whose database part is encoded with gsEncryptString. The target folder is created
    ''' first; a missing source folder ends the copy.
    ''' </summary>
    Private Sub mCopyImages(ByVal oClientInfo As ClientInfo, ByVal sTarget As String, ByVal sTemplate As String)
        Dim oFile As File
        Dim oFolder As Folder
        Dim sTargetFile As String
        Dim sFolder As String = oClientInfo.sDocPath & "\" & gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase) & "\Webshop\"
        gbCreateFolder(sFolder)
        Dim oSourceFile As String

        'Quellordner
        sFolder = oClientInfo.sAppPath & "\Template\CMS\" & sTarget & "\SiteGroups\" & sTemplate & "\Images\"
        oFolder = GetFolder(sFolder)
        If oFolder Is Nothing Then Exit Sub

        For Each oFile In oFolder.Files
            sTargetFile = oClientInfo.sDocPath & "\" & gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase) & "\Webshop\" & oFile.Name
            oSourceFile = sFolder & oFile.Name

            CopyFile(oSourceFile, sTargetFile, True)
        Next

    End Sub

    'Import der Druckformulare
    '----------------------------------------------
    Private Function mbImportPrint(ByVal oClientInfo As ClientInfo, ByVal oTable As XmlNode, ByVal bPrint As Boolean, ByVal bInfoPrint As Boolean) As Boolean
        ' Imports print data. An InfoPrint node holds member types, members and actions whose IDs
        ' are remapped; member types and members replace any row with the same new ID, while
        ' actions are only inserted. A Print<n> node holds one section design, which is rewritten
        ' and imported under the designer ID mapped from n.
        Dim lDesignerID As Int32
        Dim iLayoutId As Integer
        Dim oRecord As XmlNode
        Dim oMapField As XmlNode
        Dim oRecord0 As XmlNode
        Dim oDesign As XmlDocument
        Dim oDesignFieldDoc As XmlDocument
        Dim sDesign As String
        Dim sSectionDesign As String
        Dim iCTypeID As Integer
        Dim sdFields As XmlNodeList
        Dim oProp As dorrador.Sys.Tools.DynamicObjectProperty
        Dim sFormat As String
        Dim scid As String
        Dim sName As String
        Dim sCPrefix As String
        Dim oField As XmlNode

        If bInfoPrint Then
            'Memberinfos müssen direkt importiert werden, da sie die neuen MemberIDs ergeben

            For Each oRecord In oTable.childNodes
                ' Member type IDs come from the site type mapping offset by 1000, so they line up
                ' with the member type given to sections created for layouts.
                For Each oRecord0 In oRecord.selectNodes("tdPrintFormsMemberTypes/RECORDSET/RECORD")
                    sDesign = oRecord0.xml

                    sDesign = msReplaceField(oClientInfo, "MemberTypeID", "MemberTypeID", oRecord0, sDesign)

                    sDesign = "<RECORDSET>" & sDesign & "</RECORDSET>"

                    oDesignFieldDoc = New XmlDocument
                    oDesignFieldDoc.loadXML(sDesign)

                    ' Deleting the row with the new ID first lets a repeated import replace it
                    ' instead of adding a second row.
                    DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsMemberTypes", "MemberTypeID=" & glCInt(oDesignFieldDoc.selectSingleNode("RECORDSET/RECORD/MemberTypeID").text))

                    If Not gbInsertFromXML(oClientInfo, "tdPrintFormsMemberTypes", oDesignFieldDoc.selectSingleNode("RECORDSET")) Then
                    End If

                Next

                'Designinfo-----------------------
                For Each oRecord0 In oRecord.selectNodes("tdPrintFormMembers/RECORDSET/RECORD")
                    sDesign = oRecord0.xml

                    ' Mapping MemberID may create a new section for the layout whose DesignerID is
                    ' the negated original.
                    sDesign = msReplaceField(oClientInfo, "MemberID", "MemberID", oRecord0, sDesign)
                    sDesign = msReplaceField(oClientInfo, "MemberTypeID", "MemberTypeID", oRecord0, sDesign)

                    sDesign = "<RECORDSET>" & sDesign & "</RECORDSET>"

                    oDesignFieldDoc = New XmlDocument
                    oDesignFieldDoc.loadXML(sDesign)

                    DataMethods2.glDBDelete(oClientInfo, "tdPrintFormMembers", "MemberID=" & glCInt(oDesignFieldDoc.selectSingleNode("RECORDSET/RECORD/MemberID").text))

                    If Not gbInsertFromXML(oClientInfo, "tdPrintFormMembers", oDesignFieldDoc.selectSingleNode("RECORDSET")) Then
                    End If

                Next
                For Each oRecord0 In oRecord.selectNodes("tdPrintFormsAction/RECORDSET/RECORD")
                    sDesign = oRecord0.xml

                    sDesign = msReplaceField(oClientInfo, "MemberID", "MemberID", oRecord0, sDesign)
                    sDesign = msReplaceField(oClientInfo, "MemberTypeID", "MemberTypeID", oRecord0, sDesign)
                    ' Actions are inserted without a prior delete, each with a newly drawn or
                    ' cached action ID.
                    sDesign = msReplaceField(oClientInfo, "ActionID", "ActionID", oRecord0, sDesign)

                    sDesign = "<RECORDSET>" & sDesign & "</RECORDSET>"

                    oDesignFieldDoc = New XmlDocument
                    oDesignFieldDoc.loadXML(sDesign)

                    If Not gbInsertFromXML(oClientInfo, "tdPrintFormsAction", oDesignFieldDoc.selectSingleNode("RECORDSET")) Then
                    End If

                Next
            Next
        End If

        If bPrint Then
            ' The number after "Print" is the original designer ID; its MemberID mapping gives the
            ' section that receives the design.
            iLayoutId = glCInt(Mid(oTable.nodeName, 6))

            lDesignerID = glCInt(msGetTransferID(oClientInfo, "MemberID", gsCStr(iLayoutId)))

            ' Action and member type references are rewritten in the node text before the page is
            ' serialized.
            For Each oMapField In oTable.selectNodes("wfSectionPage/wfSectionRow/wfSectionField/ActionID")
                oMapField.text = msGetTransferID(oClientInfo, "ActionID", oMapField.text)
            Next

            For Each oMapField In oTable.selectNodes("wfSectionPage/wfSectionRow/wfSectionField/MemberType")
                oMapField.text = msGetTransferID(oClientInfo, "MemberTypeID", oMapField.text)
            Next

            sSectionDesign = oTable.selectSingleNode("wfSectionPage").xml

            'ContentType IDs zuerst auf Temp setzen
            For Each oProp In moContentTypes
                iCTypeID = glCInt(oProp.vntValue)
                sCPrefix = DataMethods.gsGetDBValue(oClientInfo, "ContentPrefix", "tdCMSContentTypeClasses inner join tdCMSContentTypes on tdCMSContentTypeClasses.ContentTypeClassID = tdCMSContentTypes.ContentTypeClassID", "ContentTypeID=" & iCTypeID)
                sSectionDesign = Replace(sSectionDesign, sCPrefix & Mid(oProp.sName, 3), sCPrefix & "Temp_" & Mid(oProp.sName, 3))
            Next

            'Temp auf neue ContentType IDs setzen
            For Each oProp In moContentTypes
                iCTypeID = glCInt(oProp.vntValue)
                sCPrefix = DataMethods.gsGetDBValue(oClientInfo, "ContentPrefix", "tdCMSContentTypeClasses inner join tdCMSContentTypes on tdCMSContentTypeClasses.ContentTypeClassID = tdCMSContentTypes.ContentTypeClassID", "ContentTypeID=" & iCTypeID)
                sSectionDesign = Replace(sSectionDesign, sCPrefix & "Temp_" & Mid(oProp.sName, 3), sCPrefix & gsCStr(iCTypeID))
            Next

            'Layout IDs zuerst auf Temp setzen
            For Each oProp In moLayouts
                iCTypeID = glCInt(Mid(oProp.sName, 3))
                sSectionDesign = System.Text.RegularExpressions.Regex.Replace(sSectionDesign, "Design:" & iCTypeID & "(?!\d)", "Design:Temp_" & iCTypeID)
            Next

            'Temp auf neue Layout IDs setzen
            For Each oProp In moLayouts
                iCTypeID = glCInt(Mid(oProp.sName, 3))
                sSectionDesign = System.Text.RegularExpressions.Regex.Replace(sSectionDesign, "Design:Temp_" & iCTypeID & "(?!\d)", "Design:" & gsCStr(oProp.vntValue))
            Next

            ' The status and link marker rewrites run on the whole section page text.
            sSectionDesign = msReplaceCMSSetStatusField(oClientInfo, sSectionDesign)
            sSectionDesign = msReplaceCMSInfoField(oClientInfo, sSectionDesign)
            sSectionDesign = msReplaceCMSLinkField(oClientInfo, sSectionDesign)

            oDesign = New XmlDocument
            oDesign.loadXML(sSectionDesign)

            'Formate in den Feldparametern ersetzen
            sdFields = oDesign.documentElement.selectNodes("wfSectionRow/wfSectionField/CustomFieldParams")
            sFormat = String.Empty
            scid = String.Empty
            sName = String.Empty
            For Each oField In sdFields
                Try
                    sFormat = Mid(oField.text, InStr(-1, oField.text, "<txtFormatID>") + 13, InStr(-1, oField.text, "</txtFormatID>") - (InStr(-1, oField.text, "<txtFormatID>") + 13))
                    If sFormat.Length > 0 Then
                        ' Format IDs here go through the first pass's mapping, so formats kept
                        ' under their own IDs stay; an unknown one gets a new mapping.
                        oField.text = Replace(oField.text, "<txtFormatID>" & sFormat & "</txtFormatID>", "<txtFormatID>" & msGetMappingID(oClientInfo, mcolFormats, "tdCMSFormats", "FormatID", sFormat, True, True) & "</txtFormatID>")

                        Try
                            scid = Mid(oField.text, InStr(-1, oField.text, "<txtFormatIDExt>") + 16, InStr(-1, oField.text, "</txtFormatIDExt>") - (InStr(-1, oField.text, "<txtFormatIDExt>") + 16))

                            sName = DataMethods.gsGetDBValue(oClientInfo, "FormatDesc", "tdCMSFormats", "FormatID=" & msGetMappingID(oClientInfo, mcolFormats, "tdCMSFormats", "FormatID", sFormat, True, True))

                            oField.text = Replace(oField.text, "<txtFormatIDExt>" & scid & "</txtFormatIDExt>", "<txtFormatIDExt>" & sName & "</txtFormatIDExt>")
                        Catch
                            scid = String.Empty
                        End Try

                    End If
                Catch
                    sFormat = String.Empty
                End Try
            Next

            ' gbSectionImport stores the design under the new designer ID; on failure both IDs are
            ' logged and the function ends.
            If Not dorrador.BusinessTasks.PrintServices.Section.gbSectionImport(oClientInfo, CStr(lDesignerID), oDesign) Then
                mbImportPrint = True
                Call oClientInfo.LogSysEvent("Fehler CMS Import - Design_alt:" & CStr(iLayoutId) & " Neu:" & CStr(lDesignerID))
                Exit Function
            End If
            ' Layouts marked in bExecute with the negated original ID now point at the new
            ' section.
            If iLayoutId > 0 Then
                DataMethods2.glDBUpdate(oClientInfo, "tdCMSLayouts", "DesignerID=" & CStr(lDesignerID), "DesignerID=-" & CStr(iLayoutId))
            End If
        End If

        mbImportPrint = True
    End Function

    ' Muss public sein, damit der Import auch Objekte verlinken kann
    Public Function gsGetMappingID(ByVal oclientinfo As ClientInfo, ByVal sTableName As String, ByVal sPKField As String, ByVal sOrigID As String, ByVal bGetNewRecordID As Boolean) As String
        ' Looks up or creates the persistent mapping of an original ID for one table and template.
        ' In normal mode TransferID is read from tdCMSTransferMapping; if none exists and
        ' bGetNewRecordID is set, the next record ID of the table is drawn and stored, otherwise
        ' the empty lookup result is returned.
        Dim sSQL As String
        Dim sTransferID As String

        ' Repair mode keeps original IDs: it makes sure the table has a counter row, drawing one
        ' ID if not, and then updates MaxRecordID. Example: original 50 with MaxRecordID 40 sets
        ' it to 50, while a MaxRecordID of 60 stays.
        If mbRepair Then
            If Not DataMethods.gbDBExists(oclientinfo, "MaxRecordID", "tsRecordIDs", "TableName=" & gsStr2Sql(sTableName)) Then
                sTransferID = gsCStr(RecordID.glGetNextRecordID(oclientinfo, sTableName))
            End If

            'Nur für Reparaturzwecke: RecordIDs auf den Ursprungswert anheben
            DataMethods2.glDBUpdate(oclientinfo, "tsRecordIDs", "MaxRecordID=" & glCInt(sOrigID), "TableName=" & gsStr2Sql(sTableName) & " and MaxRecordID<" & glCInt(sOrigID))
            Return sOrigID

        Else

            sTransferID = DataMethods.gsGetDBValue(oclientinfo, "TransferID", "tdCMSTransferMapping", "TableName=" & gsStr2Sql(sTableName) & " AND OrigID=" & gsStr2Sql(sOrigID) & " AND TemplateName=" & gsStr2Sql(msMappingName))
            ' The new mapping row ties table, original ID and template to the drawn ID, so later
            ' imports of this template reuse it.
            If bGetNewRecordID And String.IsNullOrEmpty(sTransferID) Then
                sSQL = "INSERT tdCMSTransferMapping(TableName,OrigID,TransferID,TemplateName) Values($1$,$2$,$3$,$4$)"
                sTransferID = gsCStr(RecordID.glGetNextRecordID(oclientinfo, sTableName))

                sSQL = Replace(sSQL, "$1$", gsStr2Sql(sTableName))
                sSQL = Replace(sSQL, "$2$", gsStr2Sql(sOrigID))
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(sTransferID))
                sSQL = Replace(sSQL, "$4$", gsStr2Sql(msMappingName))
                DataMethods2.glDBExecute(oclientinfo, sSQL)
            End If
        End If

        Return sTransferID
    End Function

    ''' <summary>
    ''' Node-level link rewrite for the fields named in sFields, run by bExecute before a record is
    ''' serialized. It maps the same nine segments as msReplaceCMSLinkField in both "$CMSLink:" and
    ''' "$CMSLink2:" placeholders, replacing the placeholder body directly instead of through
    ''' Transfer markers, and writes the result back into the node text.
    ''' </summary>
    Private Sub mReplaceCMSLinkField(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal oNode As XmlNode)
        Dim oArray As String()
        Dim lEnd As Integer
        Dim bEof As Boolean = False
        Dim bEof2 As Boolean
        bEof2 = False
        Dim lStart As Integer
        Dim oNode0 As XmlNode
        Dim sField As String
        Dim sTemp As String
        Dim sClink As String = String.Empty
        Dim sHTML As String
        Dim sFieldArray As String()
        Dim sStatus As String
        Dim sTransferID As String

        If sFields.Length > 0 Then
            'Replace Felder
            oArray = Split(sFields, ";")
            For Each sField In oArray
                oNode0 = oNode.selectSingleNode(sField)
                If Not oNode0 Is Nothing Then
                    sHTML = oNode0.text
                    bEof = False
                    bEof2 = False
                    lEnd = 0

                    Do While Not bEof

                        ' Each body runs to the next "$", and the following search resumes after
                        ' it.
                        lStart = InStr(lEnd, sHTML, "$CMSLink:")

                        If lStart > 0 Then
                            lEnd = InStr(lStart + 1, sHTML, "$")
                            sTemp = Mid(sHTML, lStart + Len("$CMSLink:"), lEnd - lStart - Len("$CMSLink:"))
                            sFieldArray = Split(sTemp, ";")

                            Try
                                sClink = sFieldArray(0) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "SiteGroupID", sFieldArray(1)) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "SiteID", sFieldArray(2)) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "FormatID", sFieldArray(3)) & ";"

                                sTransferID = ""

                                For Each sStatus In Split(sFieldArray(4), ",")
                                    If sTransferID <> "" Then
                                        sTransferID = sTransferID & ","
                                    End If
                                    sTransferID = sTransferID & msGetTransferID(oClientInfo, "StatusID", sStatus)
                                Next

                                sClink = sClink & sTransferID & ";"
                                sClink = sClink & sFieldArray(5) & ";"
                                sClink = sClink & sFieldArray(6) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "LayoutID", sFieldArray(7)) & ";"
                                sClink = sClink & sFieldArray(8)
                            Catch
                                'Zu wenig Elemente: letztes Trennzeichen entfernen
                                sClink = Mid(sClink, 1, sClink.Length - 1)
                            End Try

                            ' Every occurrence of the old body is replaced by the rewritten one.
                            ' Example: body "Home;4;7;2;3;a;b;9;c" with site group 4 mapped to 40
                            ' and the other IDs mapped likewise becomes "Home;40;..." in place.
                            sHTML = Replace(sHTML, sTemp, sClink)

                        Else    'kein Magic Link mehr im HTML
                            bEof = True
                        End If

                    Loop

                    lEnd = 0

                    Do While Not bEof2

                        lStart = InStr(lEnd, sHTML, "$CMSLink2:")

                        If lStart > 0 Then
                            ' CMSLink2 bodies end at "$CMSLink2$" rather than at the next "$".
                            lEnd = InStr(lStart + 1, sHTML, "$CMSLink2$")
                            sTemp = Mid(sHTML, lStart + Len("$CMSLink2:"), lEnd - lStart - Len("$CMSLink2:"))
                            sFieldArray = Split(sTemp, ";")

                            Try
                                sClink = sFieldArray(0) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "SiteGroupID", sFieldArray(1)) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "SiteID", sFieldArray(2)) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "FormatID", sFieldArray(3)) & ";"

                                sTransferID = ""

                                For Each sStatus In Split(sFieldArray(4), ",")
                                    If sTransferID <> "" Then
                                        sTransferID = sTransferID & ","
                                    End If
                                    sTransferID = sTransferID & msGetTransferID(oClientInfo, "StatusID", sStatus)
                                Next

                                sClink = sClink & sTransferID & ";"
                                sClink = sClink & sFieldArray(5) & ";"
                                sClink = sClink & sFieldArray(6) & ";"
                                sClink = sClink & msGetTransferID(oClientInfo, "LayoutID", sFieldArray(7)) & ";"
                                sClink = sClink & sFieldArray(8)
                            Catch
                                'Zu wenig Elemente: letztes Trennzeichen entfernen
                                sClink = Mid(sClink, 1, sClink.Length - 1)
                            End Try

                            sHTML = Replace(sHTML, sTemp, sClink)

                        Else    'kein Magic Link mehr im HTML
                            bEof2 = True
                        End If

                    Loop

                    ' The rewritten text replaces the node's text, which bExecute serializes
                    ' afterwards.
                    oNode0.text = sHTML

                End If
            Next
        End If

    End Sub
End Class
