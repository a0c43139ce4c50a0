' Builds one XML configuration document from a CMS site group, every site group below it in the
' tree, and every record they reference, then can save it with its images into a template folder.
' Collection comes first: each mbGetExport* method adds an ID to its own collection field and
' calls mbSetTables, which uses the tsCMSTransfer table list to find the reference columns to
' follow. The walk recurses until nothing new is found. Output comes next: mbExportTable,
' mbExportPrint and mbExportDataview read those collections and append to a single FastString. The
' collection fields are never reset, so IDs gathered by one call on an instance are still present
' in later calls.
Imports System.IO
Imports dorrador.Sys.Xml
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.BaseTasks
Imports dorrador.Sys.DataViews
Imports dorrador.BusinessTasks.CommonTasks
Imports dorrador.BusinessTasks.PrintServices
Imports dorrador.BusinessTasks.CommonTasks.SearchTools
Public Class ExportSiteGroup
    ''' <summary>
    ''' One ID collection per kind of record, keyed "ID" plus the ID, so that ID 42 is stored under
    ''' "ID42". mbExportTable chooses the collection by the transfer table's key field, for example
    ''' ContentID maps to mcolContents.
    ''' </summary>
    Private mcolContents As New Sys.Tools.Collection
    Private mcolFormats As New Sys.Tools.Collection
    Private mcolStatus As New Sys.Tools.Collection
    Private mcolSites As New Sys.Tools.Collection
    Private mcolStyles As New Sys.Tools.Collection
    Private mcolLayouts As New Sys.Tools.Collection
    Private mcolSiteTypes As New Sys.Tools.Collection
    Private mcolEvent As New Sys.Tools.Collection
    Private mcolSiteGroups As New Sys.Tools.Collection
    Private mcolContentTypes As New Sys.Tools.Collection
    Private mcolSearchCategories As New Sys.Tools.Collection
    Private mcolSearchDefinitions As New Sys.Tools.Collection
    ''' <summary>
    ''' Root site group of the current export, written to CMSMainInfo/ExportSiteGroup.
    ''' </summary>
    Private mlSiteGroupID As Integer
    ''' <summary>
    ''' Tree path string of the root group, used as a LIKE prefix to select the root and all groups
    ''' below it.
    ''' </summary>
    Private msSiteGroupTree As String

    ''' <summary>
    ''' Shorthand that passes an empty template and main layout content type 0 to the full overload.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lSiteGroupID As Integer) As Boolean
        Return bExecute(oClientInfo, lSiteGroupID, "", 0)
    End Function

    ''' <summary>
    ''' Same as the full overload, with main layout content type 0.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lSiteGroupID As Integer, ByVal sTemplate As String) As Boolean
        Return bExecute(oClientInfo, lSiteGroupID, sTemplate, 0)
    End Function

    ''' <summary>
    ''' Runs the collection walk and then serialises everything. Returns Nothing when the assembled
    ''' string does not parse, and logs the parser's reason in that case.
    ''' </summary>
    Public Function bExecuteXML(ByVal oClientInfo As ClientInfo, ByVal lSiteGroupID As Integer, ByVal sTemplate As String, ByVal lMainLayoutContentTypeID As Integer) As XmlDocument
        Dim oTmp As Recordset

        Dim oinfo As New FastString
        Dim xmlinfo As New XmlDocument
        ' Defaulting here changes only this method's copy of sTemplate. Callers keep whatever
        ' value they passed.
        If sTemplate = "" Then

            sTemplate = "SiteGroups"
        End If
        'Alle Daten sammeln
        mlSiteGroupID = lSiteGroupID

        ' If the root ID has no row, the tree is empty and the LIKE pattern below becomes "%",
        ' which matches every site group.
        msSiteGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & mlSiteGroupID, "", wfEnumDataSources.wfDataSourceData)
        ' A prefix match on SiteGroupTree selects the root itself plus every group whose path
        ' starts with the root's path. Ordering by the tree visits parents before their children.
        oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "SiteGroupID", "tdCMSSiteGroups", "SiteGroupTree like " & DataTools.gsStr2Sql(msSiteGroupTree & "%"), "", "sitegrouptree", wfEnumDataSources.wfDataSourceData)

        Do While oTmp.EOF = False
            ' Each group in the subtree contributes itself, its sites and its contents, and the
            ' recursive walk starts from there.
            mbGetExportInfo(oClientInfo, oTmp.Item("SiteGroupID").lValue)
            oTmp.MoveNext()
        Loop

        'Tabellen aus That Transferliste entnehmen
        Dim oTmpTables As Recordset
        Dim sTmpField, sTmpValue As String

        ' Each transfer row pairs an exported table with the key field that picks its ID
        ' collection. The same list later drives mbExportTable.
        oTmpTables = DataMethods.grsGetDBRecordset(oClientInfo, "CMSTable,KeyField", "tsCMSTransfer", "", "", "", wfEnumDataSources.wfDataSourceSystem)

        'Konfiguration aufbauen
        oinfo.bAppend("<CMSConfiguration>")
        'Allgemeine Informationen                
        oinfo.bAppend("<CMSMainInfo>")
        ' Root ID and main layout content type are written as plain text inside CMSMainInfo.
        oinfo.bAppend("<ExportSiteGroup>")
        oinfo.bAppend(CStr(mlSiteGroupID))
        oinfo.bAppend("</ExportSiteGroup>")
        'Main Layout 
        oinfo.bAppend("<MainLayoutContentTypeID>")
        oinfo.bAppend(CStr(lMainLayoutContentTypeID))
        oinfo.bAppend("</MainLayoutContentTypeID>")
        'Generelle Eigenschaften
        oinfo.bAppend("<CMSGeneral>")
        ' All general properties are read, but the Select below copies only four named ones, each
        ' as its own element named after the property.
        oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCMSGeneralProperties", "", "", "", wfEnumDataSources.wfDataSourceData)
        Do Until oTmp.EOF
            sTmpField = oTmp.Item("PropertyName").sValue
            sTmpValue = oTmp.Item("PropertyValue").sValue
            Select Case sTmpField
                Case "MobileStartSiteID", "MobileStartSiteGroupID", "MBMSiteGroupLogin", "MBMSiteLogin"

                    ' Values are appended unescaped. The final loadXML therefore only succeeds if
                    ' these values contain no markup characters.
                    oinfo.bAppend("<" & sTmpField & ">")
                    oinfo.bAppend(sTmpValue)
                    oinfo.bAppend("</" & sTmpField & ">")

            End Select

            oTmp.MoveNext()

        Loop
        oinfo.bAppend("</CMSGeneral>")
        oinfo.bAppend("</CMSMainInfo>")
        'Jede Einzelne Tabelle aus der Transferliste exportieren                
        Do Until oTmpTables.EOF
            ' A failing table is logged and skipped, so the remaining tables are still exported
            ' and the document stays well formed.
            Try
                mbExportTable(oClientInfo, oinfo, oTmpTables.Item("CMSTable").sValue, oTmpTables.Item("KeyField").sValue)
            Catch ex As Exception
                oClientInfo.LogSysEvent("Fehler bei Tabelle:" & oTmpTables.Item("CMSTable").sValue & " - Feld:" & oTmpTables.Item("KeyField").sValue)
            End Try
            oTmpTables.MoveNext()
        Loop
        ' Print and data view sections run after the tables because they read mcolLayouts,
        ' mcolSiteTypes and mcolSearchDefinitions, which are complete only once collection has
        ' finished.
        mbExportPrint(oClientInfo, oinfo)
        mbExportDataview(oClientInfo, oinfo)
        'Ende raussetzen
        oinfo.bAppend("</CMSConfiguration>")
        ' The whole document is parsed once at the end. Any malformed fragment from the appends
        ' above makes this parse fail.
        xmlinfo.loadXML(oinfo.sString)

        ' An empty xml property after loading is taken as a failed parse.
        If xmlinfo.xml = "" Then

            oClientInfo.LogSysEvent(xmlinfo.parseError.reason)
            Return Nothing
        Else

            Return xmlinfo
        End If

    End Function

    ''' <summary>
    ''' Builds the XML, writes it as export.xml under Template\CMS\&lt;CMS
    ''' template&gt;\SiteGroups\&lt;template&gt;, then copies the referenced images into its Images
    ''' subfolder. Returns True only when both steps finish.
    ''' </summary>
    Public Function bExecute(ByVal oClientInfo As ClientInfo, ByVal lSiteGroupID As Integer, ByVal sTemplate As String, ByVal lMainLayoutContentTypeID As Integer) As Boolean

        Dim xml As XmlDocument = bExecuteXML(oClientInfo, lSiteGroupID, sTemplate, lMainLayoutContentTypeID)
        If xml IsNot Nothing Then
            Try
                ' Reads the active CMS template name from the general property CMSTemplate of
                ' CMSID 1, falling back to "Default".
                Dim sTmp As String = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName='CMSTemplate' and CMSID=1", "Default", wfEnumDataSources.wfDataSourceData)
                ' Folders are created from the outermost level inward, so every parent exists
                ' before its child is created.
                FileSystem.gbCreateFolder(oClientInfo.sAppPath & "\Template\CMS\" & sTmp)
                FileSystem.gbCreateFolder(oClientInfo.sAppPath & "\Template\CMS\" & sTmp & "\SiteGroups")
                FileSystem.gbCreateFolder(oClientInfo.sAppPath & "\Template\CMS\" & sTmp & "\SiteGroups\" & sTemplate)
                FileSystem.gbCreateFolder(oClientInfo.sAppPath & "\Template\CMS\" & sTmp & "\SiteGroups\" & sTemplate & "\Images")
                Dim sTarget As String = oClientInfo.sAppPath & "\Template\CMS\" & sTmp & "\SiteGroups\" & sTemplate & "\export.xml"
                xml.saveUTF(sTarget)

                ' The images are copied after export.xml has been saved. If copying throws, the
                ' XML file is already on disk.
                mCopyImages(oClientInfo, sTmp, sTemplate, lSiteGroupID)

                Return True
            Catch ex As DirectoryNotFoundException
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für das template Verzeichnis!"))
                Return False
            Catch ex As UnauthorizedAccessException
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für das template Verzeichnis!"))
                Return False
            End Try
        End If
        ' Reached when bExecuteXML returned Nothing because the XML did not parse.
        Return False

    End Function

    ''' <summary>
    ''' Collects one site group and then every site and content directly attached to it through
    ''' tdCMSSiteGroupSites and tdCMSSiteGroupContents.
    ''' </summary>
    Private Function mbGetExportInfo(ByVal oClientInfo As ClientInfo, ByVal lSiteGroupID As Integer) As Boolean
        Dim oTmp As Recordset
        'SiteGroupID
        mbGetExportSiteGroup(oClientInfo, lSiteGroupID)
        'Sites
        oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteGroupSites", "SiteGroupID=" & lSiteGroupID, "", "", wfEnumDataSources.wfDataSourceData)
        Do While oTmp.EOF = False
            mbGetExportSite(oClientInfo, oTmp.Item("SiteID").lValue)
            oTmp.MoveNext()
        Loop
        oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteGroupContents", "SiteGroupID=" & lSiteGroupID, "", "", wfEnumDataSources.wfDataSourceData)
        Do While oTmp.EOF = False
            mbGetExportContent(oClientInfo, oTmp.Item("ContentID").lValue)
            oTmp.MoveNext()
        Loop

    End Function

    ''' <summary>
    ''' Pattern shared by all the single-kind collectors. mbSetTables runs only when Add returns
    ''' normally. If Add throws, for example for a key already stored, the outer Catch silently
    ''' skips the walk. That is what stops cyclic references from recursing forever. Failures inside
    ''' the walk are logged with the ID, and the ID stays collected.
    ''' </summary>
    Private Function mbGetExportSite(ByVal oClientInfo As ClientInfo, ByVal lSiteID As Integer) As Boolean
        Try
            mcolSites.Add(lSiteID, "ID" & lSiteID, -1, -1)
            Try
                mbSetTables(oClientInfo, "SiteID", lSiteID)

            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportSite:" & lSiteID)
            End Try
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function mbGetExportStyle(ByVal oClientInfo As ClientInfo, ByVal lStyleID As Integer) As Boolean
        Try
            mcolStyles.Add(lStyleID, "ID" & lStyleID, -1, -1)
            Try
                mbSetTables(oClientInfo, "StyleID", lStyleID)
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportStyle:" & lStyleID)
            End Try
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function mbGetExportLayout(ByVal oClientInfo As ClientInfo, ByVal lLayoutID As Integer) As Boolean

        Try
            mcolLayouts.Add(lLayoutID, "ID" & lLayoutID, -1, -1)
            Try
                mbSetTables(oClientInfo, "LayoutID", lLayoutID)
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportLayout:" & lLayoutID)
            End Try
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function mbGetExportFormat(ByVal oClientInfo As ClientInfo, ByVal lFormatID As Integer) As Boolean
        Try
            mcolFormats.Add(lFormatID, "ID" & lFormatID, -1, -1)
            Try
                mbSetTables(oClientInfo, "FormatID", lFormatID)
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportFormat:" & lFormatID)
            End Try
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function mbGetExportContent(ByVal oClientInfo As ClientInfo, ByVal lContentID As Integer) As Boolean

        Try
            mcolContents.Add(lContentID, "ID" & lContentID, -1, -1)
            Try
                mbSetTables(oClientInfo, "ContentID", lContentID)
            Catch ex As Exception
                ' This collector alone also logs the exception message.
                oClientInfo.LogSysEvent("mbGetExportContent:" & lContentID & Sys.Tools.StringFunctions.vbCrLf & ex.Message)
            End Try
        Catch ex As Exception
        End Try
        Return True

    End Function
    Private Function mbGetExportStatus(ByVal oClientInfo As ClientInfo, ByVal lStatusID As Integer) As Boolean

        Try
            mcolStatus.Add(lStatusID, "ID" & lStatusID, -1, -1)
            Try
                mbSetTables(oClientInfo, "StatusID", lStatusID)
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportStatus:" & lStatusID)
            End Try
        Catch ex As Exception
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Site groups reached through a reference column are added and walked through mbSetTables
    ''' here. Unlike groups in the root's subtree, their attached sites and contents are not
    ''' collected by mbGetExportInfo.
    ''' </summary>
    Private Function mbGetExportSiteGroup(ByVal oClientInfo As ClientInfo, ByVal lSiteGroupID As Integer) As Boolean
        Try
            Dim sTmpTree As String = DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lSiteGroupID, "", wfEnumDataSources.wfDataSourceData)

            mcolSiteGroups.Add(lSiteGroupID, "ID" & lSiteGroupID, -1, -1)

            Try
                mbSetTables(oClientInfo, "SiteGroupID", lSiteGroupID)
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportSiteGroup:" & lSiteGroupID)
            End Try
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function mbGetExportContentType(ByVal oClientInfo As ClientInfo, ByVal lContentTypeID As Integer) As Boolean
        Try
            mcolContentTypes.Add(lContentTypeID, "ID" & lContentTypeID, -1, -1)

            Try
                mbSetTables(oClientInfo, "ContentTypeID", lContentTypeID)
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportContentType:" & lContentTypeID)
            End Try
        Catch ex As Exception
        End Try

        Return True

    End Function
    Private Function mbGetExportEvent(ByVal oClientInfo As ClientInfo, ByVal sEventName As String) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Besides following the site type's own reference columns, this reads its business search
    ''' definitions XML and collects every DefinitionID element in it. For example, text containing
    ''' &lt;DefinitionID&gt;7&lt;/DefinitionID&gt; leads to mbGetExportDefinition(7).
    ''' </summary>
    Private Function mbGetExportSiteType(ByVal oClientInfo As ClientInfo, ByVal lSiteType As Integer) As Boolean
        Try


            mcolSiteTypes.Add(lSiteType, "ID" & lSiteType, -1, -1)

            Try
                mbSetTables(oClientInfo, "SiteTypeID", lSiteType)

                Dim sDefinition As String = DataMethods.gsGetDBValue(oClientInfo, "SearchDefinitions", "tdCMSSiteTypeBusinessSearch", "SiteTypeID=" & lSiteType, "", wfEnumDataSources.wfDataSourceData)

                ' An empty definitions value means the site type has no search definitions, so no
                ' XML is parsed.
                If sDefinition.Length > 0 Then
                    Dim xml As New XmlDocument
                    xml.loadXML(sDefinition)

                    For Each oXmlNode As XmlNode In xml.selectNodes("//DefinitionID")
                        ' Node text is converted with glCInt, so each DefinitionID becomes an
                        ' integer key for mcolSearchDefinitions.
                        mbGetExportDefinition(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(oXmlNode.text))
                    Next

                End If
            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportSiteType:" & lSiteType)
            End Try
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Collects a search definition and its category. CategoryID 0 is read as "no category".
    ''' </summary>
    Private Function mbGetExportDefinition(ByVal oClientInfo As ClientInfo, ByVal lDefinition As Integer) As Boolean
        Dim iCatID As Integer
        Try
            mcolSearchDefinitions.Add(lDefinition, "ID" & lDefinition, -1, -1)

            Try
                mbSetTables(oClientInfo, "DefinitionID", lDefinition)

                iCatID = DataMethods.glGetDBValue(oClientInfo, "CategoryID", "tdCMSBusinessSearchDefinitions", "DefinitionID=" & lDefinition, 0, wfEnumDataSources.wfDataSourceData)
                If iCatID <> 0 Then
                    ' Categories are not walked any further, so an explicit existence check
                    ' replaces the Add/Catch pattern used for the other kinds.
                    If mcolSearchCategories.bItemExists("ID" & iCatID) = False Then mcolSearchCategories.Add(iCatID, "ID" & iCatID, -1, -1)
                End If


            Catch ex As Exception
                oClientInfo.LogSysEvent("mbGetExportDefinition:" & lDefinition)
            End Try
        Catch ex As Exception
        End Try
        Return True


    End Function
    ''' <summary>
    ''' Finds every transfer table whose KeyField equals sField and scans that table's row for this
    ''' record. For example, sField "ContentID" with ID 5 inspects each ContentID-keyed table at
    ''' ContentID=5.
    ''' </summary>
    Private Function mbSetTables(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal lRecordID As Integer) As Boolean
        Dim oTmpTables As Recordset

        oTmpTables = DataMethods.grsGetDBRecordset(oClientInfo, "CMSTable", "tsCMSTransfer", "KeyField=" & DataTools.gsStr2Sql(sField), "", "", wfEnumDataSources.wfDataSourceSystem)
        Do Until oTmpTables.EOF
            mbSetTableInformation(oClientInfo, oTmpTables.Item("CMSTable").sValue, lRecordID)
            oTmpTables.MoveNext()
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Follows reference columns from one record of one table. The transfer row for the table
    ''' lists, per target kind, semicolon-separated column names such as LayoutFields or
    ''' FormatFields. Each listed column is read from the rows matching KeyField=lRecordID, and
    ''' every value found is handed to that kind's collector. The collector recurses back through
    ''' mbSetTables.
    ''' </summary>
    Private Function mbSetTableInformation(ByVal oclientinfo As ClientInfo, ByVal sTableName As String, ByVal lRecordID As Integer) As Boolean

        ' ID 0 is treated as "no record", so zero-valued reference columns end the walk here.
        If lRecordID = 0 Then
            Return True
        End If
        Dim oTmp As Recordset
        Dim oTmpTable As Recordset

        'Alles in ThatTable Eintragen       
        oTmpTable = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tsCMSTransfer", "CMSTable=" & DataTools.gsStr2Sql(sTableName), "", "", wfEnumDataSources.wfDataSourceSystem)
        ' Only the first transfer row for the table is used. A table missing from tsCMSTransfer
        ' yields nothing.
        If oTmpTable.EOF = False Then
            Dim slayoutfields As String = oTmpTable.Item("LayoutFields").sValue

            If slayoutfields <> "" Then

                ' For example, LayoutFields "LayoutID;PrintLayoutID" produces two queries, each
                ' selecting one column, and every non-zero value is collected as a layout.
                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    ' The column name from the configuration is inserted as the select list, and
                    ' the key value as an unquoted number.
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportLayout(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If
            ' The same split, query and collect steps repeat for each following field list. Only
            ' the target collector changes.
            slayoutfields = oTmpTable.Item("FormatFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportFormat(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If



            slayoutfields = oTmpTable.Item("ContentFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportContent(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If

            'STATUS einsammeln
            slayoutfields = oTmpTable.Item("StatusFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportStatus(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If
            'SITES einsammeln

            slayoutfields = oTmpTable.Item("SiteFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportSite(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If
            'Styles einsammeln

            slayoutfields = oTmpTable.Item("StyleFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportStyle(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If
            'SiteGroups einsammeln

            slayoutfields = oTmpTable.Item("SiteGroupFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportSiteGroup(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If
            'Events einsammeln

            slayoutfields = oTmpTable.Item("EventFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                ' Event references are string values, so they are read with sValue rather than
                ' lValue.
                Dim sValue As String
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        sValue = oTmp.Item(aTmp(lTmpCounter)).sValue
                        mbGetExportEvent(oclientinfo, sValue)
                        oTmp.MoveNext()
                    Loop
                Next
            End If


            'SiteType einsammeln

            slayoutfields = oTmpTable.Item("SiteTypeFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportSiteType(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If
            'Contenttype einsammeln

            slayoutfields = oTmpTable.Item("ContentTypeFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportContentType(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If

            'SearchDefinitions einsammeln
            slayoutfields = oTmpTable.Item("SearchDefinitionFields").sValue

            If slayoutfields <> "" Then

                Dim aTmp() As String = Sys.Tools.StringFunctions.Split(slayoutfields, ";")
                Dim lTmpCounter As Integer
                Dim lID As Integer
                For lTmpCounter = 0 To aTmp.Length - 1
                    oTmp = DataMethods.grsGetDBRecordset(oclientinfo, aTmp(lTmpCounter), sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oTmp.EOF
                        lID = oTmp.Item(aTmp(lTmpCounter)).lValue
                        mbGetExportDefinition(oclientinfo, lID)
                        oTmp.MoveNext()
                    Loop
                Next
            End If

            ' Link rows store their target as a TargetType name plus a Param ID, so sites and
            ' status records referenced that way are collected here. Other target types are
            ' ignored.
            If sTableName = "tdCMSLinks" Then
                oTmp = DataMethods.grsGetDBRecordset(oclientinfo, "TargetType,Param", sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                Do Until oTmp.EOF
                    If oTmp.Item("TargetType").sValue = "CMSSites" Then
                        mbGetExportSite(oclientinfo, oTmp.Item("Param").lValue)
                    End If
                    If oTmp.Item("TargetType").sValue = "CMSStatus" Then
                        mbGetExportStatus(oclientinfo, oTmp.Item("Param").lValue)
                    End If

                    oTmp.MoveNext()
                Loop
            End If

            ' Status rows name a default target kind in DefaultType and its ID in DefaultValue.
            ' Each known kind is dispatched to its collector, and empty DefaultValue entries are
            ' skipped before conversion.
            If sTableName = "tdCMSStatus" Then
                oTmp = DataMethods.grsGetDBRecordset(oclientinfo, "DefaultValue,DefaultType", sTableName, oTmpTable.Item("KeyField").sValue & "=" & lRecordID, "", "", wfEnumDataSources.wfDataSourceData)
                Do Until oTmp.EOF
                    'CMSLayouts
                    If oTmp.Item("DefaultType").sValue = "CMSLayouts" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportLayout(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSFormats" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportFormat(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSContents" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportContent(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSStatus" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportStatus(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSSites" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportSite(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSSiteGroups" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportSiteGroup(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSSiteTypes" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportSiteType(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSContentTypes" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportContentType(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    If oTmp.Item("DefaultType").sValue = "CMSStyles" And oTmp.Item("DefaultValue").sValue <> "" Then
                        mbGetExportStyle(oclientinfo, oTmp.Item("DefaultValue").lValue)
                    End If
                    oTmp.MoveNext()

                Loop

            End If

            oTmpTable.MoveNext()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes one element named after the table, containing one serialised row per collected ID.
    ''' The key field chooses the collection. lType 1 compares IDs as unquoted numbers, and lType 0
    ''' quotes them through gsStr2Sql. Key fields not listed return False and write nothing, and an
    ''' empty collection writes no element at all.
    ''' </summary>
    Private Function mbExportTable(ByVal oClientInfo As ClientInfo, ByVal oinfo As FastString, ByVal sTable As String, ByVal sPKField As String) As Boolean
        Dim colTmp As Sys.Tools.Collection
        Dim lType As Integer
        Dim sTmp As String = ""
        Dim sValue As String
        Dim lValue As Integer
        Dim oTmp As Recordset

        Select Case sPKField
            Case "ContentID"
                colTmp = mcolContents
                lType = 1
            Case "FormatID"
                colTmp = mcolFormats
                lType = 1
            Case "LayoutID"
                colTmp = mcolLayouts
                lType = 1
            Case "SiteID"
                colTmp = mcolSites
                lType = 1
            Case "StyleID"
                colTmp = mcolStyles
                lType = 1
            Case "SiteTypeID"
                colTmp = mcolSiteTypes
                lType = 1
            Case "StatusID"
                colTmp = mcolStatus
                lType = 1
            Case "EventName"
                colTmp = mcolEvent
                lType = 0
            Case "SiteGroupID"
                colTmp = mcolSiteGroups
                lType = 0
            Case "ContentTypeID"
                colTmp = mcolContentTypes
                lType = 0
            Case "CategoryID"
                colTmp = mcolSearchCategories
                lType = 1
            Case "DefinitionID"
                colTmp = mcolSearchDefinitions
                lType = 1
            Case Else
                Return False
        End Select

        If colTmp.Count > 0 Then
            oinfo.bAppend("<" & sTable & ">")
            Select Case sTable
                Case "tdCMSSiteGroups"
                    ' Site groups are fetched in one IN query built from the collected IDs, for
                    ' example "SiteGroupID in (5,9)", so they can be ordered by SiteGroupTree and
                    ' parents are written before children.
                    For Each sValue In colTmp

                        If sTmp <> "" Then
                            sTmp = sTmp & ","
                        End If
                        sTmp = sTmp & sValue
                    Next
                    oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sPKField & " in (" & sTmp & ")", "", "SiteGroupTree", wfEnumDataSources.wfDataSourceData)

                    Do Until oTmp.EOF
                        oinfo.bAppend(DataTools.gsRecord2XmlCData(oTmp))
                        oTmp.MoveNext()
                    Loop
                Case Else
                    Select Case lType
                        Case 0
                            ' Each collected ID is queried separately. An ID with no matching row
                            ' adds nothing.
                            For Each sValue In colTmp

                                oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sPKField & "=" & DataTools.gsStr2Sql(sValue), "", "", wfEnumDataSources.wfDataSourceData)
                                Do Until oTmp.EOF
                                    oinfo.bAppend(DataTools.gsRecord2XmlCData(oTmp))
                                    oTmp.MoveNext()
                                Loop

                            Next

                        Case 1
                            For Each lValue In colTmp

                                oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sPKField & "=" & lValue, "", "", wfEnumDataSources.wfDataSourceData)
                                Do Until oTmp.EOF
                                    oinfo.bAppend(DataTools.gsRecord2XmlCData(oTmp))
                                    oTmp.MoveNext()
                                Loop

                            Next
                    End Select

            End Select
            ' A line break follows each table element, which only affects the layout of the saved
            ' text.
            oinfo.bAppend("</" & sTable & ">" & Sys.Tools.StringFunctions.vbCrLf)

        End If
    End Function

    ''' <summary>
    ''' Appends print designer data for the collected layouts in two passes. The InfoPrint element
    ''' holds, per layout with a DesignerID, a Design&lt;id&gt; element with the member row, its
    ''' member types, actions and action groups (all with DesignType 1). A second pass then appends
    ''' Print&lt;id&gt; elements with the section export for each designer.
    ''' </summary>
    Private Function mbExportPrint(ByVal oClientInfo As ClientInfo, ByVal oInfo As FastString) As Boolean
        Dim lLayoutID As Integer
        Dim lMemberID As Integer
        Dim lMemberTypeID As Integer
        Dim oTmp, otmp2 As Recordset
        oInfo.bAppend("<InfoPrint>")
        ' Each layout is handled separately, so a designer used by two layouts produces two Design
        ' blocks with the same element name.
        For Each lLayoutID In mcolLayouts

            lMemberID = DataMethods.glGetDBValue(oClientInfo, "DesignerID", "tdCMSLayouts", "LayoutID=" & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)
            If lMemberID > 0 Then
                oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPrintFormMembers", "MemberID=" & lMemberID, "", "", wfEnumDataSources.wfDataSourceData)
                If oTmp.EOF = False Then
                    ' The element name carries the designer ID, so designer 12 becomes <Design12>.
                    oInfo.bAppend("<Design" & lMemberID & ">")
                    lMemberTypeID = oTmp.Item("MemberTypeID").lValue
                    oInfo.bAppend("<tdPrintFormMembers>")
                    oInfo.bAppend(DataTools.gsRecordset2XmlCData(oTmp))
                    oInfo.bAppend("</tdPrintFormMembers>")

                    oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPrintFormsMemberTypes", "DesignType=1 AND MemberTypeID=" & lMemberTypeID, "", "", wfEnumDataSources.wfDataSourceData)
                    oInfo.bAppend("<tdPrintFormsMemberTypes>")
                    oInfo.bAppend(DataTools.gsRecordset2XmlCData(oTmp))
                    oInfo.bAppend("</tdPrintFormsMemberTypes>")

                    oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPrintFormsActions", "DesignType=1 AND MemberTypeID=" & lMemberTypeID, "", "", wfEnumDataSources.wfDataSourceData)
                    oInfo.bAppend("<tdPrintFormsActions>")
                    oInfo.bAppend(DataTools.gsRecordset2XmlCData(oTmp))
                    oInfo.bAppend("</tdPrintFormsActions>")


                    ' Action groups are found by joining them with the actions of this member
                    ' type.
                    oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "tdPrintFormsActionGroups.*", "tdPrintFormsActions inner join tdPrintFormsActionGroups on tdPrintFormsActionGroups.GroupID = tdPrintFormsActions.GroupID", "tdPrintFormsActionGroups.DesignType=1 and membertypeid=" & lMemberTypeID, "tdPrintFormsActionGroups.GroupID, GroupDesc, tdPrintFormsActionGroups.Designtype", "", wfEnumDataSources.wfDataSourceData)
                    oInfo.bAppend("<tdPrintFormsActionGroups>")
                    oInfo.bAppend(DataTools.gsRecordset2XmlCData(oTmp))
                    oInfo.bAppend("</tdPrintFormsActionGroups>")

                    oInfo.bAppend("</Design" & lMemberID & ">")
                End If
            End If


        Next
        oInfo.bAppend("</InfoPrint>")

        ' The Print elements sit next to InfoPrint, directly under CMSConfiguration, not inside
        ' it.
        For Each lLayoutID In mcolLayouts
            If lLayoutID > 0 Then
                otmp2 = DataMethods.grsGetDBRecordset(oClientInfo, "DesignerID", "tdCMSLayouts", "LayoutID=" & lLayoutID, "", "", wfEnumDataSources.wfDataSourceData)
                Do Until otmp2.EOF
                    If otmp2.Fields("DesignerID").lValue > 0 Then
                        oInfo.bAppend("<Print" & otmp2.Fields("DesignerID").lValue & ">")
                        oInfo.bAppend(Section.gsSectionExport(oClientInfo, otmp2.Fields("DesignerID").lValue))
                        oInfo.bAppend("</Print" & otmp2.Fields("DesignerID").lValue & ">")
                    End If
                    otmp2.MoveNext()
                Loop
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Appends a data view export for each collected site type that has a DataView in
    ''' tdCMSDataViews, and for each collected search definition with a UserDataViewID. A value of 0
    ''' means none and is skipped.
    ''' </summary>
    Private Function mbExportDataview(ByVal oClientInfo As ClientInfo, ByVal oInfo As FastString) As Boolean


        Dim iDSitetype As Integer
        Dim ldataViewID As Integer

        For Each iDSitetype In mcolSiteTypes
            ldataViewID = DataMethods.glGetDBValue(oClientInfo, "DataView", "tdCMSDataViews", "SiteTypeID=" & iDSitetype, 0, wfEnumDataSources.wfDataSourceData)
            If ldataViewID <> 0 Then
                oInfo.bAppend(DataViewTools.gsXMLExportDataView(oClientInfo, ldataViewID))

            End If

        Next
        For Each iDSitetype In mcolSearchDefinitions
            ldataViewID = DataMethods.glGetDBValue(oClientInfo, "UserDataViewID", "tdCMSBusinessSearchDefinitions", "DefinitionID=" & iDSitetype, 0, wfEnumDataSources.wfDataSourceData)
            If ldataViewID <> 0 Then
                oInfo.bAppend(DataViewTools.gsXMLExportDataView(oClientInfo, ldataViewID))

            End If

        Next


        Return True

    End Function


    ''' <summary>
    ''' Copies the image files of contents attached to groups in the exported subtree into the
    ''' template's Images folder. It uses the same SiteGroupTree prefix rule as bExecuteXML.
    ''' Contents reached only through references are not part of this query.
    ''' </summary>
    Private Sub mCopyImages(ByVal oClientInfo As ClientInfo, ByVal sTarget As String, ByVal sTemplate As String, ByVal lSiteGroupID As Integer)
        Dim sSiteGroupTree As String
        Dim oTmp As Recordset
        sSiteGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lSiteGroupID, "", wfEnumDataSources.wfDataSourceData)

        oTmp = DataMethods.grsGetDBRecordset(oClientInfo, "i.[Image]", "tdCMSImages i INNER JOIN tdCMSContents c ON i.ContentID=c.ContentID INNER JOIN tdCMSSiteGroupContents sc ON sc.ContentID=c.ContentID INNER JOIN tdCMSSiteGroups sg ON sg.SiteGroupID=sc.SiteGroupID AND SiteGroupTree LIKE " & DataTools.gsStr2Sql(sSiteGroupTree & "%"), "i.[Image] IS NOT NULL", "i.[Image]", "", wfEnumDataSources.wfDataSourceData)

        Dim sSourceName As String
        Dim sTargetName As String
        Do Until oTmp.EOF
            ' The source path is built from the document path, the encrypted current database
            ' name, a Webshop folder and the stored image name. The target keeps that same file
            ' name.
            sSourceName = oClientInfo.sDocPath & "\" & Sys.Tools.StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False)) & "\Webshop\" & oTmp.Fields("Image").sValue
            sTargetName = oClientInfo.sAppPath & "\Template\CMS\" & sTarget & "\SiteGroups\" & sTemplate & "\Images\" & oTmp.Fields("Image").sValue
            ' Missing source files are skipped without logging. Existing target files are
            ' overwritten.
            If Sys.FileObjects.FileSystem.FileExists(sSourceName) Then
                Sys.FileObjects.FileSystem.CopyFile(sSourceName, sTargetName, True)

            End If

            oTmp.MoveNext()
        Loop

    End Sub

End Class
