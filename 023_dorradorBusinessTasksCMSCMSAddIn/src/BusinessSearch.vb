' Runs a site search for a CMS add-in page type and writes the hits into
' tdCMSBusinessSearchResults for the current client. In its before phase, gbRunAction loads the
' site type row and its XML-held definition, content and page lists into one DynamicObject. It
' then stores the submitted form values as XML under the target status, deletes earlier hits and
' raises the scripted Search events. Next it runs the definition, page and content searches in
' that order. The three searches share one Collection of counters, so the overall and per-category
' limits span all of them, while gbInitSiteType reads the stored form values back into the page
' info.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSPermissions.Permission
Imports dorrador.FrontendApp.CMS
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.Sys.DataViews
Imports dorrador.Sys

''' <summary>
''' The class keeps no instance fields. All state moves through the ASPCMSInfo passed in, the params
''' DynamicObject built per call, and the shared counter Collection that gbRunAction hands to each
''' search method.
''' </summary>
Public Class BusinessSearch
    Implements ICMSAddin
    Implements ICMSAddinInit

    ''' <summary>
    ''' Appended to the prefix "FormSiteTypeClass" to form the key of the form parameter that
    ''' carries the layout ID, giving the key FormSiteTypeClass29.
    ''' </summary>
    Private Const wfMySiteTypeClassID As Short = 29
    ''' <summary>
    ''' Holds one row per site type. gbInitSiteType reads only TargetStatusID from it, while
    ''' mbGetSiteTypeConfiguration loads the whole row into the params object.
    ''' </summary>
    Private Const wfMySiteTypeTable As String = "tdCMSSiteTypeBusinessSearch"
    ''' <summary>
    ''' Default total number of result rows over all searches of one run. It applies whenever the
    ''' site type row gives MaxCount as 0 or leaves it out.
    ''' </summary>
    Private Const mlMaxCount As Integer = 100
    ''' <summary>
    ''' Default number of result rows per category. It is also the row count asked of each DataView
    ''' in the definition search, and it caps how many content rows per type are kept before saving.
    ''' </summary>
    Private Const mlCategoryCount As Integer = 20


    ''' <summary>
    ''' Finds the target status of the site type and copies the search values saved there back into
    ''' oInfo.oCMSInfos. If the site type has no row, status 0 is used. The method returns True in
    ''' every path, even when nothing could be restored.
    ''' </summary>
    Public Function gbInitSiteType(ByVal oCMSInfo As Object, ByVal lSiteTypeID As Integer) As Boolean Implements ICMSAddinInit.gbInitSiteType

        Dim oInfo As ASPCMSInfo = CType(oCMSInfo, ASPCMSInfo)
        Dim rs As Recordset = Nothing
        Dim lTargetStatusID As Integer = 0

        'Daten der Seitenart ins Cache Lesen
        rs = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", wfMySiteTypeTable, _
            "SiteTypeID=" & lSiteTypeID, "", "", wfEnumDataSources.wfDataSourceData)
        If Not rs.EOF Then
            'Das Ziel der Dokumentstatus wird als Seiteninformation gespeichert
            ' um Ihn bei Seitenaufbau verfügbar zu haben!
            lTargetStatusID = rs.Item("TargetStatusID").lValue
        End If
        rs.Close()

        ' This must use the same TargetStatusID that gbRunAction passes to mSetSearchParameters,
        ' since that is where the VALUES XML was written.
        Call mGetSearchParameters(oInfo, lTargetStatusID)

        Return True

    End Function

    ''' <summary>
    ''' Handles only the before phase of the action. A False result comes from Exit Function, which
    ''' returns the Boolean default; this happens when configuration loading, a scripted event or a
    ''' search pass fails. Old hits for this client and site type are deleted before the Cancel
    ''' check, so a cancelled search leaves no results behind.
    ''' </summary>
    Public Function gbRunAction(ByVal oCMSInfo As Object, ByVal bAfter As Boolean) As Boolean Implements ICMSAddin.gbRunAction

        Dim oParams As DynamicObject
        Dim oInfo As ASPCMSInfo
        Dim oSearchCategoryCount As Collection
        Dim sError As String = String.Empty

        ' The after phase has nothing to do. Returning True here keeps the action chain going.
        If bAfter Then
            Return True
        End If

        oInfo = CType(oCMSInfo, ASPCMSInfo)

        ' Shared by all three search passes. It holds one running count per category name and one
        ' entry under "CurrentCount" for the total, which mbSaveTemporaryRecordSetValues reads and
        ' writes back.
        oSearchCategoryCount = New Collection

        'Initiales Einlesen der Verwendeten Parameter
        oParams = New DynamicObject
        ' The remaining steps depend on SiteTypeID, the collections and SearchParameters, all of
        ' which this call places in oParams.
        If Not mbGetSiteTypeConfiguration(oInfo, oParams) Then
            Exit Function
        End If

        'Suchparameter setzen
        Call mSetSearchParameters(oInfo, oParams.lProp("TargetStatusID", 0), oParams)

        'Suchtexte auslesen und setzen
        oParams.Prop("SearchTexts") = msGetSearchTexts(oParams)

        'Alte Treffer löschen
        Call mbDeleteSearchResults(oInfo.oClientInfo, oParams.lProp("SiteTypeID", 0))

        'Suchparameter dynamisch setzen
        oParams.Prop("Cancel") = False

        'Scripting Eventhandler aufrufen
        Dim oParameter As New Collection
        ' The same parameter collection is handed to both the before and the after event. Handlers
        ' therefore see and can change the very oParams object that the searches read, including
        ' Cancel, set to False just above.
        oParameter.Add(oInfo, "CMSInfo", -1, -1)
        oParameter.Add(oParams, "Params", -1, -1)

        ' When the before handler fails, the method logs the error and leaves with False, and none
        ' of the searches run.
        If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSBusinessSearch", "Search", String.Empty, oParameter, sError) Then
            oInfo.oClientInfo.LogSysEvent("Fehler in Sysevent Search OnBefore: " & sError)
            Exit Function
        End If

        'Wenn Cancel gesetzt ist,
        'dann Handler verlassen
        If oParams.bProp("Cancel", False) Then
            ' A handler that sets Cancel ends the action as a success without searching. The old
            ' hits have already been deleted by this point.
            Return True
        End If

        'Wenn Ausgelöste Funktion unterbrochen wurde, oder
        'keine Suchdefinitionen vorhanden sind, dann Handler verlassen
        If Not mbProcessDefinitionSearch(oInfo, oParams, oSearchCategoryCount) Then
            ' The passes run in a fixed order: definitions, then pages, then contents. Because
            ' they share the counters, earlier passes use up the total limit first. For example,
            ' if the definitions save 100 rows, no page or content rows are stored.
            Exit Function
        End If

        'DataView Suche nach Platzhalterdefinitionen
        If Not mbProcessPageSearch(oInfo, oParams, oSearchCategoryCount) Then
            Exit Function
        End If

        'Normale Suche nach Content
        If Not mbProcessContentSearch(oInfo, oParams, oSearchCategoryCount) Then
            Exit Function
        End If

        'Collection freigeben
        oSearchCategoryCount = Nothing

        'Scripting Eventhandler aufrufen
        If Not SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSBusinessSearch", "Search", String.Empty, oParameter, sError) Then
            oInfo.oClientInfo.LogSysEvent("Fehler in Sysevent Search OnAfter: " & sError)
            Exit Function
        End If

        'Gewünschte Seite ermitteln um 
        'Statuswerte zu setzen
        If oParams.lProp("TargetSiteID", 0) <> 0 Then
            ' TargetSiteID takes precedence over TargetSiteGroupID. If both are 0, oInfo.lSiteID
            ' and lGroupID keep their current values.
            oInfo.lSiteID = oParams.lProp("TargetSiteID", 0)
            oInfo.lGroupID = 0
        ElseIf oParams.lProp("TargetSiteGroupID", 0) <> 0 Then
            oInfo.lSiteID = 0
            oInfo.lGroupID = oParams.lProp("TargetSiteGroupID", 0)
        End If

        'das Hidden Field aktualisieren
        oInfo.lCurrentSiteID = oInfo.lSiteID
        ' The current IDs are mirrored from the possibly changed site and group so the page
        ' renders with the chosen target.
        oInfo.lCurrentGroupID = oInfo.lGroupID

        ' True is reached only after both events and all three passes have succeeded.
        Return True

    End Function

