' Keeps one production order in memory as a bag of header properties, plus three collections that
' are created on first use: positions, order-level variant serial groups and variant charges. It
' moves the order between the database, XML strings and callers. gbLoad reads the header row and
' then the top-level positions; a position that points to another order is loaded as a nested
' ProductionOrder. gbLoadAdditionals then adds the unbooked serial and charge rows, and
' msXMLLoadValues stores a snapshot of sXml(). gbSave compares that snapshot with the current XML
' to build an UPDATE, or it INSERTs when the ID is 0. mbAddVariantXml writes a variant Configs
' document back to the tables, and msGetVariantXml and msGetScrapVariantXml build that document.
' Creating and deleting orders is handed to Functions.
Option Strict Off
Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main

''' <summary>
''' The same instance can be reused. gbLoad, gbNew and gbInitFromXML each call mbClear first, which
''' drops the positions and resets the load snapshot. It does not touch the member bag, the serials,
''' the charges or the delete warning.
''' </summary>
Public Class ProductionOrder

    ''' <summary>
    ''' Property bag that holds the order's header columns. The oMember getter creates it on first
    ''' access, so callers never get Nothing.
    ''' </summary>
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Can hold ProductionOrderPos entries and also whole ProductionOrder objects for positions
    ''' that reference a sub-order. sXml and gbSave tell the two apart by their runtime type name.
    ''' </summary>
    Private moPositions As ProductionOrderPositions
    ''' <summary>
    ''' Serial group rows stored at order level, meaning OrderPosID 0. gbLoadAdditionals appends to
    ''' this collection without clearing it first.
    ''' </summary>
    Private moPosSerials As ProductionOrderPosSerials
    ''' <summary>
    ''' Charge rows stored at order level, meaning OrderPosID 0. Like the serials, gbLoadAdditionals
    ''' only appends to them.
    ''' </summary>
    Private moPosCharges As ProductionOrderPosCharges
    ''' <summary>
    ''' Filled ByRef by Functions.gbDeleteProductionOrder during gbDelete, and read back through
    ''' sDeleteWarning.
    ''' </summary>
    Private msDeleteWarning As String ' Warnungen bei Stornierung speichern

    ''' <summary>
    ''' Header XML as it was when last loaded, created or saved. gbSave passes it to
    ''' gbBuildUpdateExpression as the baseline, so only changed fields go into the UPDATE. The
    ''' empty root element means there are no earlier values.
    ''' </summary>
    Public msXMLLoadValues As String ' XML mit den beim Laden  eingelesenen  Werten

    '----------Serialize Member-------------------
    Public ReadOnly Property sDeleteWarning() As String
        Get
            '-------------------------------------------------'
            ' sDeleteWarning Property
            '-------------------------------------------------'
            sDeleteWarning = msDeleteWarning
        End Get
    End Property

    Public ReadOnly Property oMember() As DynamicObject
        Get
            '-------------------------------------------------'
            ' oMember Property
            '-------------------------------------------------'
            If moDynamic Is Nothing Then
                ' Created lazily, so a property set before any load is kept in this same bag.
                moDynamic = New DynamicObject
            End If
            oMember = moDynamic
        End Get
    End Property

    '--------------------------------------------
    '   Kommentar : ID des Produktionsauftrags
    '--------------------------------------------
    Public ReadOnly Property lProductionOrderID() As Integer
        Get
            '------------------------------------------------------'
            ' lProductionOrderID Property
            '------------------------------------------------------'
            lProductionOrderID = oMember.lProp( _
                    "ProductionOrderID", 0)
        End Get
    End Property

    '--------------------------------------------
    '   Kommentar : Positionen des Produktionsauftrags
    '--------------------------------------------
    Public ReadOnly Property Positions() As ProductionOrderPositions
        Get
            '------------------------------------------------------'
            ' Positions Property
            '------------------------------------------------------'
            If moPositions Is Nothing Then
                ' mbClear sets moPositions to Nothing, so the first access after a clear or a
                ' reload starts from an empty collection.
                moPositions = New ProductionOrderPositions
            End If
            Positions = moPositions
        End Get
    End Property
    '--------------------------------------------
    '   Kommentar : Fertigungs Serialnr des Produktionsauftrags
    '--------------------------------------------
    Public ReadOnly Property PosSerials() As ProductionOrderPosSerials
        Get
            '------------------------------------------------------'
            ' PosSerials Property
            '------------------------------------------------------'
            If moPosSerials Is Nothing Then
                ' Created on first access. gbLoadAdditionals and mbAddVariantXml work with the
                ' rows this collection mirrors.
                moPosSerials = New ProductionOrderPosSerials
            End If
            PosSerials = moPosSerials
        End Get
    End Property
    '--------------------------------------------
    '   Kommentar : Fertigungscharges des Produktionsauftrags
    '--------------------------------------------
    Public ReadOnly Property PosCharges() As ProductionOrderPosCharges
        Get
            '------------------------------------------------------'
            ' PosCharges Property
            '------------------------------------------------------'
            If moPosCharges Is Nothing Then
                ' Created on first access. msGetVariantXml clears it and reloads it before reading
                ' the charges.
                moPosCharges = New ProductionOrderPosCharges
            End If
            PosCharges = moPosCharges
        End Get
    End Property
    '----------Serialize Member-------------------


    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, _
                                  ByVal sXmlProductionOrder As String) _
                                   As Boolean
        '-------------------------------------------------'
        ' Einlesen von Produktionsauftrag als XML
        '-------------------------------------------------'

        Dim oXmlDoc As XmlDocument
        Dim oXmlParentNode As xmlNode
        Dim oXmlNode As XmlNode
        Dim sPropertyName As String

        ' Clearing first drops the previous order's positions. Properties that do not appear in
        ' the XML keep whatever value the member bag already had.
        mbClear()

        oXmlDoc = New XmlDocument

        ' When parsing fails, the parser's reason is logged and the function returns its default
        ' value, False.
        If Not oXmlDoc.loadXML(sXmlProductionOrder) Then
            oClientInfo.LogSysEvent(vbCrLf + "ProductionOrder:gbInitFromXml " _
                      + oXmlDoc.parseError.reason + vbCrLf)
        Else
            oXmlParentNode = oXmlDoc.documentElement
            ' Each direct child of the root element becomes one property, named after the element
            ' and holding its text. For example,
            ' <tdProductionOrder><OrderNumber>A1</OrderNumber></tdProductionOrder> sets
            ' Prop("OrderNumber") to "A1" as a string.
            For Each oXmlNode In oXmlParentNode.childNodes

                sPropertyName = oXmlNode.nodeName
                oMember.Prop(sPropertyName) = oXmlNode.text

            Next

            ' msXMLLoadValues stays at the empty root set by mbClear, so a gbSave that follows
            ' compares against no previous values.
            gbInitFromXML = True

        End If

    End Function

    ''' <summary>
    ''' Loads without dissolving, so the positions are not expanded into their sub-components.
    ''' </summary>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean

        Return Me.gbLoad(oClientInfo, lProductionOrderID, False)

    End Function

    ''' <summary>
    ''' Returns True only after the header, the positions, the additionals and the snapshot have all
    ''' been loaded. If the before-event refuses, the header row is missing or a row fails to
    ''' initialise, the function returns the default False. Exceptions are logged and then thrown
    ''' again.
    ''' </summary>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, _
                           ByVal lProductionOrderID As Integer, _
                           ByRef bDissolve As Boolean) _
                            As Boolean
        '--------------------------------------------------------------
        '
        '   Beschreibung    : Lädt einen Produktionsauftrag
        '   Parameter       : eClientInfo : ClientInfo
        '                     lProductionOrderID : ID des Produktionsauftrags
        '                     bDissolve: Bei Rücksprüngen in Auflösemodus schalten
        '   Returnwerte     : Boolean, True, wenn Datensatz geladen wurde
        '
        '   Hinweise        : -
        '
        '===========================================================

        Dim oPos As ProductionOrderPos
        Dim oPPO As ProductionOrder

        Dim oRs As Recordset
        Dim sErrorDescription As String = ""

        Try
            ' Clears the positions and the snapshot from any earlier load, because the positions
            ' are appended below.
            mbClear()

            ' BeforeEvent aufrufen
            If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, _
                    "ProductionOrder", "Load", _
                    CStr(lProductionOrderID), Me, sErrorDescription) Then
                ' Fehler setzen
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                ' A refusal from the before-event is recorded in oClientInfo.oErrors and nothing
                ' is read from the database.
                Exit Function
            End If


            ' Ab hier steht fest, daß nicht ans Backend delegiert werden muss'
            ' Dataset mit Produktionsauftrag anlegen
            oRs = DataMethods.grsGetDBRecordset( _
                       oClientInfo, _
                       "*", _
                       "tdProductionOrders", _
                       "ProductionOrderID=" & lProductionOrderID, _
                       "", _
                       "", _
                       Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Wenn nicht gefunden, aussteigen
            If oRs.EOF Then Exit Function

            '---------------------------------------
            ' DynObject aus Recordset laden             
            '---------------------------------------
            If Not DynamicObjectTools.gbInit(oMember, oRs) Then
                ' If the header cannot be taken over from the recordset, the load stops. Any
                ' properties already copied stay in the member bag.
                Exit Function
            End If

            ' Dataset mit Produktionsauftrag Positionen anlegen              
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", _
            "tdProductionOrderPositions", _
            "ProductionOrderID=" & lProductionOrderID _
             & " AND (ParentID IS NULL OR ParentID=0)", "", "PosIndex", _
            Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Positionen einlesen
            Do While Not oRs.EOF


                ' The position query returns only top-level rows (ParentID NULL or 0), ordered by
                ' PosIndex. A row with a nonzero ReferenceProductionOrderID stands for a whole
                ' sub-order and is not read as a normal position.
                If oRs("ReferenceProductionOrderID").lValue <> 0 Then

                    ' The sub-order gets its own instance, so its positions, serials and snapshot
                    ' stay separate from this order.
                    oPPO = New ProductionOrder()
                    ' The sub-order is always loaded with bDissolve True, whatever value was
                    ' passed in. Each level of references therefore recurses one level deeper. The
                    ' result of this call is not used to decide whether loading continues.
                    oPPO.gbLoad(oClientInfo, oRs("ReferenceProductionOrderID").lValue, True)
                    ' The nested order is stored in the same Positions collection as normal
                    ' positions.
                    Positions.bAddProductionOrder(oPPO, -1)

                Else

                    ' Neue Position anlegen
                    oPos = New ProductionOrderPos()

                    ' Daten einlesen
                    If Not DynamicObjectTools.gbInit(oPos.oMember, oRs) Then
                        ' If one position fails to initialise, the whole load is abandoned with
                        ' False. Positions added before it stay in the collection.
                        Exit Function
                    End If

                    ' Komponente auflösen
                    If bDissolve Then
                        ' In dissolve mode each position also loads its own sub-structure through
                        ' gbLoadSub, using this order's ID and the position's
                        ' ProductionOrderPosID.
                        If Not oPos.gbLoadSub(oClientInfo, _
                                              lProductionOrderID, _
                                              oRs("ProductionOrderPosID").lValue) Then
                            ' A failed gbLoadSub ends the load with False.
                            Exit Function
                        End If
                    End If

                    ' Position dem Angebot zufügen
                    Positions.bAdd(oPos, -1)

                End If

                ' Nächste Position
                oRs.MoveNext()

            Loop
            ' Serials laden
            Me.gbLoadAdditionals(oClientInfo)
            ' The snapshot is taken after everything has been loaded. sXml() is called without
            ' positions, so only header properties go into the baseline for gbSave.
            msXMLLoadValues = sXml()

            ' Wir sind durch...
            gbLoad = True
        Catch ex As Exception
            ' Set before the rethrow for completeness. The caller receives the exception, not this
            ' value.
            gbLoad = False
            ' Logs the message under this method's name before passing the exception on to the
            ' caller.
            oClientInfo.LogSysEvent("Error in ProductionOrder.gbLoad: " & ex.Message)
            ' Rethrows, so exceptions from a recursive sub-order load pass up through every outer
            ' gbLoad.
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Loads the order-level (OrderPosID 0) serial-number rows and charge rows that are not yet
    ''' booked (Booked NULL or 0). Both are sorted by VariantID, and msGetVariantXml depends on that
    ''' order to group serials by variant. Rows are appended to PosSerials and PosCharges. Any
    ''' exception is logged and gives False.
    ''' </summary>
    Public Function gbLoadAdditionals(ByVal oClientInfo As ClientInfo) _
            As Boolean

        ' A new ProductionOrderPosSerial is created for each unbooked serial row found in
        ' tdProductionOrderPosSerialNumbers.
        Dim oPosSerial As ProductionOrderPosSerial
        ' A new ProductionOrderPosCharge is created for each unbooked charge row found in
        ' tdProductionOrderPosCharges.
        Dim oPosCharge As ProductionOrderPosCharge
        ' One recordset variable is used for both queries, one after the other. It is closed after
        ' each loop.
        Dim oRs As Recordset

        ' Both queries use Me.lProductionOrderID, so the header must already be loaded or saved.
        ' An order with ID 0 matches only rows whose OrderID is 0.
        Try
            ' VariantenFertigungsnr laden
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, _
                               "*", _
                               "tdProductionOrderPosSerialNumbers", _
                               "OrderID=" & Me.lProductionOrderID & " AND OrderPosID=0 AND (Booked IS NULL OR Booked=0)", _
                               "", _
                               "VariantID", _
                               Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Each row becomes a serial object whose member bag mirrors the row's columns,
            ' including VariantID and IdentGroup.
            Do While Not oRs.EOF
                oPosSerial = New ProductionOrderPosSerial
                If Not DynamicObjectTools.gbInit(oPosSerial.oMember, oRs) Then
                    ' If a row fails to initialise, the function returns the default False. Rows
                    ' added before it stay in PosSerials.
                    Exit Function
                End If
                ' Appended in VariantID order, which keeps the serials of each variant next to one
                ' another.
                PosSerials.bAdd(oPosSerial, -1)
                oRs.MoveNext()
            Loop
            ' Closed before the recordset variable is reused for the charges query.
            oRs.Close()

            ' Chargen laden
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, _
                               "*", _
                               "tdProductionOrderPosCharges", _
                               "OrderID=" & Me.lProductionOrderID & " AND OrderPosID=0 AND (Booked IS NULL OR Booked=0)", _
                               "", _
                               "VariantID", _
                               Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Each unbooked charge row becomes one entry in PosCharges, in VariantID order.
            Do While Not oRs.EOF
                oPosCharge = New ProductionOrderPosCharge
                If Not DynamicObjectTools.gbInit(oPosCharge.oMember, oRs) Then
                    ' If a charge row fails to initialise, the function returns False. The serials
                    ' already loaded stay in place.
                    Exit Function
                End If
                ' Appended to whatever PosCharges already holds. Callers that need a fresh list
                ' clear it first, as msGetVariantXml does.
                PosCharges.bAdd(oPosCharge, -1)
                ' Moves on to the next charge row until EOF.
                oRs.MoveNext()
            Loop
        Catch myex As Exception
            ' Logs under the name "gbLoadAdditionals ProductionOrderPos" and returns False. Rows
            ' loaded before the failure stay in the collections.
            oClientInfo.LogSysEvent("gbLoadAdditionals ProductionOrderPos :" & myex.Message)
            gbLoadAdditionals = False
            Exit Function
        End Try
        ' Reached only when both loops finished without an exception.
        gbLoadAdditionals = True
        oRs.Close()
    End Function

    ' Neues Objekt anlegen
    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        '==========================================================
        '
        ' Funktion:
        ' Neuer ProdAuftrag legen
        '
        '==========================================================

        ' Members einstellen

        'Speicherbereich leeren
        mbClear()

        ' Creation date and user are filled in here. gbSave overwrites CreationUser again when it
        ' inserts.
        oMember.Prop("CreationDate") = Date.Today
        oMember.Prop("CreationUser") = oClientInfo.oClientProperties.sCurrentUser
        ' ID 0 marks the object as new, so gbSave takes the INSERT branch.
        oMember.Prop("ProductionOrderID") = 0
        ' VariantID starts at 0.
        oMember.Prop("VariantID") = 0

        ' Empty baseline: nothing has been stored yet, so there are no earlier values to compare
        ' with.
        msXMLLoadValues = "<tdProductionOrder></tdProductionOrder>"

        ' Fertig
        gbNew = True

    End Function
    ''' <summary>
    ''' Only an order with a nonzero ID is passed to Functions.gbDeleteProductionOrder. A new,
    ''' unsaved order returns the default False. bWithSub is passed through unchanged.
    ''' </summary>
    Public Function gbDelete(ByVal oClientInfo As ClientInfo, ByVal bWithSub As Boolean) As Boolean
        '==========================================================
        '
        ' Funktion:
        ' Löschen eines Produktionsauftrags
        '
        '==========================================================

        If Me.lProductionOrderID <> 0 Then
            ' Any warnings from the delete are written into msDeleteWarning and can be read
            ' through sDeleteWarning.
            gbDelete = Functions.gbDeleteProductionOrder(oClientInfo, Me.lProductionOrderID, bWithSub, msDeleteWarning)
        End If


    End Function
    ''' <summary>
    ''' Full overload. Functions.glCreateProductionOrder creates the order in the database and
    ''' returns its new ID, or 0 on failure. All parameters except bDissolve and bLoadInObject are
    ''' passed straight through to it.
    ''' </summary>
    Public Function gbCreateProductionOrder(ByVal oClientInfo As ClientInfo, _
                                            ByVal lProductionProposalID As Integer, _
                                            ByVal lVariantID As Integer, _
                                            ByVal lComponentID As Integer, _
                                            ByVal cQuantity As Decimal, _
                                            ByVal lMainProductionOrderID As Integer, _
                                            ByVal lProposalProductionPosID As Integer, _
                                            ByVal bSetNoStates As Boolean, _
                                            ByVal lContinueAtParentPosID As Integer, _
                                            ByVal lContinueComponentID As Integer, _
                                            ByVal bDissolve As Boolean, _
                                            ByVal bLoadInObject As Boolean) As Boolean
        '--------------------------------------------------------------
        '
        '   Beschreibung    : Legt einen Produktionsauftrag an
        '   Parameter       : eClientInfo : ClientInfo
        '                   : lProductionProposalID: Fertigungsangebots-ID
        '                   : lComponentID : ComponentID des Produkts, 
        '                   :                auf welchem aufgesetzt wird
        '                   : cQuantity: Menge des Produkts, auf welchem aufgesetzt wird
        '                   : lMainProductionOrderID: ID des Produktionsauftrags
        '   Returnwerte     : Boolean, True, wenn Datensatz erzeugt wurde
        '
        '   Hinweise        : -
        '
        '===========================================================

        Dim lProductionOrderID As Integer

        ' The parameters are passed on in their declared order, starting with the proposal ID and
        ' the variant ID.
        lProductionOrderID = Functions.glCreateProductionOrder(oClientInfo, lProductionProposalID, lVariantID, _
                                                               lComponentID, cQuantity, lMainProductionOrderID, _
                                                               lProposalProductionPosID, bSetNoStates, _
                                                               lContinueAtParentPosID, lContinueComponentID)

        ' A returned ID of 0 counts as failure and gives False.
        If lProductionOrderID <> 0 Then
            If bLoadInObject Then
                ' Loads the new order into this instance, replacing what it held before. The
                ' result of the whole call is then the result of gbLoad.
                Return gbLoad(oClientInfo, lProductionOrderID, bDissolve)
            Else
                ' The order was created but not loaded, so this instance keeps its previous
                ' contents.
                Return True
            End If
        End If
        ' Reached only when no order was created.
        Return False

    End Function
    ''' <summary>
    ''' Short overload. It always passes 0 as the variant ID, and it loads the new order into this
    ''' instance unless bLoadInObject is False.
    ''' </summary>
    Public Function gbCreateProductionOrder(ByVal oClientInfo As ClientInfo, _
                                            ByVal lProductionProposalID As Integer, _
                                            Optional ByVal lComponentID As Integer = 0, _
                                            Optional ByVal cQuantity As Decimal = 0, _
                                            Optional ByVal lMainProductionOrderID As Integer = 0, _
                                            Optional ByVal lProposalProductionPosID As Integer = 0, _
                                            Optional ByVal bSetNoStates As Boolean = False, _
                                            Optional ByVal lContinueAtParentPosID As Integer = 0, _
                                            Optional ByVal lContinueComponentID As Integer = 0, _
                                            Optional ByVal bDissolve As Boolean = False, _
                                            Optional ByVal bLoadInObject As Boolean = True) As Boolean
        '--------------------------------------------------------------
        '
        '   Beschreibung    : Legt einen Produktionsauftrag an
        '   Parameter       : eClientInfo : ClientInfo
        '                   : lProductionProposalID: Fertigungsangebots-ID
        '                   : lComponentID : ComponentID des Produkts, 
        '                   :                auf welchem aufgesetzt wird
        '                   : cQuantity: Menge des Produkts, auf welchem aufgesetzt wird
        '                   : lMainProductionOrderID: ID des Produktionsauftrags
        '   Returnwerte     : Boolean, True, wenn Datensatz erzeugt wurde
        '
        '   Hinweise        : -
        '
        '===========================================================

        Dim lProductionOrderID As Integer

        ' The 0 in the third position is the variant ID argument of glCreateProductionOrder.
        lProductionOrderID = Functions.glCreateProductionOrder(oClientInfo, lProductionProposalID, _
                                                               0, lComponentID, cQuantity, lMainProductionOrderID, _
                                                               lProposalProductionPosID, bSetNoStates, _
                                                               lContinueAtParentPosID, lContinueComponentID)

        If lProductionOrderID <> 0 Then
            If bLoadInObject Then
                ' bDissolve is passed by name, so gbLoad decides whether the positions are
                ' expanded.
                Return gbLoad(oClientInfo, lProductionOrderID, bDissolve:=bDissolve)
            Else
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Replaces this order's unbooked order-level charge and serial rows with the ones described in
    ''' sXml. Each Variant element under Params/Configs can carry VariantID, Quantity and
    ''' IdentGroups. This is the same shape that msGetVariantXml produces. Nothing is changed when
    ''' the XML does not parse.
    ''' </summary>
    Public Function mbAddVariantXml(ByVal oClientInfo As ClientInfo, _
                            ByVal sXml As String) As Boolean
        '--------------------------------------------------------------
        '
        '   Beschreibung    : Variante mit entsprechenden Serial Nr. 
        '                     hinzufügen
        '   Parameter       : eClientInfo : ClientInfo
        '                     sXml: XML mit Daten
        '   Returnwerte     : Boolean, True, wenn Datensatz geladen wurde
        '
        '==========================================================

        Dim oXmlDoc As XmlDocument
        Dim oXmlNodeVariants As xmlNode
        Dim oXmlNode As XmlNode
        Dim oXmlNodeVarID As XmlNode
        Dim lVariantID As Integer
        Dim oPosCharge As ProductionOrderPosCharge
        Dim oPosSerial As ProductionOrderPosSerial
        Dim asData() As String
        Dim sSerial As String


        ' A new parser is used for each call, so nothing is carried over from earlier calls.
        oXmlDoc = New xmlDocument
        ' Only a parsed document leads to the delete and rewrite below.
        If oXmlDoc.loadXML(sXml) Then


            ' The old unbooked charges are deleted before any Variant element is read. Rows that
            ' are already booked are kept.
            Call glDBDelete(oClientInfo, "tdProductionOrderPosCharges", _
                                "OrderID=" & Me.lProductionOrderID & " AND OrderPosID=0 AND (Booked=0 OR Booked IS NULL)")
            ' The unbooked serial rows at OrderPosID 0 are deleted in the same way, so the XML
            ' fully replaces them.
            Call glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", _
                                "OrderID=" & Me.lProductionOrderID & " AND OrderPosID=0 AND (Booked=0 OR Booked IS NULL)")
            ' An XPath starting with // searches from the document root, whatever the context node
            ' is.
            oXmlNodeVariants = oXmlDoc.selectSingleNode("//Params")
            ' Because of the //, this finds the first Configs element anywhere in the document,
            ' not only under Params.
            oXmlNodeVariants = oXmlNodeVariants.selectSingleNode("//Configs")

            ' Again because of the //, this visits every Variant element in the whole document.
            For Each oXmlNode In oXmlNodeVariants.selectNodes("//Variant")

                ' Varianten ID
                oXmlNodeVarID = oXmlNode.selectSingleNode("VariantID")
                ' A variant ID of "0" creates no charge row. Any IdentGroups of that element are
                ' still saved, with VariantID 0.
                If oXmlNodeVarID.text <> "0" Then
                    ' Variantennr auslesen
                    lVariantID = CInt(oXmlNodeVarID.text)

                    ' The charge gets its defaults from gbNew before the variant and the quantity
                    ' are set.
                    oPosCharge = New ProductionOrderPosCharge
                    oPosCharge.gbNew(oClientInfo)
                    ' The variant ID from the XML, already converted with CInt, is stored on the
                    ' new charge row.
                    oPosCharge.oMember.Prop("VariantID") = lVariantID

                    ' Menge
                    oXmlNodeVarID = oXmlNode.selectSingleNode("Quantity")
                    If Not oXmlNodeVarID Is Nothing Then
                        ' Quantity and BaseQuantity both get the same value from gcCCur. For
                        ' example, <Quantity>4</Quantity> sets both to 4.
                        oPosCharge.oMember.Prop("Quantity") = gcCCur(oXmlNodeVarID.text)
                        ' BaseQuantity is filled from the same Quantity element text.
                        oPosCharge.oMember.Prop("BaseQuantity") = gcCCur(oXmlNodeVarID.text)
                    End If
                    ' SerialGroups
                    oPosCharge.gbSave(oClientInfo, Me.lProductionOrderID, 0)
                Else
                    ' Serial groups of this element are saved under variant 0.
                    lVariantID = 0
                End If

                ' Varianten ID
                oXmlNodeVarID = oXmlNode.selectSingleNode("IdentGroups")
                ' A Variant element without IdentGroups adds no serial rows.
                If Not oXmlNodeVarID Is Nothing Then
                    ' Gruppen aufbauen
                    asData = StringFunctions.Split(oXmlNodeVarID.text, ";")
                    For Each sSerial In asData

                        ' Empty pieces, such as the one after a trailing semicolon, are skipped.
                        If sSerial <> "" Then
                            oPosSerial = New ProductionOrderPosSerial
                            ' Each serial row gets the defaults from gbNew before its variant and
                            ' group are set.
                            oPosSerial.gbNew(oClientInfo)
                            ' lVariantID is the current element's variant, or 0 when that
                            ' element's VariantID was "0".
                            oPosSerial.oMember.Prop("VariantID") = lVariantID
                            ' Seriennummer Gruppe
                            oPosSerial.oMember.Prop("IdentGroup") = glCInt(sSerial)
                            ' Stored at OrderPosID 0, the same scope that gbLoadAdditionals reads.
                            oPosSerial.gbSave(oClientInfo, Me.lProductionOrderID, 0)
                        End If


                    Next
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Overload that returns the full Params document, not the Configs block only.
    ''' </summary>
    Public Function msGetVariantXml(ByVal oClientInfo As ClientInfo, _
                                   ByVal cQuantity As Decimal, _
                                   ByVal bOnlyVariant As Boolean, _
                                   ByVal lMovementID As Integer) As String

        Return Me.msGetVariantXml(oClientInfo, cQuantity, bOnlyVariant, lMovementID, False)
    End Function

    ''' <summary>
    ''' Builds the variant selection XML for this order's component. Product data and flags go into
    ''' &lt;Params&gt;, and the variants come from unbooked order-level charges and serials.
    ''' bOnlyConfig returns only the &lt;Configs&gt; block, or "" when the product has no variant
    ''' dimensions. bOnlyVariant returns only the concatenated &lt;Variant&gt; elements. If the
    ''' component is not found, the result is "".
    ''' </summary>
    Public Function msGetVariantXml(ByVal oClientInfo As ClientInfo, _
                                   ByVal cQuantity As Decimal, _
                                   ByVal bOnlyVariant As Boolean, _
                                   ByVal lMovementID As Integer, _
                                   ByVal bOnlyConfig As Boolean) As String
        '--------------------------------------------------------------
        '   Beschreibung    : XML für Variantenauswahl des Produktionsauftrags
        '                     zurückliefern.
        '   Parameter       : eClientInfo : ClientInfo
        '                   : cQuantity : Menge
        '                   : bOnlyVariant : Nur Varianten zurückliefern
        '                   : lMovementID : Bewegungsart
        '                   : bOnlyConfig : Nur Configs zurückliefern
        '   Hinweise        : -
        '
        '===========================================================

        Dim oRs As Recordset                    ' Recordset
        ' Collects the XML as it is built. Its content is replaced when bOnlyConfig is set.
        Dim sRet As String                      ' String zum rück liefern des XML
        ' Maps a variant ID, as a string key, to "<IdentGroups>…</IdentGroups>$!$variantID".
        Dim oCollVars As Collection
        ' True when the product has at least one dimension with IsSerialNumber=0.
        Dim bHasVariants As Boolean             ' Komponete hat Varianten
        ' True when the product has at least one dimension with IsSerialNumber=-1.
        Dim bHasSerialNumbers As Boolean        ' Komponente hat Seriennummernverwaltung.
        Dim sVarTexte As String                 ' SerialNumber Variant Texte die dazugehören
        Dim sVarDescs As String                 ' SerialNumber Variant Variable Liste welche Texte dazugehören
        Dim asTempVariant() As String           ' Temporäre Liste für SerialNumberVarianten
        Dim sTempVariant As String              ' Temporäre String für SerialNumberVarianten

        ' Deklarationen Serial Nummer
        Dim oSerial As ProductionOrderPosSerial
        ' Variant whose serial groups are currently being collected. -1 means no group is open.
        Dim lCurrVariant As Integer
        ' First a count of serial rows, then, when charges exist, the sum of their quantities. The
        ' final value becomes QuantitySelected.
        Dim [CDec] As Decimal
        Dim oPosCharge As ProductionOrderPosCharge
        Dim sVariantDesc As String

        ' Starting values, so bOnlyVariant returns "" when no Configs block is built.
        sRet = ""
        oCollVars = New Collection
        sTempVariant = ""
        sVarDescs = ""
        sVarTexte = ""

        Dim sUnit As String


        ' Beleg erzeugen
        ' Product holen
        oRs = DataMethods.grsGetDBRecordset(oClientInfo, _
                           "*", _
                           "tdComponents", _
                           "ComponentID=" & oMember.lProp("ComponentID", 0), _
                           "", _
                           "", _
                           Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' The component ID comes from the member bag, so a component ID of 0 or one that does not
        ' exist gives "".
        If oRs.EOF Then
            Return ""
        End If

        ' Einheiten herausfinden
        sUnit = oRs.Item("ComponentUnit").sValue

        ' Weitere Merkmale Abfragen Serien Nummer etc.
        Dim oTmpRs As Recordset
        ' Reads the product behind the component, with two counted subqueries. HasVariants counts
        ' dimensions whose type has IsSerialNumber=0, and HasSerialNumbers counts those with
        ' IsSerialNumber=-1.
        oTmpRs = DataMethods.grsGetDBRecordset(oClientInfo, _
           "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, " & _
           " HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " & _
           " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID  " & _
           " AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID  " & _
           " AND ProductID=" & oRs("ProductID").lValue & _
           "   AND IsSerialNumber=0), HasSerialNumbers = " & _
           "(Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " & _
           " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID  " & _
           " AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID  " & _
           " AND ProductID=" & oRs("ProductID").lValue & _
           "   AND IsSerialNumber=-1)", _
           "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID", _
           "ProductID=" & oRs("ProductID").lValue, _
           "", _
           "", _
           wfEnumDataSources.wfDataSourceData)

        ' Ist die sichstidentisch....
        bHasVariants = IIf(oTmpRs("HasVariants").lValue > 0, True, False)
        ' Any count above zero sets the flag.
        bHasSerialNumbers = IIf(oTmpRs("HasSerialNumbers").lValue > 0, True, False)

        ' Only the two counts were needed from this recordset.
        oTmpRs.Close()

        ' CInt(True) is -1 in VB, so the Boolean flags in the header appear as -1 or 0.
        sRet = "<Params>"
        ' ProduktID
        sRet = sRet & "<ProductID>" & oRs("ProductID").lValue & "</ProductID>"
        ' Produktnummer
        sRet = sRet & "<ProductNumber>" & gsXMLEncode(oRs("ComponentNumber").sValue) & "</ProductNumber>"
        ' Matchcode
        sRet = sRet & "<Matchcode>" & gsXMLEncode(oMember.sProp("DescriptionText", "")) & "</Matchcode>"

        ' Menge
        sRet = sRet & "<Quantity>" & cQuantity & "</Quantity>"
        ' Einheit
        sRet = sRet & "<Unit>" & gsXMLEncode(sUnit) & "</Unit>"
        ' UnitDecimal
        sRet = sRet & "<UnitDecimals>" & oMember.sProp("ComponentDecimals", "") & "</UnitDecimals>"
        ' Hat Produkt Varianten
        sRet = sRet & "<HasVariants>" & CInt(bHasVariants) & "</HasVariants>"
        ' Hat Produkt serialNumbers
        sRet = sRet & "<HasSerialNumbers>" & CInt(bHasSerialNumbers) & "</HasSerialNumbers>"
        ' Wird gerade ne Serialnummer generiert  (z.B.: Produktion)
        sRet = sRet & "<DisableSerialNumbers>0</DisableSerialNumbers>"

        ' Wird gerade eine Variant gezeigt wenn nur ein eintrag.
        ' Die Sichtbarkeit soll Serverseitig erfolgen. XML nicht mehr aufgezogen.
        sRet = sRet & "<ShowAllVariants>-1</ShowAllVariants>"

        ' ID der Positon
        sRet = sRet & "<PosID>0</PosID>"

        ' Bewegungsart des Vorgangs
        sRet = sRet & "<MovementTypeID>" & lMovementID & "</MovementTypeID>"

        ' Gezeigte Varianten Länge.
        sRet = sRet & "<ShowSingle>0</ShowSingle>"


        ' Hier Configs gleich wieder Retour geben wenn nur Configs gebraucht werden
        If bOnlyConfig Then
            ' Check ob es überhaupt Varianten - Config gibt.
            If Not bHasVariants Then
                ' With bOnlyConfig, a product without variant dimensions gives an empty string
                ' even when it has serial numbers.
                Return ""
            Else
                ' The header is dropped, so the result starts with <Configs>.
                sRet = ""
            End If
        End If

        ' A product with neither variants nor serial numbers gets no Configs block, only the
        ' closed header.
        If bHasSerialNumbers Or bHasVariants Then
            '------------------------------------------------------------------
            '           Configs auflisten.
            '------------------------------------------------------------------
            sRet = sRet & "<Configs>"
            ' Clears both collections and reloads them from the database, because
            ' gbLoadAdditionals only appends. Any unsaved serials or charges held in memory are
            ' replaced by the stored ones.
            PosSerials.bClear()
            PosCharges.bClear()

            ' Loads the rows again. Their VariantID order is what the grouping below depends on.
            Me.gbLoadAdditionals(oClientInfo)

            ' -1 means no variant group has been started yet.
            lCurrVariant = -1

            ' SerialNumberVarianten ermitteln.
            If PosSerials.lCount > 0 Then
                ' Builds one string per variant. For example, serials (V7,G1), (V7,G2), (V9,G4)
                ' give "7" → "<IdentGroups>1;2</IdentGroups>$!$7" and "9" →
                ' "<IdentGroups>4</IdentGroups>$!$9". Rows of the same variant must be next to
                ' each other; if a variant key repeated, the Collection would reject it.
                For Each oSerial In PosSerials
                    ' A change of variant closes the previous group and starts a new one.
                    If lCurrVariant <> oSerial.oMember.lProp("VariantID", 0) Then
                        If lCurrVariant <> -1 Then
                            ' Altes Ende anfügen.
                            sTempVariant = sTempVariant & "</IdentGroups>$!$" & lCurrVariant
                            ' Stored under the variant ID as a string, which is also the key used
                            ' when the charges are looked up later.
                            oCollVars.Add(sTempVariant, CStr(lCurrVariant), -1, -1)
                        End If
                        ' The variant of this serial row becomes the open group.
                        lCurrVariant = oSerial.oMember.lProp("VariantID", 0)
                        sTempVariant = "<IdentGroups>"
                    Else
                        ' Nur Semikolon anfügen.
                        sTempVariant = sTempVariant & ";"
                    End If
                    ' Appends this row's group number to the open IdentGroups list.
                    sTempVariant = sTempVariant & oSerial.oMember.sProp("IdentGroup", "")
                    ' Counts serial rows. If no charges follow, this count becomes
                    ' QuantitySelected.
                    [CDec] = [CDec] + 1
                Next

                ' Letzte Variant kommt als letztes dann
                If lCurrVariant <> -1 Then
                    ' Altes Ende anfügen.
                    sTempVariant = sTempVariant & "</IdentGroups>$!$" & lCurrVariant
                    ' The last open group is closed after the loop, because no later change of
                    ' variant closes it.
                    oCollVars.Add(sTempVariant, CStr(lCurrVariant), -1, -1)
                End If
            End If

            ' Reset before the Variant elements are collected.
            sVarTexte = ""

            ' When charges exist, each charge makes one Variant element with its own quantity.
            ' Serial groups are added only for variants that also have a charge.
            If PosCharges.lCount > 0 Then

                ' Nutzen der Charges
                [CDec] = 0
                ' One <Variant> element per charge, in the VariantID order they were loaded in.
                For Each oPosCharge In PosCharges

                    sVarTexte = sVarTexte & "<Variant>"
                    ' Variantennummer anfügen
                    sVarTexte = sVarTexte & "<VariantID>" & oPosCharge.oMember.lProp("VariantID", 0) & "</VariantID>"

                    ' Generics.Serial.Descriptions
                    ' Variantentext ermitteln.
                    sVarTexte = sVarTexte & "<VariantDesc>" _
                        & gsXMLEncode _
                        (DataMethods.gsGetDBValue(oClientInfo, _
                        "ChargeNumber", "tdDimensionCombinations dc INNER JOIN tdCharges c ON dc.DimensionValueID = c.ChargeID", _
                        "VariantID=" & oPosCharge.oMember.lProp("VariantID", 0), _
                        "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) _
                         & _
                        "</VariantDesc>"

                    ' Varianten des jeweiligen Texts ermitteln.
                    Try
                        ' The variant ID is read as a string so it matches the keys used when the
                        ' groups were added.
                        sVariantDesc = oPosCharge.oMember.sProp("VariantID", "")
                        ' A variant with no serial groups is not in the collection. The exception
                        ' this raises is caught below.
                        sTempVariant = CStr(oCollVars.Item(sVariantDesc))
                        ' Element 0 of the split is the IdentGroups fragment, and element 1 is the
                        ' variant ID.
                        asTempVariant = StringFunctions.Split(sTempVariant, "$!$")
                        ' Only the IdentGroups fragment is added here, because VariantID was
                        ' already written above.
                        sVarTexte = sVarTexte & asTempVariant(0)
                    Catch exCol As Exception
                        ' Nur Leeren Text anfügen, ansonsten fehlt die Liste.
                        sVarTexte = sVarTexte & "<IdentGroups></IdentGroups>"
                    End Try

                    ' Menge
                    sVarTexte = sVarTexte & "<Quantity>" & oPosCharge.oMember.cProp("Quantity", 0) & "</Quantity>"

                    ' Sums the charge quantities. For example, charges of 4 and 6 give 10.
                    [CDec] = [CDec] + oPosCharge.oMember.cProp("Quantity", 0)
                    ' Closes this charge's Variant element before moving to the next charge.
                    sVarTexte = sVarTexte & "</Variant>"
                Next
            Else

                ' Without charges, there is one Variant per serial group. Each one gets the full
                ' cQuantity and no VariantDesc.
                For Each sTempVariant In oCollVars

                    sVarTexte = sVarTexte & "<Variant>"
                    ' Splits the stored string into the IdentGroups fragment and the variant ID.
                    asTempVariant = StringFunctions.Split(sTempVariant, "$!$")
                    ' Variantennummer anfügen
                    sVarTexte = sVarTexte & "<VariantID>" & asTempVariant(1) & "</VariantID>"
                    ' Generics.Serial.Descriptions
                    sVarTexte = sVarTexte & asTempVariant(0)
                    ' Menge
                    sVarTexte = sVarTexte & "<Quantity>" & cQuantity & "</Quantity>"
                    ' Closes the Variant element built from this serial group.
                    sVarTexte = sVarTexte & "</Variant>"
                Next

            End If

            ' Adds all collected Variant elements to the Configs block.
            sRet = sRet & sVarTexte
            ' The AddQuantity and MainVariantID values are written as fixed -1.
            sRet = sRet & "<AddQuantity>-1</AddQuantity>"
            ' -1 when the computed total is nonzero and differs from the requested quantity. For
            ' example, cQuantity 10 with charges 4+6 gives 0, but charges 4+4 give -1. With no
            ' charges and no serials, the total is 0 and the result is 0.
            sRet = sRet & "<DividingExpected>" & CInt((cQuantity <> [CDec]) And ([CDec] <> 0)) & "</DividingExpected>"
            ' Always written as -1 in this method.
            sRet = sRet & "<MainVariantID>-1</MainVariantID>"
            ' Geschätzte Menge.
            sRet = sRet & "<QuantitySelected>" & [CDec] & "</QuantitySelected>"
            ' Closes the Configs block after the totals.
            sRet = sRet & "</Configs>"
            ' In config-only mode the result has no <Params> wrapper.
            If bOnlyConfig Then
                ' The returned string starts with <Configs> because the header was dropped above.
                Return sRet
            End If
        End If
        ' Closes the root element opened with the product header.
        sRet = sRet & "</Params>"

        ' Closes the component recordset. The config-only returns above leave before this line.
        oRs.Close()
        ' Returns only the Variant elements, which is "" when no Configs block was built.
        If bOnlyVariant Then
            ' The Configs and Params wrappers are not included in this result.
            Return sVarTexte
        Else
            ' Full Params document, including the Configs block when it was built.
            Return sRet
        End If

    End Function

    ''' <summary>
    ''' Builds the same Params/Configs shape for a scrap product. Product ID, number and flags come
    ''' from that product. Matchcode, unit and decimals come from this order's member bag. At most
    ''' one Variant is included: the main variant, with the whole scrap quantity. Returns "" when
    ''' the product is not found.
    ''' </summary>
    Public Function msGetScrapVariantXml(ByVal oClientInfo As ClientInfo, _
                                      ByVal cScrapQuantity As Decimal, _
                                      ByVal lScrapProductID As Integer, _
                                      ByVal lMainVariantID As Integer, _
                                      ByVal lMovementID As Integer) As String


        ' Holds the scrap product's row from tdProducts.
        Dim oRs As Recordset                    ' Recordset
        ' Collects the XML for the scrap product.
        Dim sRet As String                      ' String zum rück liefern des XML
        Dim bHasVariants As Boolean             ' Komponete hat Varianten
        Dim bHasSerialNumbers As Boolean        ' Komponente hat Seriennummernverwaltung.
        ' Set from the lookup below. It is not written into the XML.
        Dim bHasScrapCharge As Boolean          ' Ausschuß hat Chargennummern.

        ' The scrap product is read directly from tdProducts, not through tdComponents as in
        ' msGetVariantXml.
        oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", _
               "tdProducts", _
               "ProductID=" & lScrapProductID, "", "", _
               Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' An unknown scrap product ID gives an empty string.
        If oRs.EOF Then
            Return ""
        End If

        'Abfrage ob Hauptprodukt eine Charge hat.
        bHasScrapCharge = DataMethods.gbDBExists(oClientInfo, _
                                                "ProductID", _
                                                     "tdProductDimensions pd " & _
                                                        "INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID " & _
                                                        "INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", _
                                                     "ProductID=" & oRs.Fields("ProductID").lValue & " AND dt.IsCharge=-1", _
                                                     Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)


        '#Hinweis : Die Haupt Variante, von welcher der Artikel produziert wird.
        ' Weitere Merkmale Abfragen Serien Nummer etc.
        Dim oTmpRs As Recordset
        ' Same two counts of variant and serial-number dimensions as in msGetVariantXml, here for
        ' the scrap product.
        oTmpRs = DataMethods.grsGetDBRecordset(oClientInfo, _
           "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, " & _
           " HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " & _
           " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID  " & _
           " AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID  " & _
           " AND ProductID=" & oRs.Fields("ProductID").lValue & _
           "   AND IsSerialNumber=0), HasSerialNumbers = " & _
           "(Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " & _
           " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID  " & _
           " AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID  " & _
           " AND ProductID=" & oRs.Fields("ProductID").lValue & _
           "   AND IsSerialNumber=-1)", _
           "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID", _
           "ProductID=" & oRs.Fields("ProductID").lValue, _
           "", "", wfEnumDataSources.wfDataSourceData)

            ' Ist die sichstidentisch....
        bHasVariants = IIf(oTmpRs("HasVariants").lValue > 0, True, False)
        ' Any positive count sets the flag.
        bHasSerialNumbers = IIf(oTmpRs("HasSerialNumbers").lValue > 0, True, False)

        ' Only the two counts were needed from this recordset.
        oTmpRs.Close()

        ' The header follows msGetVariantXml, except that ShowAllVariants is 0 and ShowSingle is
        ' -1.
        sRet = "<Params>"
        ' ProduktID
        sRet = sRet & "<ProductID>" & oRs("ProductID").lValue & "</ProductID>"
        ' Produktnummer
        sRet = sRet & "<ProductNumber>" & gsXMLEncode(oRs("ProductNumber").sValue) & "</ProductNumber>"
        ' Matchcode
        sRet = sRet & "<Matchcode>" & gsXMLEncode(oMember.sProp("Matchcode", "")) & "</Matchcode>"

        ' Menge
        sRet = sRet & "<Quantity>" & cScrapQuantity & "</Quantity>"
        ' Einheit
        sRet = sRet & "<Unit>" & gsXMLEncode(oMember.sProp("BaseUnit", "")) & "</Unit>"
        ' UnitDecimal
        sRet = sRet & "<UnitDecimals>" & oMember.sProp("BaseDecimals", "") & "</UnitDecimals>"
        ' Hat Produkt Varianten
        sRet = sRet & "<HasVariants>" & CInt(bHasVariants) & "</HasVariants>"
        ' Hat Produkt serialNumbers
        sRet = sRet & "<HasSerialNumbers>" & CInt(bHasSerialNumbers) & "</HasSerialNumbers>"
        ' Wird gerade ne Serialnummer generiert  (z.B.: Produktion)
        sRet = sRet & "<DisableSerialNumbers>0</DisableSerialNumbers>"

        ' Wird gerade eine Variant gezeigt wenn nur ein eintrag.
        ' Die Sichtbarkeit soll Serverseitig erfolgen. XML nicht mehr aufgezogen.
        sRet = sRet & "<ShowAllVariants>0</ShowAllVariants>"

        ' ID der Positon
        sRet = sRet & "<PosID>0</PosID>"

        ' Bewegungsart des Vorgangs
        sRet = sRet & "<MovementTypeID>" & lMovementID & "</MovementTypeID>"

        ' Gezeigte Varianten Länge.
        sRet = sRet & "<ShowSingle>-1</ShowSingle>"

        '------------------------------------------------------------------
        '           Configs auflisten.
        '------------------------------------------------------------------
        sRet = sRet & "<Configs>"

        ' Without a main variant the Configs block stays empty, apart from the totals.
        If lMainVariantID <> 0 Then
            ' The single Variant element built for the main variant.
            sRet = sRet & "<Variant>"
            '#Hinweis : Die Hauptvarian deren Bedingungen erfüllt werden müssen um das Hauptprodukt
            '          zu produzieren.
            sRet = sRet & "<VariantID>" & lMainVariantID & "</VariantID>"
            ' Generics.Serial.Descriptions
            ' Variantentext ermitteln.
            sRet = sRet & "<VariantDesc>" _
                & gsGetDBValue(oClientInfo, _
                "VariantDesc", "tdProductVariants", _
                "VariantID=" & lMainVariantID, _
                "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) _
                & _
                "</VariantDesc>"

            ' Menge
            sRet = sRet & "<Quantity>" & cScrapQuantity & "</Quantity>"
            ' No serial groups are listed for scrap.
            sRet = sRet & "<IdentGroups></IdentGroups>"
            ' Closes the main variant's element.
            sRet = sRet & "</Variant>"
        End If

        ' Always -1 for scrap.
        sRet = sRet & "<AddQuantity>-1</AddQuantity>"
        ' Id die Varianten bei der Mengen Anpassung dividiert werden müssten.
        ' Ausschläge haben ein fixes Verhältnis (1:1), müssen immer aktualisiert werden.
        sRet = sRet & "<DividingExpected>0</DividingExpected>"
        ' Written as 0 here, while the Variant element above carries the real lMainVariantID.
        sRet = sRet & "<MainVariantID>0</MainVariantID>"
        ' Geschätzte Menge.
        sRet = sRet & "<QuantitySelected>" & cScrapQuantity & "</QuantitySelected>"
        ' QuantitySelected equals the scrap quantity, so with a 1:1 ratio DividingExpected stays
        ' 0.
        sRet = sRet & "</Configs>"

        ' Closes the root element.
        sRet = sRet & "</Params>"

        ' Closes the tdProducts recordset before returning.
        oRs.Close()

        ' There is no bOnlyConfig or bOnlyVariant mode here; the whole document is always
        ' returned.
        Return sRet

    End Function


    ''' <summary>
    ''' Stores the order. After the before-event, it INSERTs when lProductionOrderID is 0 and
    ''' otherwise UPDATEs only the fields that differ from msXMLLoadValues. With bWithPositions
    ''' False, it returns True right after a successful write. Failures are logged, added to
    ''' oClientInfo.oErrors and return False, and exceptions are caught in the same way.
    ''' </summary>
    Public Function gbSave(ByVal oClientInfo As ClientInfo, Optional ByVal bWithPositions As Boolean = False) As Boolean
        '==========================================================
        '
        ' Funktion:
        ' Speichern eines Produktionsauftrags.
        '
        '==========================================================

        Dim lNewID As Integer
        ' Loop variable for the Positions collection, which can hold positions and nested orders.
        Dim oObj As Object
        Dim sSql As String = ""
        Dim sTablePath As String = ""
        Dim sFields As String = ""
        Dim sValues As String = ""
        Dim sError As String = ""
        Dim sNumber As String = ""
        Dim sUnit As String = ""
        Dim sErrorDescription As String = ""
        ' Result of each step. The branches below check it before going on.
        Dim bOK As Boolean

        Try
            ' BeforeEven aufrufen
            If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "Save", _
                                        CStr(bWithPositions), Me, sErrorDescription) Then
                ' Fehler setzen
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                ' A refusal from the before-event stops the save before anything is written.
                Return False
            End If


            ' Tabellendefinition des Vorgangs holen
            sTablePath = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderMain.xml"

            ' A new order has ID 0, as set by gbNew.
            If lProductionOrderID = 0 Then


                ' Neue ID holen
                sNumber = gsFormatBaseNumberNew(oClientInfo, "*", "ProductionOrders")
                ' The order number is taken from the "ProductionOrders" number range only when
                ' inserting, so updates keep their number.
                oMember.Prop("OrderNumber") = sNumber


                ' Datum setzen
                If oMember.dtProp("CreationDate", DateTime.MinValue) = Date.MinValue Then
                    ' An unset CreationDate (MinValue) takes the client's booking date. Orders
                    ' made through gbNew already have today's date.
                    oMember.Prop("CreationDate") = oClientInfo.oClientProperties.dtBookingDate
                End If

                ' Einheit der Hauptkomponente ermitteln.
                sUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", _
                                                   "tdComponents", "ComponentID=" & _
                                                   oMember.lProp("ComponentID", 0), "", _
                                                   Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

                ' The base unit is copied from the main component's BaseUnit column.
                oMember.Prop("BaseUnit") = sUnit

                ' Divisionsnr nachtragen
                oMember.Prop("DivisionNr") = oClientInfo.oClientProperties.lDivisionNr


                ' Benutzer eintragen
                oMember.Prop("CreationUser") = oClientInfo.oClientProperties.sCurrentUser

                ' Datenbankoperation durchführen und Felder holen
                bOK = TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sTablePath, sFields, sValues, sError, False, -1)

                ' Only if the field and value lists could be built is a new ID reserved and the
                ' INSERT run.
                If bOK Then

                    ' Neue ID holen
                    lNewID = glGetNextRecordID(oClientInfo, "tdProductionOrders")
                    ' The new ID is added in front of the generated columns. For example, lNewID
                    ' 42 gives "INSERT INTO tdProductionOrders(ProductionOrderID,<fields>)
                    ' VALUES(42,<values>)".
                    sSql = "INSERT INTO tdProductionOrders(ProductionOrderID," & sFields & ") VALUES(" _
                                & lNewID & "," & sValues & ")"

                    ' Artikel speichern
                    bOK = glDBExecute(oClientInfo, sSql) > 0

                    If bOK Then
                        ' The ID is set only after the INSERT succeeds, so after a failure the
                        ' object still counts as new.
                        oMember.Prop("ProductionOrderID") = lNewID
                        If Not bWithPositions Then
                            ' Without positions the save ends here with True.
                            Return True   ' Wenn keine Positionen dazukommen gleich aussteigen'
                            ' ...ansonsten Positionen sichern
                        End If
                    Else
                        ' The failing SQL is logged and added to oClientInfo.oErrors.
                        oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftrags:SQL:" & sSql)
                        ' The full SQL text is part of the error message.
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftrags:SQL:" & sSql, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else
                    ' The fields, values and errors from building the expression are logged.
                    oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftrags:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sError & ")")
                    ' The user-facing error shows only sError.
                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftrags:" & sError, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                End If


            Else
                ' Compares the snapshot with the current header XML. sValues receives only the
                ' changed assignments.
                bOK = TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml, sTablePath, sValues, sError, False, -1)
                ' On success, sValues is either empty or holds the changed assignments.
                If bOK Then
                    ' An empty sValues means nothing changed. No UPDATE is run and this counts as
                    ' success.
                    If sValues <> "" Then
                        ' Belegdaten updaten
                        If glDBUpdate(oClientInfo, "tdProductionOrders", sValues, "ProductionOrderID=" & lProductionOrderID) > 0 Then
                            ' The row was updated; without positions the save ends with True.
                            If Not bWithPositions Then
                                ' Returns before the snapshot is refreshed below.
                                Return True ' Wenn keine Positionen dazukommen gleich aussteigen
                            End If
                        Else
                            ' An UPDATE that affected no rows is treated as an error.
                            oClientInfo.LogSysEvent( _
                                           "Fehler beim Speichern des Produktionsauftrags:Values:" & sValues)
                            ' The changed values are shown in the error message.
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftrags:Values:" & sValues, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                        End If
                    Else
                        ' Nothing changed; without positions this still counts as a successful
                        ' save.
                        If Not bWithPositions Then
                            ' Returns True without running any SQL.
                            Return True  ' Wenn keine Positionen dazukommen gleich aussteigen
                        End If
                    End If
                Else
                    ' Failure to build the update expression is logged and added to
                    ' oClientInfo.oErrors.
                    oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftrags:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sError & ")")
                    ' Only the error text is shown in the user-facing error.
                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftrags:" & sError, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                End If
            End If

            ' Nun alle Positionen sichern
            If bWithPositions Then
                ' Nested ProductionOrder entries are not saved by this loop. Only
                ' ProductionOrderPos entries are written, under this order's ID.
                For Each oObj In Positions
                    ' Matches the exact runtime type name "ProductionOrder".
                    If oObj.GetType.Name = "ProductionOrder" Then
                    Else
                        ' The position's Boolean result is assigned back into the loop variable.
                        oObj = CType(oObj, ProductionOrderPos).gbSave(oClientInfo, lProductionOrderID, -1, True, True)
                    End If
                Next
            End If

            ' Update des Load-Strings
            msXMLLoadValues = sXml()

            ' AfterEvent aufrufen
            If Not SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductionOrder", "Save", _
                                                     CStr(bWithPositions), Me, sErrorDescription) Then
                ' Fehler setzen
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                ' A refusal from the after-event comes after the data has been written, but the
                ' method still returns False.
                Return False
            End If


        Catch myEx As Exception
            ' Any exception during the save ends up here.
            oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftrags:" & myEx.Message)
            ' The exception message is added to oClientInfo.oErrors, and the method returns the
            ' default False.
            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftrags:" & myEx.Message, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try

    End Function


    ''' <summary>
    ''' Writes each member property as a child element of &lt;tdProductionOrder&gt;, one per line,
    ''' with the value XML-encoded. gbInitFromXML reads this same shape. With bWithPositions, the
    ''' XML of each position or nested order follows the header properties.
    ''' </summary>
    Public Function sXml(Optional ByVal bWithPositions As Boolean = False) As String

        '--------------------------------------------------------------
        '
        '   Beschreibung    : Erzeugen eines Vorgangs als XML-String
        '
        '   Parameter       : bWithPositions   : Gleich mit Positionen
        '
        '   Returnwerte     : String, XML
        '
        '===========================================================

        Dim oProp As DynamicObjectProperty
        ' FastString collects the pieces, which are then returned through sString.
        Dim sRet As New FastString
        ' Typed as Object because Positions can hold both ProductionOrderPos and ProductionOrder
        ' entries.
        Dim oPos As Object

        ' Prolog
        sRet.bAppend("<tdProductionOrder>" & vbCrLf)

        ' Eigenschaften als Nodes einsetzen
        For Each oProp In oMember
            ' A property named OrderNumber with value A&B becomes
            ' <OrderNumber>A&amp;B</OrderNumber>.
            sRet.bAppend("<" & oProp.sName & ">" & _
                          gsXMLEncode(CStr(oProp.vntValue)) & _
                          "</" & oProp.sName & ">" & vbCrLf)
        Next

        ' Without this flag, only the header properties are written, as in the snapshot stored in
        ' msXMLLoadValues.
        If bWithPositions Then

            ' Positionen aufbauen'
            For Each oPos In Positions
                ' The choice between the two element types depends on the exact type name.
                If oPos.GetType.Name = "ProductionOrder" Then
                    ' A nested order is written by calling its sXml with the default False, so its
                    ' own positions are left out.
                    sRet.bAppend(CType(oPos, ProductionOrder).sXml)
                Else
                    ' A normal position adds its own XML inside this order's root element.
                    sRet.bAppend(CType(oPos, ProductionOrderPos).sXml)
                End If
            Next
        End If

        ' Epilog
        sRet.bAppend("</tdProductionOrder>" & vbCrLf)

        ' Returns the finished XML string.
        Return sRet.sString

    End Function


    ''' <summary>
    ''' Resets only the position list and the load snapshot. It always returns True.
    ''' </summary>
    Private Function mbClear() As Boolean
        '-----------------------------------------------------
        '
        ' Beschreibung   : alles leeren (bis auf 
        '                  Divisionsnummer)
        '
        ' Returnwerte    : Boolean
        '
        '=====================================================

        mbClear = True

        ' Positionen leeren
        moPositions = Nothing

        ' The empty root element is the same baseline that gbNew uses, so a later update is
        ' compared against no earlier values.
        msXMLLoadValues = "<tdProductionOrder></tdProductionOrder>"

    End Function

End Class