#Region " Private Functions "

    ''' <summary>
    ''' Builds the params object for one request. It gets the layout ID from the form, maps it to a
    ''' SiteTypeID through tdCMSLayouts, copies the site type row into oParams, then adds MatchCase
    ''' and SiteTypeID. Finally it replaces the three XML strings SearchDefinitions, Contents and
    ''' Pages with sorted Collections.
    ''' </summary>
    Private Function mbGetSiteTypeConfiguration(ByVal oInfo As ASPCMSInfo, ByRef oParams As DynamicObject) As Boolean

        Dim lLayoutID As Integer = 0
        Dim lSiteTypeID As Integer = 0
        Dim rs As Recordset = Nothing

        'Layout ID ermitteln
        If oInfo.colFormParameter.bItemExists("FormSiteTypeClass" & wfMySiteTypeClassID) Then
            ' Only the first value of the parameter is used. Without the parameter the layout ID
            ' stays 0, and the SiteTypeID lookup then searches for LayoutID=0 with 0 as its
            ' default.
            lLayoutID = DataTypeFunctions.glCInt(CType(oInfo.colFormParameter.Item("FormSiteTypeClass" & wfMySiteTypeClassID), _
                ASPCMSParameter).sFirstValue)
        End If

        'Id der Seitenart ermitteln
        lSiteTypeID = DataMethods.glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)

        'Daten der Seitenart ins Cache Lesen
        rs = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", wfMySiteTypeTable, _
            "SiteTypeID=" & lSiteTypeID, "", "", wfEnumDataSources.wfDataSourceData)

        'Das Object mit dem Recordset initialisieren
        If Not DynamicObjectTools.gbInit(oParams, rs) Then
            ' The recordset is closed below only when gbInit succeeds.
            oInfo.oClientInfo.LogSysEvent("Fehler beim Initialisieren der Parameter!")
            Return False
        End If

        rs.Close()

        ' A checkbox is submitted by a browser only when it is ticked, so the mere presence of the
        ' key means case-sensitive matching.
        If oInfo.colFormParameter.bItemExists("chkMatchCase2") Then
            oParams.Prop("MatchCase") = True
        Else
            oParams.Prop("MatchCase") = False
        End If


        'Id der Site Type ist wichtig, diesen dem Params Object hinzufügen
        oParams.Prop("SiteTypeID") = lSiteTypeID

        'Die Definitionsparameter werden als XMLString Übergeben.
        'Aus dem String muss nun eine XML Struktur erzeugt werden, um sie auszuwerten
        ' und in eine Property hinzuzufügen! mbGetSiteTypeConfigurationDefinitions
        If Not mbGetSiteTypeConfigurationDefinitions(oInfo, oParams) Then
            ' Each parser reads its raw XML property before the gbRemoveProperty that follows it
            ' drops that property. The removals must stay after their parse calls, and later code
            ' sees only DefinitionCollection, ContentCollection and PageCollection.
            oInfo.oClientInfo.LogSysEvent("Fehler beim Initialisieren der Definition Parameter!")
            Return False
        End If

        'Den XMLString mit den Definitionen aus dem Params Object löschen
        Call oParams.gbRemoveProperty("SearchDefinitions")

        'Die Content Parameter
        If Not mbGetSiteTypeConfigurationContents(oInfo, oParams) Then
            oInfo.oClientInfo.LogSysEvent("Fehler beim Initialisieren der Content Parameter!")
            Return False
        End If

        'Den XMLString mit den Definitionen aus dem Params Object löschen
        Call oParams.gbRemoveProperty("Contents")

        'Die Page Parameter
        If Not mbGetSiteTypeConfigurationPages(oInfo, oParams) Then
            oInfo.oClientInfo.LogSysEvent("Fehler beim Initialisieren der Seiten Parameter!")
            Return False
        End If

        'Den XMLString mit den Definitionen aus dem Params Object löschen
        Call oParams.gbRemoveProperty("Pages")

        ' A missing or empty XML string is not an error. The matching collection property is
        ' simply not created.
        Return True

    End Function

    ''' <summary>
    ''' Turns the Pages XML into PageCollection. It keeps only Item nodes whose Search child reads
    ''' -1, stores for each its RecordType, its decoded SearchClause and its OrderIndex, and sorts
    ''' them by OrderIndex as integers. The page search and the site clauses of the content search
    ''' read this collection.
    ''' </summary>
    Private Function mbGetSiteTypeConfigurationPages(ByVal oInfo As ASPCMSInfo, ByRef oParams As DynamicObject) As Boolean

        Dim oXMLDocument As New XmlDocument
        Dim oXMLParams As XmlDocument = Nothing
        Dim oXMLRoot As XmlNode = Nothing
        Dim oXMLNode As XmlNode
        Dim oCollection As New Collection
        Dim oTempParams As New DynamicObject

        'Wenn keine Contents definiert sind,
        If oParams.sProp("Pages", "").Length > 0 Then

            ' A parse failure logs the reason and returns False, which makes
            ' mbGetSiteTypeConfiguration and then gbRunAction fail.
            If Not oXMLDocument.loadXML(oParams.sProp("Pages", "")) Then
                oInfo.oClientInfo.LogSysEvent(oXMLDocument.parseError.reason)
                Return False
            End If

            'Root Node einlesen
            If Not oXMLDocument Is Nothing Then
                oXMLRoot = oXMLDocument.selectSingleNode("Pages")

                'Jede Definition in ein DynamicObject hinzufügen
                If Not oXMLRoot Is Nothing Then

                    ' Only direct children of the Pages root are visited, and any nodes other than
                    ' Item are skipped.
                    For Each oXMLNode In oXMLDocument.selectSingleNode("Pages").childNodes

                        'Es darf nur der Item Tag verarbeitet werden ...
                        If oXMLNode.nodeName = "Item" Then

                            'Aufruf ist nur beim User eingestellt!
                            If oXMLNode.selectSingleNode("Search").text = "-1" Then

                                ' A new object is made for each item, so each collection entry is
                                ' separate and later edits do not spill into earlier ones.
                                oTempParams = New DynamicObject

                                'Datenobjekt Type der Ausgewählten Datentype einlesen
                                oTempParams.Prop("RecordType") = oXMLNode.selectSingleNode("RecordType").text

                                ' The clause markup is parsed again and its text decoded, so a
                                ' stored "&amp;lt;" comes out as "<" in the SQL clause.
                                If Not oXMLNode.selectSingleNode("SearchClause") Is Nothing AndAlso oXMLNode.selectSingleNode("SearchClause").xml.Length > 0 Then
                                    oXMLParams = New XmlDocument

                                    'Die Where Bedingung als XML DOCUMEMT Dekodieren, 
                                    ' damit keine Verwechslung mit dem Ausgangsstring existiert!
                                    oXMLParams.loadXML(oXMLNode.selectSingleNode("SearchClause").xml)

                                    'Die Where Bedingung als Property zum Objekt der Definition hinzufügen
                                    ' Vorher unbedingt wieder Decodieren!
                                    oTempParams.Prop("SearchClause") = msXMLDecode(oXMLParams.documentElement.text)

                                End If

                                ' OrderIndex is stored as text. The sort below relies on IntSort
                                ' to order "10" after "9".
                                oTempParams.Prop("OrderIndex") = oXMLNode.selectSingleNode("OrderIndex").text

                                oCollection.Add(oTempParams, "", -1, -1)

                            End If

                        End If

                    Next

                End If

                'Alle Definitionen nach OrderIndex Sortieren
                BasicFunctions.gbCollectionSort(oCollection, "OrderIndex", wfEnumCollectionSortType.IntSort, wfEnumCollectionSortDirection.Ascending)

                'Die Auflistung in die Parameter übertragen
                oParams.Prop("PageCollection") = oCollection

                'Objecte zerstören
                oXMLRoot = Nothing
                oXMLDocument = Nothing
                oXMLParams = Nothing

            End If

        End If

        ' When Pages is empty, no PageCollection property is set. That makes mbProcessPageSearch
        ' return at once and stops the content search from using site clauses.
        Return True

    End Function

    ''' <summary>
    ''' Turns the Contents XML into ContentCollection, in the same way as the Pages parser. For each
    ''' kept Item it records ContentTypeClassID, the decoded SearchClause and OrderIndex, and it
    ''' also looks up the DetailTable of that content type class.
    ''' </summary>
    Private Function mbGetSiteTypeConfigurationContents(ByVal oInfo As ASPCMSInfo, ByRef oParams As DynamicObject) As Boolean

        Dim oXMLDocument As New XmlDocument
        Dim oXMLParams As XmlDocument = Nothing
        Dim oXMLRoot As XmlNode = Nothing
        Dim oXMLNode As XmlNode
        Dim oCollection As New Collection
        Dim oTempParams As New DynamicObject

        'Wenn keine Contents definiert sind,
        If oParams.sProp("Contents", "").Length > 0 Then

            If Not oXMLDocument.loadXML(oParams.sProp("Contents", "")) Then
                oInfo.oClientInfo.LogSysEvent(oXMLDocument.parseError.reason)
                Return False
            End If

            'Root Node einlesen
            If Not oXMLDocument Is Nothing Then
                oXMLRoot = oXMLDocument.selectSingleNode("Contents")

                'Jede Definition in ein DynamicObject hinzufügen
                If Not oXMLRoot Is Nothing Then

                    For Each oXMLNode In oXMLDocument.selectSingleNode("Contents").childNodes

                        'Es darf nur der Item Tag verarbeitet werden ...
                        If oXMLNode.nodeName = "Item" Then

                            'Aufruf ist nur beim User eingestellt!
                            If oXMLNode.selectSingleNode("Search").text = "-1" Then

                                oTempParams = New DynamicObject

                                'Datenobjekt Type der Ausgewählten Datentype einlesen
                                oTempParams.Prop("ContentTypeClassID") = oXMLNode.selectSingleNode("ContentTypeClassID").text

                                If Not oXMLNode.selectSingleNode("SearchClause") Is Nothing AndAlso oXMLNode.selectSingleNode("SearchClause").xml.Length > 0 Then
                                    oXMLParams = New XmlDocument

                                    'Die Where Bedingung als XML DOCUMEMT Dekodieren, 
                                    ' damit keine Verwechslung mit dem Ausgangsstring existiert!
                                    oXMLParams.loadXML(oXMLNode.selectSingleNode("SearchClause").xml)

                                    'Die Where Bedingung als Property zum Objekt der Definition hinzufügen
                                    ' Vorher unbedingt wieder Decodieren!
                                    oTempParams.Prop("SearchClause") = msXMLDecode(oXMLParams.documentElement.text)

                                End If

                                oTempParams.Prop("OrderIndex") = oXMLNode.selectSingleNode("OrderIndex").text
                                ' The looked-up DetailTable becomes the FROM table of the content
                                ' query. A class with no row gives an empty string here.
                                oTempParams.Prop("DetailTable") = DataMethods.gsGetDBValue(oInfo.oClientInfo, "DetailTable", "tdCMSContentTypeClasses", "ContentTypeClassID=" & oXMLNode.selectSingleNode("ContentTypeClassID").text, "", wfEnumDataSources.wfDataSourceData)
                                oCollection.Add(oTempParams, "", -1, -1)

                            End If

                        End If

                    Next

                End If

                'Alle Definitionen nach OrderIndex Sortieren
                BasicFunctions.gbCollectionSort(oCollection, "OrderIndex", wfEnumCollectionSortType.IntSort, wfEnumCollectionSortDirection.Ascending)

                'Die Auflistung in die Parameter übertragen
                oParams.Prop("ContentCollection") = oCollection

                'Objecte zerstören
                oXMLRoot = Nothing
                oXMLDocument = Nothing
                oXMLParams = Nothing

            End If

        End If

        ' An empty Contents string leaves ContentCollection unset, and mbProcessContentSearch then
        ' returns True without work.
        Return True

    End Function

    ''' <summary>
    ''' Turns the SearchDefinitions XML into DefinitionCollection, with a DefinitionID and
    ''' OrderIndex per item, sorted by OrderIndex as integers. Unlike the pages and contents lists,
    ''' there is no Search filter here.
    ''' </summary>
    Private Function mbGetSiteTypeConfigurationDefinitions(ByVal oInfo As ASPCMSInfo, ByRef oParams As DynamicObject) As Boolean

        Dim oXMLDocument As New XmlDocument
        Dim oXMLRoot As XmlNode = Nothing
        Dim oXMLNode As XmlNode
        Dim sSearchClause As String = String.Empty
        Dim oCollection As New Collection
        Dim oTempParams As New DynamicObject

        'Wenn keine Definitionen vorhanden sind,
        If oParams.sProp("SearchDefinitions", "").Length > 0 Then

            If Not oXMLDocument.loadXML(oParams.sProp("SearchDefinitions", "")) Then
                oInfo.oClientInfo.LogSysEvent(oXMLDocument.parseError.reason)
                Return False
            End If

            'Root Node einlesen
            If Not oXMLDocument Is Nothing Then
                oXMLRoot = oXMLDocument.selectSingleNode("SearchDefinitions")

                'Jede Definition in ein DynamicObject hinzufügen
                If Not oXMLRoot Is Nothing Then

                    For Each oXMLNode In oXMLDocument.selectSingleNode("SearchDefinitions").childNodes

                        'Es darf nur der Item Tag verarbeitet werden ...
                        If oXMLNode.nodeName = "Item" Then

                            ' Items with an empty DefinitionID are dropped. Each kept ID is later
                            ' used as a number in the SQL clause of mbProcessDefinitionSearch.
                            If oXMLNode.selectSingleNode("DefinitionID").text.Length > 0 Then

                                oTempParams = New DynamicObject

                                'Datenobjekt Type der Ausgewählten Datentype einlesen
                                oTempParams.Prop("DefinitionID") = oXMLNode.selectSingleNode("DefinitionID").text

                                oTempParams.Prop("OrderIndex") = oXMLNode.selectSingleNode("OrderIndex").text

                                oCollection.Add(oTempParams, "", -1, -1)

                            End If

                        End If

                    Next

                End If

                'Alle Definitionen nach OrderIndex Sortieren
                BasicFunctions.gbCollectionSort(oCollection, "OrderIndex", wfEnumCollectionSortType.IntSort, wfEnumCollectionSortDirection.Ascending)

                'Die Auflistung in die Parameter übertragen
                oParams.Prop("DefinitionCollection") = oCollection

                'Objecte zerstören
                oXMLRoot = Nothing
                oXMLDocument = Nothing

            End If

        End If

        ' Without definitions, no DefinitionCollection is set, and mbProcessDefinitionSearch then
        ' loops over an empty Collection.
        Return True

    End Function

    ''' <summary>
    ''' Serialises every submitted form parameter into one XML string and stores it both in the
    ''' target status and as oParams.SearchParameters. For example, a form key DataView_AllFields
    ''' with the value abc becomes
    ''' "&lt;VALUES&gt;&lt;DataView_AllFields&gt;&lt;![CDATA[abc]]&gt;&lt;/DataView_AllFields&gt;…&lt;Matchcase&gt;…&lt;/Matchcase&gt;&lt;/VALUES&gt;".
    ''' The search methods later query these element names.
    ''' </summary>
    Private Sub mSetSearchParameters(ByVal oInfo As ASPCMSInfo, _
                                     ByVal lTargetStatusID As Integer, _
                                     ByRef oParams As DynamicObject)

        Dim oMemoryFastString As New FastString
        Dim oParameter As ASPCMSParameter

        'Zuerst alle Parameter eines Feldes auslesen
        oMemoryFastString.bAppend("<VALUES>")
        ' Each key is used unchanged as an element name. A key that is not a valid XML name would
        ' make the whole string fail to load in mGetSearchParameters and in the search methods.
        For Each oParameter In oInfo.colFormParameter
            oMemoryFastString.bAppend("<" & oParameter.sKey & ">")
            oMemoryFastString.bAppend("<![CDATA[" & oParameter.sValue & "]]>")
            oMemoryFastString.bAppend("</" & oParameter.sKey & ">")
        Next oParameter

        'Das Wissen, ob auf Grosskleinschuschreibung geachtet werden soll
        oMemoryFastString.bAppend("<Matchcase>" & DataTypeFunctions.gsCStr(oParams.bProp("MatchCase", False)) & "</Matchcase>")

        oMemoryFastString.bAppend("</VALUES>")

        'Den kompletten String setzen!
        Call ASPCMSFunctions.gbStatusSetValue(oInfo, lTargetStatusID, oMemoryFastString.sString)

        'In den Parametern den Suchparameter String setzen
        oParams.Prop("SearchParameters") = oMemoryFastString.sString

        ' The string has already been handed to both consumers, so clearing the buffer does not
        ' affect them.
        oMemoryFastString.bClear()

    End Sub

    ''' <summary>
    ''' Restores the values saved by mSetSearchParameters. Each child of VALUES becomes a property
    ''' "Temp" plus the element name, so DataView_AllFields becomes TempDataView_AllFields. An empty
    ''' status, XML that cannot be parsed, or a missing root all leave oCMSInfos unchanged.
    ''' </summary>
    Private Sub mGetSearchParameters(ByRef oInfo As ASPCMSInfo, _
                                     ByVal lTargetStatusID As Integer)

        Dim sSearchParameters As String = String.Empty
        Dim oXMLParams As New XmlDocument
        Dim oXMLRoot As XmlNode = Nothing
        Dim oXMLNode As XmlNode = Nothing


        'Kompletten String auslesen
        sSearchParameters = ASPCMSFunctions.gsStatusGetValue(oInfo, lTargetStatusID)

        'Wenn nichts zum auflösen da ist,
        'dann Ende!
        If sSearchParameters = String.Empty Then
            Exit Sub
        End If

        ' Only parse failures are logged. An empty status is a normal case, meaning no search has
        ' been saved yet.
        If Not oXMLParams.loadXML(sSearchParameters) Then
            oInfo.oClientInfo.LogSysEvent("Fehler beim Laden des XML: " & oXMLParams.parseError.reason)
            Exit Sub
        End If

        'Root Node einlesen
        oXMLRoot = oXMLParams.selectSingleNode("VALUES")

        'Prüfen ob er vorhanden ist
        If oXMLRoot Is Nothing Then
            Exit Sub
        End If

        'Child Nodes einlesen
        For Each oXMLNode In oXMLRoot.childNodes
            'und das CMSInfos Objekt mit den Daten füllen
            oInfo.oCMSInfos.Prop("Temp" & oXMLNode.nodeName) = oXMLNode.text
        Next oXMLNode

    End Sub

    ''' <summary>
    ''' For each configured definition, reads its UserDataViewID, its description fields, its
    ''' category text and its target site or group. It then fetches up to the per-category limit of
    ''' rows through a DataView filtered by the saved search values, turns their description fields
    ''' into marked plain text, and saves them with the definition's status values. Any exception is
    ''' logged and gives False.
    ''' </summary>
    Private Function mbProcessDefinitionSearch(ByVal oInfo As ASPCMSInfo, ByVal oParams As DynamicObject, ByRef oCategoryCount As Collection) As Boolean

        Dim rs As Recordset = Nothing
        Dim sUserDisplayFields As String
        Dim oDataView As dorrador.Sys.DataViews.DataView = Nothing
        Dim lStart As Integer = 1
        Dim lMaxCount As Integer
        Dim lMaxSearchCategory As Integer
        Dim oDefinitionCollection As New Collection
        Dim oDefinition As DynamicObject = Nothing
        Dim bReturn As Boolean

        'Zu durchsuchende Textfelder
        Dim sSearchTextArray() As String = CType(oParams.vntProp("SearchTexts", Nothing), String())

        'Die Auflistung der Definitionsparameters
        If oParams.bPropExists("DefinitionCollection") Then
            ' If the property is missing, the empty Collection created at the declaration is kept,
            ' so the loop runs zero times and the method returns True.
            oDefinitionCollection = CType(oParams.vntProp("DefinitionCollection", Nothing), Collection)
        End If

        sUserDisplayFields = String.Empty

        'Maximal Anzahl der Anzuzeigenden Results
        lMaxCount = oParams.lProp("MaxCount", 0)
        lMaxSearchCategory = oParams.lProp("CategoryCount", 0)

        'Wenn keine Werte definiert sind, dann
        ' mit Default Einstellungen füllen
        If lMaxCount = 0 Then
            lMaxCount = mlMaxCount
        End If
        If lMaxSearchCategory = 0 Then
            lMaxSearchCategory = mlCategoryCount
        End If

        Try

            ' The result columns are read by position below: 0 UserDataViewID, 2
            ' DescriptionField1, 3 DescriptionField2, 6 CategoryDesc, and SiteGroupID and SiteID
            ' by name. Changing the select list means updating those indexes.
            For Each oDefinition In oDefinitionCollection

                'Alle Definitionsid von der ersten Seite auslesen!
                rs = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, _
                        "sd.UserDataViewID,ISNULL(sd.CategoryID, 0) AS CategoryID," & _
                        "sd.DescriptionField1,sd.DescriptionField2,SiteGroupID,SiteID,sc.CategoryDesc", _
                        "tdCMSBusinessSearchDefinitions sd LEFT JOIN tdCMSBusinessSearchCategories sc " & _
                        "ON sc.CategoryID=sd.CategoryID", _
                        "DefinitionID=" & oDefinition.sProp("DefinitionID", ""), _
                        String.Empty, _
                        String.Empty, _
                        wfEnumDataSources.wfDataSourceData)


                ' A DefinitionID with no row is an error for the whole pass. It is caught below,
                ' logged, and gives False.
                If rs.EOF Then
                    Throw New Exception("Keine Suchdefinition angegeben!")
                End If

                While Not rs.EOF

                    'Eine Definitionen durchsuchen
                    sUserDisplayFields = rs.Item(2).sValue

                    ' The DataView receives its display fields as "Field1" or "Field1;Field2",
                    ' depending on whether the definition names a second field.
                    If rs.Item(3).sValue.Length > 0 Then
                        sUserDisplayFields = sUserDisplayFields & ";" & rs.Item(3).sValue
                    End If

                    ' The saved SearchParameters XML drives the filter, and rows are fetched from
                    ' start 1 up to lMaxSearchCategory. The DataView never returns more rows than
                    ' one category may keep.
                    oDataView = oInfo.oDataView.goDataView(oInfo, _
                                                           rs.Item(0).sValue, _
                                                           sUserDisplayFields, _
                                                           String.Empty, _
                                                           String.Empty, _
                                                           String.Empty, _
                                                           oParams.sProp("SearchParameters", ""), _
                                                           String.Empty, _
                                                           String.Empty, _
                                                           String.Empty, _
                                                           lStart, _
                                                           lMaxSearchCategory, _
                                                           String.Empty, _
                                                           0, _
                                                           String.Empty, _
                                                           0, _
                                                           String.Empty, _
                                                           String.Empty)

                    'Hervorhebung der Eingebenen Suchzeichenfolge
                    If Not oDataView.rsData.EOF Then

                        While Not oDataView.rsData.EOF

                            ' HTML is stripped and the text trimmed before marking.
                            ' mGetSearchTextHit then HTML-encodes the plain text around the bold
                            ' search term.
                            oDataView.rsData.Item(rs.Item(2).sValue).Value = StringFunctions.Trim(StringFunctions.gsConvertHTML2Plain(oDataView.rsData.Item(rs.Item(2).sValue).sValue))
                            If rs.Item(3).sValue.Length > 0 Then
                                oDataView.rsData.Item(rs.Item(3).sValue).Value = StringFunctions.Trim(StringFunctions.gsConvertHTML2Plain(oDataView.rsData.Item(rs.Item(3).sValue).sValue))
                                ' The second field is marked only when the definition names one.
                                ' Otherwise Nothing is passed and mGetSearchTextHit skips it.
                                Call mGetSearchTextHit(sSearchTextArray, oDataView.rsData.Item(rs.Item(2).sValue), oDataView.rsData.Item(rs.Item(3).sValue))
                            Else
                                Call mGetSearchTextHit(sSearchTextArray, oDataView.rsData.Item(rs.Item(2).sValue), Nothing)
                            End If

                            ' The cursor goes back to the first row after this loop so
                            ' mbSaveTemporaryRecordSetValues can walk the rows again.
                            oDataView.rsData.MoveNext()

                        End While

                        'DataView Recordset nach Pagename sortieren!
                        oDataView.rsData.MoveFirst()

                        'Suchresultate speichern
                        If Not mbSaveTemporaryRecordSetValues(oInfo, oParams.lProp("SiteTypeID", 0), oDefinition.lProp("DefinitionID", 0), _
                                                                oDataView.rsData, rs.Item(2).sValue, rs.Item(3).sValue, _
                                                                lMaxCount, lMaxSearchCategory, rs.Item(6).sValue, _
                                                                oCategoryCount, rs.Item("SiteGroupID").lValue, rs.Item("SiteID").lValue) Then
                            ' A Return inside the Try still runs the Finally block, which closes
                            ' rs and clears the DataView.
                            Return False
                        End If

                    End If

                    'Objekte wieder freigeben
                    oDataView.bClear()

                    ' One definition ID can yield several rows here. Each row runs its own
                    ' DataView, and all of them save under the same DefinitionID.
                    rs.MoveNext()
                End While

                'Recordset schliessen
                rs.Close()

            Next

            bReturn = True

        Catch ex As Exception
            ' This logs the message and turns any exception, including the thrown
            ' missing-definition error, into a False result.
            oInfo.oClientInfo.LogSysEvent("Fehler in mbProcessDefinitionSearch: " & ex.Message)
            bReturn = False
        Finally

            ' The Finally runs on every exit path and releases whatever recordset and DataView the
            ' last iteration left behind.
            If Not rs Is Nothing Then
                rs.Close()
                rs = Nothing
            End If

            If Not oDataView Is Nothing Then
                oDataView.bClear()
                oDataView = Nothing
            End If

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Searches each configured content type's detail table with a clause built from the search
    ''' terms and the configured SearchClause, newest ContentID first. Each row is resolved to an
    ''' origin site or site group that the user may read, and rows with no readable origin are
    ''' deleted. At most the per-category limit of rows is kept per type, and the rest are saved
    ''' under the type's description as category.
    ''' </summary>
    Private Function mbProcessContentSearch(ByVal oInfo As ASPCMSInfo, ByVal oParams As DynamicObject, ByRef oCategoryCount As Collection) As Boolean

        Dim rs As Recordset = Nothing
        Dim oContentCollection As Collection
        Dim oDefinition As DynamicObject = Nothing
        Dim oXMLParams As New XmlDocument
        Dim sSearchFields As String = String.Empty
        Dim sDescriptionFields As String = String.Empty
        Dim sAction As String = String.Empty
        Dim lMaxCount As Integer
        Dim lMaxSearchCategory As Integer
        Dim sDescriptionField1 As String = String.Empty
        Dim sDescriptionField2 As String = String.Empty
        Dim sSQLClause As String = String.Empty
        Dim sSiteClause As String = String.Empty
        Dim sSiteGroupClause As String = String.Empty
        Dim lSiteGroupID As Integer = 0
        Dim lSiteID As Integer = 0
        Dim bAllSites As Boolean

        'Wenn keine Contents als Suchmöglichkeiten eingestellt sind,
        If Not oParams.bPropExists("ContentCollection") Then
            ' The method returns at once when ContentCollection is not set, which happens when the
            ' site type has no Contents XML.
            Return True
        End If

        'Alle Contents ermitteln
        'Dieser kann sowohl pro Gesamte Site oder Site
        ' abgerufen werden, daher muss vorher abgefragt werden!
        oContentCollection = CType(oParams.vntProp("ContentCollection", Nothing), Collection)

        'Maximal Anzahl der Anzuzeigenden Results
        lMaxCount = oParams.lProp("MaxCount", 0)
        ' This applies the same defaults as the other passes, 100 overall and 20 per category,
        ' when the site type gives 0.
        lMaxSearchCategory = oParams.lProp("CategoryCount", 0)

        Dim sSearchTextArray() As String = CType(oParams.vntProp("SearchTexts", Nothing), String())

        'Wenn keine Werte definiert sind, dann
        ' mit Default Einstellungen füllen
        If lMaxCount = 0 Then
            lMaxCount = mlMaxCount
        End If
        If lMaxSearchCategory = 0 Then
            lMaxSearchCategory = mlCategoryCount
        End If

        'Search Parameters werden als XML String übergeben!
        If oParams.sProp("SearchParameters", "").Length > 0 Then
            If Not oXMLParams.loadXML(oParams.sProp("SearchParameters", "")) Then
                ' This check sits before the Try, so a parse failure here propagates to the caller
                ' instead of being logged and turned into False.
                Throw New Exception(oXMLParams.parseError.reason)
            End If
        End If

        'Prüfen ob nach einer speziellen Site oder pro Organization Gesucht werden soll
        'Achtung! diese Einstellung ist nut erlaubt, wenn eine Page Definition vorliegt
        If oParams.bProp("UseSiteClauses", False) AndAlso oParams.bPropExists("PageCollection") Then
            ' Site restriction is used only when UseSiteClauses is set and pages are configured.
            ' The SearchClause of the SiteGroups entry and of the Sites entry are taken from
            ' PageCollection, and if several entries share a RecordType, the last one in
            ' OrderIndex order wins.
            Dim oDefinition2 As DynamicObject = Nothing

            'Alle Pages ermitteln
            Dim oPagesCollection As Collection = CType(oParams.vntProp("PageCollection", Nothing), Collection)

            'Die Definition der Pages durchlaufen und den Where Clausel entnehmen
            For Each oDefinition2 In oPagesCollection

                If oDefinition2.sProp("RecordType", "") = "SiteGroups" Then
                    sSiteGroupClause = oDefinition2.sProp("SearchClause", "")
                ElseIf oDefinition2.sProp("RecordType", "") = "Sites" Then
                    sSiteClause = oDefinition2.sProp("SearchClause", "")
                End If

            Next

            'Alle Objekte wieder freigeben
            If Not oDefinition2 Is Nothing Then
                ' This clears only the last definition object the loop visited. The clause strings
                ' were already copied out, so they stay valid.
                oDefinition2.gbClear()
                oDefinition2 = Nothing
            End If

            If Not oPagesCollection Is Nothing Then
                oPagesCollection = Nothing
            End If

        End If

        Try
            Dim lCurrentIndex As Integer = 0

            'Alle gefundenen Contenttypen abarbeiten
            For Each oDefinition In oContentCollection

                ' The kept-row counter restarts for each content type, so the per-category limit
                ' applies to each type separately.
                lCurrentIndex = 0

                'Clause erzeugen
                sAction = DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "ContentTypeClassDesc", "tdCMSContentTypeClasses", "ContentTypeClassID=" & oDefinition.sProp("ContentTypeClassID", ""), "", wfEnumDataSources.wfDataSourceData)
                ' These are display fields, separate from the search fields used in the clause
                ' below. Class 1, for example, searches ButtonDesc and NameIndividual but shows
                ' only ButtonDesc.
                sDescriptionFields = msGetContentTypeClassDescriptionFields(oDefinition.lProp("ContentTypeClassID", 0))
                sDescriptionField1 = StringFunctions.Split(sDescriptionFields, ";")(0)
                ' The second display field is set only when the list has exactly two entries. For
                ' every class mapped in msGetContentTypeClassDescriptionFields there is a single
                ' field, so sDescriptionField2 stays empty.
                If StringFunctions.Split(sDescriptionFields, ";").Length = 2 Then
                    sDescriptionField2 = StringFunctions.Split(sDescriptionFields, ";")(1)
                Else
                    sDescriptionField2 = String.Empty
                End If

                ' The search-term clause is combined with AND with the definition's SearchClause.
                ' When both are empty, the clause falls back to "1=1" so the WHERE keyword written
                ' below always has a condition.
                sSQLClause = Me.msGetSearchFieldClause(oInfo, Me.msGetContentTypeClassSearchFields(oDefinition.lProp("ContentTypeClassID", 0)), oXMLParams)

                'Die Clause aus den Einstellungen sichern
                sSQLClause = DataTools.gsClauseAnd(sSQLClause, oDefinition.sProp("SearchClause", ""))
                If String.IsNullOrEmpty(sSQLClause) Then
                    sSQLClause = "1=1"
                End If

                'Soll content site übergreifend abgesucht werden?
                bAllSites = oParams.bProp("AllSites", False)


                ' Across all sites, the query left-joins the group and site link tables so each
                ' row carries its own SiteGroupID and SiteID. A content linked to several places
                ' therefore appears once per link.
                If bAllSites Then

                    sSearchFields = "SELECT c." & StringFunctions.Replace(sDescriptionFields, ";", ",c.", True) & ",c.ContentID,tdCMSSiteGroupContents.SiteGroupID,tdCMSSiteContents.SiteID"

                    sSearchFields = sSearchFields & " FROM " & oDefinition.sProp("DetailTable", "") & " c inner join tdCMSContents on c.ContentID = tdCMSContents.ContentID"
                    sSearchFields = sSearchFields & " left join tdCMSSiteGroupContents on tdCMSSiteGroupContents.ContentID = c.ContentID"
                    sSearchFields = sSearchFields & " left join tdCMSSiteContents on tdCMSSiteContents.ContentID = c.ContentID"
                    sSearchFields = sSearchFields & " WHERE " & sSQLClause

                Else

                    ' Without AllSites, SiteGroupID and SiteID start as 0 columns. The loop later
                    ' fills them from mbGetContentOrigin, so mbSaveTemporaryRecordSetValues can
                    ' build each row's link from them.
                    sSearchFields = "SELECT c." & StringFunctions.Replace(sDescriptionFields, ";", ",c.", True) & ",c.ContentID,0 AS SiteGroupID,0 As SiteID"
                    sSearchFields = sSearchFields & " FROM " & oDefinition.sProp("DetailTable", "") & " c inner join tdCMSContents on c.ContentID = tdCMSContents.ContentID"
                    sSearchFields = sSearchFields & " WHERE " & sSQLClause
                End If

                'Bedingung nach Site oder SiteGroup einschränken
                If Not String.IsNullOrEmpty(sSiteGroupClause) Then

                    ' sSQLClause is never empty at this point because of the "1=1" fallback, so
                    ' the site restriction always opens with " AND (".
                    If Not String.IsNullOrEmpty(sSQLClause) Then
                        sSearchFields = sSearchFields & " AND ("
                    End If

                    sSearchFields = sSearchFields & "c.ContentID IN (" & _
                                    "SELECT tdCMSSiteGroupContents.ContentID " & _
                                    "FROM tdCMSSiteGroupContents " & _
                                    "INNER JOIN tdCMSSiteGroups ON tdCMSSiteGroups.SiteGroupID=tdCMSSiteGroupContents.SiteGroupID " & _
                                    "WHERE " & sSiteGroupClause & ")"

                End If

                'Bedingung nach Site oder SiteGroup einschränken
                If Not String.IsNullOrEmpty(sSiteClause) Then

                    ' When both clauses exist, they are joined with OR inside one bracket. This
                    ' gives "WHERE x AND (c.ContentID IN (…groups…) OR c.ContentID IN (…sites…))",
                    ' and the bracket is closed just below.
                    If Not String.IsNullOrEmpty(sSQLClause) Then
                        If Not String.IsNullOrEmpty(sSiteGroupClause) Then
                            sSearchFields = sSearchFields & " OR "
                        Else
                            sSearchFields = sSearchFields & " AND ("
                        End If
                    End If

                    sSearchFields = sSearchFields & "c.ContentID IN (" & _
                                    "SELECT tdCMSSiteContents.ContentID " & _
                                    "FROM tdCMSSiteContents " & _
                                    "INNER JOIN tdCMSSites ON tdCMSSites.SiteID=tdCMSSiteContents.SiteID " & _
                                    "WHERE " & sSiteClause & ")"

                End If

                ' The closing bracket is added only when one of the two IN subqueries was written,
                ' which matches the opening added above.
                If Not String.IsNullOrEmpty(sSiteGroupClause) OrElse Not String.IsNullOrEmpty(sSiteClause) Then
                    sSearchFields = sSearchFields & ")"
                End If

                'Alle Contents abfragen
                sSearchFields = sSearchFields & " order by c.ContentID desc "
                ' The rows are ordered by ContentID descending, so when the per-category limit
                ' cuts off rows, the highest IDs are the ones kept.
                rs = DataMethods.grsGetDBRecordsetDirect(oInfo.oClientInfo, sSearchFields)


                While Not rs.EOF

                    'Wenn Anzahl der maximalen Contents überschritten ist,
                    ' abbrechen!
                    If lCurrentIndex >= lMaxSearchCategory Then

                        ' After the limit is reached, the remaining rows are removed from the
                        ' recordset instead of being skipped, so the save step sees only kept
                        ' rows.
                        rs.DeletePos()

                    Else

                        'Holen der Site und Sitegroup
                        If Not mbGetContentOrigin(oInfo, rs.Item("ContentID").lValue, lSiteGroupID, lSiteID) Then
                            ' mbGetContentOrigin returns True in every path, so this throw does
                            ' not fire with the shown code. A denied row comes back with both IDs
                            ' set to 0.
                            Throw New Exception("Fehler in Berechtigungsprüfung!")
                        End If


                        'Site und Site Group neutralisieren!
                        If Not bAllSites Then

                            ' Without AllSites, the row's placeholder 0 columns receive the
                            ' resolved origin. mbSaveTemporaryRecordSetValues later reads them to
                            ' build the link.
                            rs.Item("SiteGroupID").Value = lSiteGroupID
                            rs.Item("SiteID").Value = lSiteID

                        Else

                            ' Across all sites, the local IDs are switched to the row's own join
                            ' values when the origin check gave a readable place. When the check
                            ' denied access, both IDs stay 0 and the row is deleted below.
                            If lSiteGroupID <> 0 Or lSiteID <> 0 Then
                                lSiteGroupID = rs.Item("SiteGroupID").lValue
                                lSiteID = rs.Item("SiteID").lValue
                            End If

                        End If

                        ' A site that fails the configured Sites clause is dropped from this row,
                        ' so only sites matching the page definition can count as the content's
                        ' origin.
                        If lSiteID <> 0 Then
                            'Wenn im Content Site überprüft werden soll und eine Site gefunden wird, ....
                            If Not String.IsNullOrEmpty(sSiteClause) Then

                                If Not DataMethods.gbDBExists(oInfo.oClientInfo, "SiteID", "tdCMSSites", _
                                sSiteClause & " AND SiteID=" & lSiteID, wfEnumDataSources.wfDataSourceData) Then
                                    'Dann diese Site nicht berücksichtigen
                                    lSiteID = 0
                                End If
                            End If
                        End If

                        ' The same filtering is applied to the site group, using the SiteGroups
                        ' clause against tdCMSSiteGroups.
                        If lSiteGroupID <> 0 Then

                            'Wenn im Content Site überprüft werden soll und eine Site gefunden wird, ....
                            If Not String.IsNullOrEmpty(sSiteGroupClause) Then

                                If Not DataMethods.gbDBExists(oInfo.oClientInfo, "SiteGroupID", "tdCMSSiteGroups", _
                                sSiteGroupClause & " AND SiteGroupID=" & lSiteGroupID, wfEnumDataSources.wfDataSourceData) Then
                                    'Dann diese Site nicht berücksichtigen
                                    lSiteGroupID = 0
                                End If
                            End If

                        End If

                        'Nur weiterfahren, wenn Permissions vorhanden sind,
                        ' ansonsten Datensatz löschen
                        If lSiteGroupID = 0 And lSiteID = 0 Then

                            ' The row is deleted when no readable origin is left. lCurrentIndex
                            ' does not grow, so denied rows never use up the per-category limit.
                            rs.DeletePos()

                        Else

                            'Speichern aktueller Index um die maximale Anzahl
                            ' zu ermitteln
                            lCurrentIndex = lCurrentIndex + 1

                            'Wenn eine Beschreibung vorhanden ist,
                            ' setzen!
                            rs.Item(sDescriptionField1).Value = StringFunctions.Trim(StringFunctions.gsConvertHTML2Plain(rs.Item(sDescriptionField1).sValue))
                            ' The second display field is stripped and marked only when the
                            ' content type defines one. Otherwise only the first field is marked.
                            If sDescriptionField2.Length > 0 Then
                                rs.Item(sDescriptionField2).Value = StringFunctions.Trim(StringFunctions.gsConvertHTML2Plain(rs.Item(sDescriptionField2).sValue))
                                Call mGetSearchTextHit(sSearchTextArray, rs.Item(sDescriptionField1), rs.Item(sDescriptionField2))
                            Else
                                Call mGetSearchTextHit(sSearchTextArray, rs.Item(sDescriptionField1), Nothing)
                            End If

                            ' The cursor advances only for kept rows. The deleted branches above
                            ' rely on DeletePos to move the recordset on.
                            rs.MoveNext()

                        End If

                    End If


                End While

                'Suchresultate speichern
                If Not bAllSites Then

                    'Recordset nach Pagename sortieren!
                    rs.MoveFirst()


                    'Suchresultate speichern
                    If Not mbSaveTemporaryRecordSetValues(oInfo, _
                                                          oParams.lProp("SiteTypeID", 0), _
                                                          0, _
                                                          rs, _
                                                          sDescriptionField1, _
                                                          sDescriptionField2, _
                                                          lMaxCount, _
                                                          lMaxSearchCategory, _
                                                          sAction, _
                                                          oCategoryCount, _
                                                          0, _
                                                          0) Then
                        ' The bAllSites and non-bAllSites branches make the same save call. A
                        ' Return inside the Try still runs the Finally, which closes rs.
                        Return False
                    End If

                    'Recordset schliessen
                    rs.Close()

                End If

                'Wenn alle Seiten übergreifend abgesucht wurden, müssen die 
                'Treffer separat als zu einer Zusammenfassung aller Seiten abgespeichert werden
                If bAllSites Then

                    'Die Contents der gesamten Site
                    'Recordset nach Pagename sortieren!
                    rs.MoveFirst()

                    'Suchresultate speichern
                    If Not mbSaveTemporaryRecordSetValues(oInfo, _
                                                          oParams.lProp("SiteTypeID", 0), _
                                                          0, _
                                                          rs, _
                                                          sDescriptionField1, _
                                                          sDescriptionField2, _
                                                          lMaxCount, _
                                                          lMaxSearchCategory, _
                                                          sAction, _
                                                          oCategoryCount, _
                                                          0, _
                                                          0) Then
                        Return False
                    End If

                    'Recordset schliessen
                    rs.Close()

                End If

            Next

            ' True is returned only after every content type has been queried and saved.
            Return True

        Catch ex As Exception
            ' Every caught exception is logged and gives False. This includes the ones thrown for
            ' a missing origin and errors from SQL built on an empty DetailTable.
            oInfo.oClientInfo.LogSysEvent(ex.Message)
            Return False
        Finally

            ' The Finally clears the last definition object the loop used and closes any recordset
            ' still open.
            If Not oDefinition Is Nothing Then
                oDefinition.gbClear()
                oDefinition = Nothing
            End If

            If Not oContentCollection Is Nothing Then
                oContentCollection = Nothing
            End If

            'RS Objekt freigeben
            If Not rs Is Nothing Then
                rs.Close()
                rs = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' For each PageCollection entry of RecordType SiteGroups or Sites, queries tdCMSSiteGroups or
    ''' tdCMSSites with the search-term clause combined with AND with the entry's SearchClause. It
    ''' marks the title fields and saves the rows under the category "Seite". Other RecordType
    ''' values are ignored.
    ''' </summary>
    Private Function mbProcessPageSearch(ByVal oInfo As ASPCMSInfo, ByVal oParams As DynamicObject, ByRef oCategoryCount As Collection) As Boolean

        Dim rs As Recordset = Nothing
        Dim oPageCollection As Collection
        Dim oDefinition As DynamicObject = Nothing
        Dim oXMLParams As New XmlDocument
        Dim sSearchClause As String = String.Empty
        Dim sDescriptionFields As String = String.Empty
        Dim lMaxCount As Integer
        Dim lMaxSearchCategory As Integer
        Dim sDescriptionField1 As String = String.Empty
        Dim sDescriptionField2 As String = String.Empty

        'wenn keine Seitendefinitionen vorhanden sind,
        If Not oParams.bPropExists("PageCollection") Then
            ' No PageCollection means the site type has no Pages XML, and the pass does nothing.
            Return True
        End If

        'Alle Pages ermitteln
        'Dieser kann sowohl pro Gesamte Site oder Site
        ' abgerufen werden, daher muss vorher abgefragt werden!
        oPageCollection = CType(oParams.vntProp("PageCollection", Nothing), Collection)

        'Maximal Anzahl der Anzuzeigenden Results
        lMaxCount = oParams.lProp("MaxCount", 0)
        lMaxSearchCategory = oParams.lProp("CategoryCount", 0)

        Dim sSearchTextArray() As String = CType(oParams.vntProp("SearchTexts", Nothing), String())

        'Wenn keine Werte definiert sind, dann
        ' mit Default Einstellungen füllen
        If lMaxCount = 0 Then
            lMaxCount = mlMaxCount
        End If
        If lMaxSearchCategory = 0 Then
            lMaxSearchCategory = mlCategoryCount
        End If

        'Search Parameters werden als XML String übergeben!
        If oParams.sProp("SearchParameters", "").Length > 0 Then
            If Not oXMLParams.loadXML(oParams.sProp("SearchParameters", "")) Then
                ' This sits outside the Try, so a SearchParameters parse error propagates to the
                ' caller rather than being logged here.
                Throw New Exception(oXMLParams.parseError.reason)
            End If
        End If

        Try

            'Alle gefundenen Pagetypen abarbeiten
            For Each oDefinition In oPageCollection

                ' Site groups use the fixed fields SiteGroupDesc and Title for display, and
                ' SiteGroupDesc, Title, SearchEngineKey and DirectCategoryName for matching.
                If oDefinition.sProp("RecordType", "") = "SiteGroups" Then

                    'Clause erzeugen
                    sDescriptionFields = msGetSiteGroupDescriptionFields()
                    ' The display list always has two entries here, so both description fields are
                    ' set.
                    sDescriptionField1 = StringFunctions.Split(sDescriptionFields, ";")(0)
                    If StringFunctions.Split(sDescriptionFields, ";").Length = 2 Then
                        sDescriptionField2 = StringFunctions.Split(sDescriptionFields, ";")(1)
                    Else
                        sDescriptionField2 = String.Empty
                    End If

                    ' When no search terms are present, msGetSearchFieldClause returns an empty
                    ' string, and only the configured SearchClause limits the rows.
                    sSearchClause = msGetSearchFieldClause(oInfo, msGetSiteGroupSearchFields(), oXMLParams)

                    'Die Clause aus den Einstellungen sichern
                    sSearchClause = DataTools.gsClauseAnd(sSearchClause, oDefinition.sProp("SearchClause", ""))

                    'Recordset auslesen
                    rs = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, StringFunctions.Replace(sDescriptionFields, ";", ",", True) & ",SiteGroupID,0 AS SiteID", "tdCMSSiteGroups", sSearchClause, String.Empty, "", wfEnumDataSources.wfDataSourceData)

                    'Das Recordset Objekt mit Suchinformationen abarbeiten
                    While Not rs.EOF

                        'Wenn eine Beschreibung vorhanden ist,
                        ' setzen!
                        rs.Item(sDescriptionField1).Value = StringFunctions.Trim(StringFunctions.gsConvertHTML2Plain(rs.Item(sDescriptionField1).sValue))
                        ' Group rows are stripped of HTML and trimmed before marking, in the same
                        ' way as definition and content rows.
                        rs.Item(sDescriptionField2).Value = StringFunctions.Trim(StringFunctions.gsConvertHTML2Plain(rs.Item(sDescriptionField2).sValue))

                        Call mGetSearchTextHit(sSearchTextArray, rs.Item(sDescriptionField1), rs.Item(sDescriptionField2))

                        rs.MoveNext()

                    End While

                    'Recordset nach Pagename sortieren!
                    rs.MoveFirst()


                    'Suchresultate speichern
                    If Not mbSaveTemporaryRecordSetValues(oInfo, _
                                                          oParams.lProp("SiteTypeID", 0), _
                                                          0, _
                                                          rs, _
                                                          sDescriptionField1, _
                                                          sDescriptionField2, _
                                                          lMaxCount, _
                                                          lMaxSearchCategory, _
                                                          "Seite", _
                                                          oCategoryCount, _
                                                          0, _
                                                          0) Then
                        ' A Return inside the Try still runs the Finally, which closes rs.
                        Return False
                    End If

                    'Recordset schliessen
                    rs.Close()

                ElseIf oDefinition.sProp("RecordType", "") = "Sites" Then

                    'Clause erzeugen
                    sDescriptionFields = msGetSiteDescriptionFields()
                    ' Unlike the SiteGroups branch, these rows are only marked and are not passed
                    ' through gsConvertHTML2Plain. The query left-joins tdCMSSiteGroupSites so
                    ' each row carries its group for the link. Both branches save under "Seite",
                    ' so they share one per-category counter.
                    sDescriptionField1 = StringFunctions.Split(sDescriptionFields, ";")(0)
                    If StringFunctions.Split(sDescriptionFields, ";").Length = 2 Then
                        sDescriptionField2 = StringFunctions.Split(sDescriptionFields, ";")(1)
                    Else
                        sDescriptionField2 = String.Empty
                    End If

                    sSearchClause = msGetSearchFieldClause(oInfo, msGetSiteSearchFields(), oXMLParams)

                    'Die Clause aus den Einstellungen sichern
                    sSearchClause = DataTools.gsClauseAnd(sSearchClause, oDefinition.sProp("SearchClause", ""))

                    'Recordset auslesen
                    rs = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, StringFunctions.Replace(sDescriptionFields, ";", ",", True) & ",tdCMSSites.SiteID,tdCMSSiteGroupSites.SiteGroupID", "tdCMSSites LEFT JOIN tdCMSSiteGroupSites ON tdCMSSiteGroupSites.SiteID=tdCMSSites.SiteID", sSearchClause, String.Empty, "", wfEnumDataSources.wfDataSourceData)

                    'Das Recordset Objekt mit Suchinformationen abarbeiten
                    While Not rs.EOF

                        'Textfelder für Suchtexte anpassen!
                        Call mGetSearchTextHit(sSearchTextArray, rs.Item(sDescriptionField1), rs.Item(sDescriptionField2))

                        rs.MoveNext()

                    End While

                    'Recordset nach Pagename sortieren!
                    rs.MoveFirst()


                    'Suchresultate speichern
                    If Not mbSaveTemporaryRecordSetValues(oInfo, _
                                                          oParams.lProp("SiteTypeID", 0), _
                                                          0, _
                                                          rs, _
                                                          sDescriptionField1, _
                                                          sDescriptionField2, _
                                                          lMaxCount, _
                                                          lMaxSearchCategory, _
                                                          "Seite", _
                                                          oCategoryCount, _
                                                          0, _
                                                          0) Then
                        Return False
                    End If


                    'Recordset schliessen
                    rs.Close()

                End If

            Next

            ' True is returned once every page entry has been processed.
            Return True

        Catch ex As Exception
            ' Failures inside the loop are logged and give False. The Finally closes any open
            ' recordset.
            oInfo.oClientInfo.LogSysEvent(ex.Message)
            Return False
        Finally

            'RS Objekt freigeben
            If Not rs Is Nothing Then
                rs.Close()
                rs = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds an OR clause in brackets that matches every search field against every non-empty
    ''' DataView_AllFields and DataView_StringFields value. Matching uses LIKE with % on both sides,
    ''' or equality when Matchcase is true. With the fields "Memo" and the term abc, the result is
    ''' "(Memo LIKE " plus gsStr2Sql("%abc%") plus ")". With no terms, the result is an empty
    ''' string.
    ''' </summary>
    Private Function msGetSearchFieldClause(ByVal oInfo As ASPCMSInfo, ByVal sSearchFields As String, ByVal oXmlParams As XmlDocument) As String

        Dim oClause As New FastString
        Dim oNode As XmlNode = Nothing
        Dim bMatchcase As Boolean
        Dim sSearchField As String

        oClause.bAppend("(")


        If Not oXmlParams Is Nothing Then

            'Anzeigefelder zuerst verarbeiten!

            bMatchcase = False
            Try
                ' A missing Matchcase node, or one that cannot be converted, throws here. The
                ' empty Catch turns that into case-insensitive LIKE matching.
                bMatchcase = DataTypeFunctions.gbCBool(oXmlParams.selectSingleNode("//*/Matchcase").text)
            Catch
            End Try

            For Each oNode In oXmlParams.selectNodes("//*/DataView_AllFields")


                If oNode.text.Length > 0 Then
                    For Each sSearchField In StringFunctions.Split(sSearchFields, ";")
                        ' Length 1 means only the opening bracket has been written, so the first
                        ' condition gets no " OR " in front of it.
                        If oClause.sString.Length > 1 Then oClause.bAppend(" OR ")
                        oClause.bAppend(sSearchField)
                        ' With Matchcase the whole field must equal the term. Without it, the term
                        ' may appear anywhere in the field.
                        If bMatchcase Then
                            oClause.bAppend("=")
                            oClause.bAppend(DataTools.gsStr2Sql(oNode.text))
                        Else
                            oClause.bAppend(" LIKE ")
                            oClause.bAppend(DataTools.gsStr2Sql("%" & oNode.text & "%"))
                        End If
                    Next
                End If

            Next

            ' String-field terms are added after the all-field terms, in the same way, into the
            ' same OR chain.
            For Each oNode In oXmlParams.selectNodes("//*/DataView_StringFields")

                If oNode.text.Length > 0 Then
                    For Each sSearchField In StringFunctions.Split(sSearchFields, ";")
                        If oClause.sString.Length > 1 Then oClause.bAppend(" OR ")
                        oClause.bAppend(sSearchField)
                        If bMatchcase Then
                            oClause.bAppend("=")
                            oClause.bAppend(DataTools.gsStr2Sql(oNode.text))
                        Else
                            oClause.bAppend(" LIKE ")
                            oClause.bAppend(DataTools.gsStr2Sql("%" & oNode.text & "%"))
                        End If
                    Next
                End If

            Next

        End If

        oClause.bAppend(")")

        'Leere Klammern löschen
        If oClause.sString = "()" Then
            ' An unchanged "()" means no term was found. Clearing it makes the method return an
            ' empty string, so callers can tell there is no search condition.
            oClause.bClear()
        End If

        Return oClause.sString

    End Function

    ''' <summary>
    ''' Maps a content type class ID to the ";"-separated detail-table columns used in the search
    ''' clause. Unmapped classes give an empty string, and msGetSearchFieldClause then adds a
    ''' condition per term with an empty field name.
    ''' </summary>
    Private Function msGetContentTypeClassSearchFields(ByVal lContentTypeClassID As Integer) As String

        Dim sSearchFields As String = String.Empty

        Select Case lContentTypeClassID

            Case 1
                sSearchFields = "ButtonDesc;NameIndividual"

            Case 2
                sSearchFields = "Memo"

            Case 3
                sSearchFields = "LinkText"

            Case 7
                sSearchFields = "ValueFix"

            Case 8
                sSearchFields = "ValueFix"

            Case Else
                'keine Suchfelder definiert

        End Select


        Return sSearchFields


    End Function

    ''' <summary>
    ''' Maps a class ID to the columns selected and shown as result text. The mapping runs parallel
    ''' to msGetContentTypeClassSearchFields but lists at most one column per class.
    ''' </summary>
    Private Function msGetContentTypeClassDescriptionFields(ByVal lContentTypeClassID As Integer) As String

        Dim sSearchFields As String = String.Empty

        Select Case lContentTypeClassID

            Case 1
                sSearchFields = "ButtonDesc"

            Case 2
                sSearchFields = "Memo"

            Case 3
                sSearchFields = "LinkText"

            Case 7
                sSearchFields = "ValueFix"

            Case 8
                sSearchFields = "ValueFix"

            Case Else
                'keine Suchfelder definiert

        End Select


        Return sSearchFields
    End Function

    ''' <summary>
    ''' These are the display columns of tdCMSSiteGroups. The page search splits this list and needs
    ''' exactly two entries to fill both description fields.
    ''' </summary>
    Private Function msGetSiteGroupDescriptionFields() As String
        Return "SiteGroupDesc;Title"
    End Function

    ''' <summary>
    ''' These are the columns of tdCMSSiteGroups matched against the search terms in the page
    ''' search.
    ''' </summary>
    Private Function msGetSiteGroupSearchFields() As String

        Return "SiteGroupDesc;Title;SearchEngineKey;DirectCategoryName"

    End Function

    ''' <summary>
    ''' These are the display columns of tdCMSSites, used in the same way as the site group pair.
    ''' </summary>
    Private Function msGetSiteDescriptionFields() As String
        Return "SiteDesc;Title"
    End Function

    ''' <summary>
    ''' These are the columns of tdCMSSites matched against the search terms.
    ''' </summary>
    Private Function msGetSiteSearchFields() As String

        Return "SiteDesc;Title;SearchEngineKey;DirectCategoryName"

    End Function

    ''' <summary>
    ''' Inserts result rows from rsData, beginning at the current record, as long as both the
    ''' overall count and the category's count stay within their limits. It continues the counters
    ''' held in oCategoryCount and writes them back at the end. Each row gets a link built from the
    ''' given site and group, or from the row's own SiteID and SiteGroupID columns when both are 0.
    ''' </summary>
    Private Function mbSaveTemporaryRecordSetValues(ByVal oInfo As ASPCMSInfo, _
                                                    ByVal lSiteTypeID As Integer, _
                                                    ByVal lDefinitionID As Integer, _
                                                    ByVal rsData As Recordset, _
                                                    ByVal sDescriptionField1 As String, _
                                                    ByVal sDescriptionField2 As String, _
                                                    ByVal lMaxCount As Integer, _
                                                    ByVal lMaxCategoryCount As Integer, _
                                                    ByVal sCategory As String, _
                                                    ByRef oCategoryCount As Collection, _
                                                    ByVal lSiteGroupID As Integer, _
                                                    ByVal lSiteID As Integer) As Boolean

        ' Both counters hold the number of the next row, starting at 1. With a limit of 20, the
        ' rows numbered 1 through 20 pass the <= test, and the stored value afterwards is 21.
        Dim lCurrentCount As Integer = 1
        Dim lCurrentCategoryCount As Integer = 1
        Dim sDescription1 As String = String.Empty
        Dim sDescription2 As String = String.Empty
        Dim sAction As String = String.Empty
        Dim bStatusSet As Boolean = False

        'Counts aus collection lesen, um weiterzuzählen!
        Try

            'aktuelle Überschriftenanzahl Lesen
            If oCategoryCount.bItemExists(sCategory) Then
                ' The category's counter from earlier calls is picked up. For example, a stored 18
                ' with a limit of 20 lets three more rows in, numbered 18, 19 and 20.
                lCurrentCategoryCount = DataTypeFunctions.glCInt(oCategoryCount.Item(sCategory))
            End If


            'Werte Lesen
            If oCategoryCount.bItemExists("CurrentCount") Then
                ' The total counter is shared by all categories and all three search passes of
                ' this request.
                lCurrentCount = DataTypeFunctions.glCInt(oCategoryCount.Item("CurrentCount"))
            End If

            While Not rsData.EOF

                ' Once the total is used up, the loop keeps moving to EOF without inserting
                ' anything.
                If lCurrentCount <= lMaxCount Then

                    ' When only the category limit is reached, the loop jumps to the last row and
                    ' exits. The rest of rsData is skipped.
                    If lCurrentCategoryCount <= lMaxCategoryCount Then

                        'Texte ermitteln
                        If rsData.Fields.bItemExists(sDescriptionField1) Then
                            sDescription1 = rsData.Item(sDescriptionField1).sValue
                        Else
                            sDescription1 = String.Empty
                        End If

                        If rsData.Fields.bItemExists(sDescriptionField2) Then
                            sDescription2 = rsData.Item(sDescriptionField2).sValue
                        Else
                            sDescription2 = String.Empty
                        End If

                        'Wenn es keine Definition ist, dann
                        ' werden die Statuswerte bereits übernommen
                        ' wenn Content gefunden wurde!
                        If lDefinitionID <> 0 Then

                            ' Only definition rows carry status values. Content and page rows
                            ' reach here with lDefinitionID 0.
                            If Not mbSetDefinitionStatusValues(oInfo, lDefinitionID, rsData, bStatusSet) Then
                                Throw New Exception("Fehler beim Ermitteln der Statuswerte!")
                            End If

                        End If


                        'Variable für SiteGroupID überprüfen!
                        If lSiteGroupID <> 0 Or lSiteID <> 0 Then
                            ' The definition search passes the definition's target site or group,
                            ' so all its rows link to that target. Page and content rows pass 0
                            ' and 0, so each row links to its own SiteID and SiteGroupID columns.
                            sAction = ASPCMSFunctions.gsActionCMS(oInfo, lSiteID, lSiteGroupID)
                        Else
                            sAction = ASPCMSFunctions.gsActionCMS(oInfo, rsData.Item("SiteID").lValue, rsData.Item("SiteGroupID").lValue)
                        End If

                        ' The page's web root and cache client ID inside the link are replaced
                        ' with the configured root name and this client's ID.
                        sAction = StringFunctions.Replace(sAction, oInfo.sWebPageRoot, SysOptions.sWebRootName(False, oInfo.oClientInfo.sAppName), True)
                        sAction = StringFunctions.Replace(sAction, oInfo.wfCacheClientID, oInfo.oClientInfo.sClientID, True)

                        ' The status link set by mbSetDefinitionStatusValues is in place when
                        ' gsActionCMS builds the URL above, and it is cleared right after. The
                        ' next row therefore starts without it.
                        If lDefinitionID <> 0 And bStatusSet Then
                            ' Wenn ein Link angegeben wird, dann muss 
                            ' die Seite zuerst per Redirect geladen werden
                            ' ansonsten kann es vorkommen, dass der Aktuelle Link
                            ' aus dem Speicher übertragen wird
                            ASPCMSFunctions.gStatusLinkClear(oInfo)
                        End If

                        'Speichern der Sucherfbebnisse
                        If sDescription1.Length > 0 Then

                            ' Rows with an empty first description are skipped without inserting
                            ' anything, and they use up no count.
                            If Not mbInsertSearchResults(oInfo.oClientInfo, _
                                                         lSiteTypeID, _
                                                         sDescription1, _
                                                         sDescription2, _
                                                         sCategory, _
                                                         sAction) Then
                                Return False
                            End If

                            'Wenn neuer Eintrag hinzugefügt wurde,
                            'Counts um +1 erhöhen!
                            lCurrentCategoryCount = lCurrentCategoryCount + 1
                            ' Both counters move together, so a row counts against its category
                            ' and the total at once.
                            lCurrentCount = lCurrentCount + 1

                        End If

                    Else
                        ' MoveLast followed by Exit While ends the walk at once. The MoveNext
                        ' below is not reached.
                        rsData.MoveLast()
                        Exit While
                    End If

                End If

                ' The cursor advances after an insert, after a skipped empty row, and while
                ' draining once the total is used up.
                rsData.MoveNext()

            End While

            'Die aktuellen Zählerwerte noch abspeichern
            If oCategoryCount.bItemExists(sCategory) Then
                ' A Collection entry cannot be replaced in place, so the old count is removed
                ' before the new one is added under the same key.
                oCategoryCount.Remove(sCategory)
            End If
            oCategoryCount.Add(lCurrentCategoryCount, sCategory, -1, -1)

            If oCategoryCount.bItemExists("CurrentCount") Then
                oCategoryCount.Remove("CurrentCount")
            End If
            oCategoryCount.Add(lCurrentCount, "CurrentCount", -1, -1)

        Catch ex As Exception
            ' Any error is logged and gives False. This includes status-value failures and missing
            ' SiteID or SiteGroupID columns in rsData. The counters from this call are then not
            ' written back.
            oInfo.oClientInfo.LogSysEvent("Fehler bei mbSaveTemporaryDataViewValues: " & ex.Message)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Inserts one hit for the current client with a new ResultID, the site type, up to two
    ''' descriptions, the category, the URL and the current time. An empty category or second
    ''' description becomes SQL NULL, and the insert must report exactly one affected row.
    ''' </summary>
    Private Function mbInsertSearchResults(ByVal oClientInfo As ClientInfo, _
                                           ByVal lSiteTypeID As Integer, _
                                           ByVal sDescription1 As String, _
                                           ByVal sDescription2 As String, _
                                           ByVal sCategory As String, _
                                           ByVal sUrl As String) As Boolean

        Dim lNewId As Integer
        Dim sSQL As String

        'Resulttexte auf 255 Zeichen verkürzen
        If sDescription1.Length > 255 Then
            ' Texts longer than 255 characters are cut to 252 characters and get "..." appended. A
            ' 300-character text therefore ends up exactly 255 characters long.
            sDescription1 = StringFunctions.Left(sDescription1, 252)
            sDescription1 = sDescription1 + "..."
        End If

        If sDescription2.Length > 255 Then
            sDescription2 = StringFunctions.Left(sDescription2, 252)
            sDescription2 = sDescription2 + "..."
        End If

        Dim sCategorySql As String = DataTools.gsStr2Sql(sCategory)
        ' An empty category, for example from a definition with no category row, is stored as NULL
        ' rather than an empty string.
        If sCategory.Length = 0 Then
            sCategorySql = "NULL"
        End If

        'Neue Id holen
        lNewId = RecordID.glGetNextRecordID(oClientInfo, "tdCMSBusinessSearchResults")

        ' The $ tokens are replaced one by one in the order below. Each replacement searches the
        ' string as it stands after the previous ones.
        sSQL = "INSERT tdCMSBusinessSearchResults(ResultID,ClientID,SiteTypeID,Description1,Description2,Category,URL,CreationDate)" & _
               "VALUES($07,$01,$02,$03,$04,$05,$08,$09)"

        sSQL = StringFunctions.Replace(sSQL, "$07", DataTypeFunctions.gsCStr(lNewId), True)
        sSQL = StringFunctions.Replace(sSQL, "$01", DataTools.gsStr2Sql(oClientInfo.sClientID), True)
        sSQL = StringFunctions.Replace(sSQL, "$02", DataTypeFunctions.gsCStr(lSiteTypeID), True)
        sSQL = StringFunctions.Replace(sSQL, "$03", DataTools.gsStr2Sql(sDescription1), True)
        If sDescription2.Length > 0 Then
            sSQL = StringFunctions.Replace(sSQL, "$04", DataTools.gsStr2Sql(sDescription2), True)
        Else
            sSQL = StringFunctions.Replace(sSQL, "$04", "NULL", True)
        End If
        sSQL = StringFunctions.Replace(sSQL, "$05", sCategorySql, True)
        sSQL = StringFunctions.Replace(sSQL, "$08", DataTools.gsStr2Sql(sUrl), True)
        sSQL = StringFunctions.Replace(sSQL, "$09", DataTools.gsDateTime2Sql(Date.Now), True)

        ' Any count other than 1 is logged together with the full statement and makes the calling
        ' save step fail.
        If DataMethods2.glDBExecute(oClientInfo, sSQL) <> 1 Then
            oClientInfo.LogSysEvent("Fehler in mbInsertSearchResults: " & sSQL)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Removes this client's earlier hits for the site type. In the same statement it removes every
    ''' client's hits created at least one day ago. The result is True whatever the delete reports.
    ''' </summary>
    Private Function mbDeleteSearchResults(ByVal oClientInfo As ClientInfo, _
                                           ByVal lSiteTypeID As Integer) As Boolean

        Dim sSQLClause As String


        'Alle Treffer der Seitenart, bzw der Treffer
        ' die älter als 1 Tag sind
        sSQLClause = "(ClientID=$01 AND SiteTypeID=$02) OR CreationDate<=$03"

        sSQLClause = StringFunctions.Replace(sSQLClause, "$01", DataTools.gsStr2Sql(oClientInfo.sClientID), True)
        sSQLClause = StringFunctions.Replace(sSQLClause, "$02", DataTypeFunctions.gsCStr(lSiteTypeID), True)
        ' The cutoff is now minus one day. A hit created exactly at the cutoff is also removed,
        ' because the clause uses <=.
        sSQLClause = StringFunctions.Replace(sSQLClause, "$03", DataTools.gsDateTime2Sql(DataTypeFunctions.DateAdd("d", -1, Date.Now)), True)

        'Alle Löschen
        DataMethods2.glDBDelete(oClientInfo, "tdCMSBusinessSearchResults", sSQLClause)

        Return True

    End Function


    ''' <summary>
    ''' Replaces the five predefined XML entities with their characters. &amp;amp; is handled first,
    ''' so a doubly escaped "&amp;amp;gt;" becomes "&amp;gt;" and then "&gt;" in a single call.
    ''' Empty input is returned unchanged.
    ''' </summary>
    Private Shared Function msXMLDecode(ByVal sValue As String) As String

        Dim sReturn As String = sValue

        If sReturn <> "" Then
            sReturn = StringFunctions.Replace(sReturn, Chr(38) & "amp" & Chr(59), Chr(38), True)
            sReturn = StringFunctions.Replace(sReturn, Chr(38) & "lt" & Chr(59), Chr(60), True)
            sReturn = StringFunctions.Replace(sReturn, Chr(38) & "gt" & Chr(59), Chr(62), True)
            sReturn = StringFunctions.Replace(sReturn, Chr(38) & "apos" & Chr(59), Chr(39), True)
            sReturn = StringFunctions.Replace(sReturn, Chr(38) & "quot" & Chr(59), Chr(34), True)
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Collects the status IDs and values configured for a definition and sets them as one status
    ''' link. Each value is a fixed text, a column of the current rsData row, or the current value
    ''' of a related status, checked in that order. For example, the rows (4, fixed "A") and (9,
    ''' field Name holding "X") give "4;9" and "A;X". bStatusSet reports whether a link was set.
    ''' </summary>
    Private Function mbSetDefinitionStatusValues(ByVal oInfo As ASPCMSInfo, ByVal lDefinition As Integer, ByVal rsData As Recordset, ByRef bStatusSet As Boolean) As Boolean

        Dim frs As FastRecordset = Nothing
        Dim sStatusIDs As String = String.Empty
        Dim sStatusValues As String = String.Empty

        bStatusSet = False

        Try

            'Alle Statuswerte ermitteln
            frs = DataMethods.gfrsGetFastRecordset(oInfo.oClientInfo, "StatusID,StatusValue,StatusField,RelatedStatusID", _
                                                   "tdCMSBusinessSearchDefinitionStatus", "DefinitionID=" & lDefinition, _
                                                   "", "", wfEnumDataSources.wfDataSourceData)

            ' IDs and values are appended in step, so position n of one list always belongs to
            ' position n of the other.
            While Not frs.EOF

                'Selbst ermittelter Wert
                sStatusIDs = sStatusIDs & frs(0).sValue & ";"

                ' The first non-empty source wins. A row with both StatusValue and StatusField
                ' uses only the fixed value.
                If frs(1).sValue.Length > 0 Then

                    'Wert aus Textfeld für Statuswert
                    sStatusValues = sStatusValues & frs(1).sValue & ";"

                ElseIf frs(2).sValue.Length > 0 Then

                    'Wert aus Datenfeld für Statuswert
                    If Not rsData.Fields.bItemExists(frs(2).sValue) Then
                        Throw New Exception("Feld konnte nicht ermittelt werden! (" & frs(2).sValue & ")")
                    End If
                    sStatusValues = sStatusValues & rsData.Item(frs(2).sValue).sValue & ";"

                ElseIf frs(3).lValue <> 0 Then

                    'Wert aus Abhängigem Status
                    sStatusValues = sStatusValues & ASPCMSFunctions.gsStatusGetValue(oInfo, frs(3).lValue) & ";"

                Else
                    ' A status row with no source is a configuration error. It is logged, and the
                    ' method returns False.
                    Throw New Exception("Kein Befehl für Statusabgleich hinterlegt! DefinitionID: " & lDefinition & ",StatusID:" & frs(0).sValue)
                End If

                frs.MoveNext()
            End While

            frs.Close()

            'Sicherstellung, dass jede Suche nur einen Link erzeugt - der Erste,
            ' welcher über dbexists ermittelt wird
            If sStatusIDs.Length > 0 And sStatusValues.Length > 0 Then
                ' The trailing ";" is removed from both lists before they are passed on.
                sStatusIDs = StringFunctions.Mid(sStatusIDs, 1, sStatusIDs.Length - 1)
                sStatusValues = StringFunctions.Mid(sStatusValues, 1, sStatusValues.Length - 1)

                ' If the definition has no status rows, nothing is set and bStatusSet stays False,
                ' so mbSaveTemporaryRecordSetValues does not clear a link afterwards.
                ASPCMSFunctions.gStatusLinkSet(oInfo, sStatusIDs, sStatusValues, String.Empty, String.Empty)
                bStatusSet = True
            End If

            Return True

        Catch ex As Exception
            oInfo.oClientInfo.LogSysEvent(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds where a content lives. It looks for a site group first, ignoring groups listed in
    ''' tdWorkplacePages, and otherwise looks for a site, ignoring sites in tdWorkplacePageUsers,
    ''' together with that site's group. It then checks read rights on the content, the group and
    ''' the site in turn. If any check fails, both IDs are set to 0, and the function returns True
    ''' in every case.
    ''' </summary>
    Private Function mbGetContentOrigin(ByVal oInfo As ASPCMSInfo, _
                                        ByVal lContentID As Integer, _
                                        ByRef lSiteGroupID As Integer, _
                                        ByRef lSiteID As Integer) As Boolean

        Dim bResult As Boolean

        'Ermitteln der SiteGroupID des Contents
        lSiteGroupID = DataMethods.glGetDBValue(oInfo.oClientInfo, _
                        "SiteGroupID", _
                        "tdCMSSiteGroupContents", _
                        "ContentID=" & lContentID _
                        & " AND SiteGroupID NOT IN (SELECT CMSGroupID FROM tdWorkplacePages)", _
                        0, _
                        wfEnumDataSources.wfDataSourceData)

        ' When the content is linked directly to a group, the site is set to 0 and the direct site
        ' link is not looked up.
        If lSiteGroupID = 0 Then
            'Site ermitteln
            lSiteID = DataMethods.glGetDBValue(oInfo.oClientInfo, _
                            "SiteID", _
                            "tdCMSSiteContents", _
                            "ContentID=" & lContentID _
                            & " AND SiteID NOT IN (SELECT CMSSiteID FROM tdWorkplacePageUsers)", _
                            0, _
                            wfEnumDataSources.wfDataSourceData)

            ' A content found through a site also gets that site's group, so both IDs can be
            ' non-zero.
            If lSiteID <> 0 Then
                'SitegroupID ermitteln
                lSiteGroupID = DataMethods.glGetDBValue(oInfo.oClientInfo, _
                                "SiteGroupID", _
                                "tdCMSSiteGroupSites", _
                                "SiteID=" & lSiteID, _
                                0, _
                                wfEnumDataSources.wfDataSourceData)

            End If
        Else
            lSiteID = 0
        End If

        bResult = True

        ' The checks stop at the first denial. The group and site checks also run when their ID is
        ' 0.
        If Not ASPCMSFunctions.gbCheckPermission(oInfo, lContentID, 5000, wfEmumCMSRights.wfCMSReadRight) Then
            bResult = False
        End If

        If bResult = True Then

            If Not ASPCMSFunctions.gbCheckPermission(oInfo, lSiteGroupID, 5200, wfEmumCMSRights.wfCMSReadRight) Then
                bResult = False
            End If
        End If

        If bResult = True Then

            If Not ASPCMSFunctions.gbCheckPermission(oInfo, lSiteID, 5100, wfEmumCMSRights.wfCMSReadRight) Then
                bResult = False
            End If
        End If


        ' Denial is reported only through the zeroed IDs, and the content search deletes rows
        ' whose IDs are both 0.
        If bResult = False Then
            lSiteGroupID = 0
            lSiteID = 0
        End If

        ' The caller's failure branch is never taken, because this always returns True.
        Return True

    End Function

    ''' <summary>
    ''' Replaces each given field's value with its marked and HTML-encoded text. A field passed as
    ''' Nothing is left out.
    ''' </summary>
    Private Sub mGetSearchTextHit(ByVal asSearchTexts() As String, ByRef oDescription1 As Field, ByRef oDescription2 As Field)

        If Not oDescription1 Is Nothing Then
            oDescription1.Value = msMarkSearchText(asSearchTexts, oDescription1.sValue)
        End If

        If Not oDescription2 Is Nothing Then
            oDescription2.Value = msMarkSearchText(asSearchTexts, oDescription2.sValue)
        End If

    End Sub

    ''' <summary>
    ''' Returns sValue HTML-encoded, with the first found search term wrapped in &lt;b&gt;. The
    ''' terms are tried in array order, and only the first term found is marked, once. For example,
    ''' the term "foo" in "a foo b" gives "a &lt;b&gt;foo&lt;/b&gt; b". The bold text is the search
    ''' term itself, not the slice of sValue.
    ''' </summary>
    Private Shared Function msMarkSearchText(ByVal asSearchTexts() As String, ByVal sValue As String) As String

        Dim lPos As Integer = 0

        If Not asSearchTexts Is Nothing Then
            For Each sSearchText As String In asSearchTexts
                ' A position of 0 means the term was not found, and the next term is tried.
                lPos = StringFunctions.InStr(-1, sValue, sSearchText, False)
                If lPos > 0 Then
                    ' Only the three parts are encoded, so the <b> tags stay as markup while the
                    ' text around them is escaped.
                    Return Global.System.Net.WebUtility.HtmlEncode(StringFunctions.Mid(sValue, 1, lPos - 1)) & "<b>" & _
                           Global.System.Net.WebUtility.HtmlEncode(sSearchText) & "</b>" & _
                           Global.System.Net.WebUtility.HtmlEncode(StringFunctions.Mid(sValue, lPos + sSearchText.Length))
                End If
            Next
        End If

        ' With no terms, or no term found, the whole value is returned HTML-encoded without any
        ' markup.
        Return Global.System.Net.WebUtility.HtmlEncode(sValue)

    End Function

    ''' <summary>
    ''' Reads the search terms from the SearchParameters XML. It takes the non-empty
    ''' DataView_AllFields values first, then the DataView_StringFields values. For example, the
    ''' values "abc" and "x" become "abc;x;" and then the array {"abc", "x"}. The result is Nothing
    ''' when there are no terms, and msMarkSearchText then only encodes.
    ''' </summary>
    Private Function msGetSearchTexts(ByVal oParams As DynamicObject) As String()

        Dim sSearchTexts As String = String.Empty
        Dim saSearchTexts() As String = Nothing
        Dim oSearchXML As XmlDocument
        Dim oNode As XmlNode

        'Zu durchsuchende Textfelder
        If oParams.sProp("SearchParameters", "").Length > 0 Then

            oSearchXML = New XmlDocument
            If Not oSearchXML.loadXML(oParams.sProp("SearchParameters", "")) Then
                Throw New Exception(oSearchXML.parseError.reason)
            End If

            'Anzeigefelder zuerst verarbeiten!
            For Each oNode In oSearchXML.selectNodes("//*/DataView_AllFields")
                ' Empty elements are skipped, so a blank search box adds no empty term that would
                ' match everywhere.
                If oNode.text.Length > 0 Then
                    sSearchTexts = sSearchTexts & oNode.text & ";"
                End If
            Next

            For Each oNode In oSearchXML.selectNodes("//*/DataView_StringFields")
                If oNode.text.Length > 0 Then
                    sSearchTexts = sSearchTexts & oNode.text & ";"
                End If
            Next

        End If

        ' The trailing ";" is removed before the split, so the array has no empty last element.
        If Not String.IsNullOrEmpty(sSearchTexts) Then
            'letzten Strichpunkt löschen und zum Array wandeln
            sSearchTexts = StringFunctions.Mid(sSearchTexts, 1, sSearchTexts.Length - 1)
            ' A term that itself contains ";" is split here into several terms.
            saSearchTexts = StringFunctions.Split(sSearchTexts, ";")
        Else
            saSearchTexts = Nothing
        End If

        Return saSearchTexts

    End Function

#End Region

End Class
