' Keeps one production order position as a property bag that mirrors a row of
' tdProductionOrderPositions, with child collections for sub-positions, times, costs, serial
' numbers, charges and print states that are created on first use. It is filled from XML through
' gbInitFromXML or from the database through gbLoad. gbLoad calls gbLoadSub, which recurses down
' the ParentID tree and ends in gbLoadAdditionals. sXml turns the object back into XML, and gbSave
' inserts the row when ProductionOrderPosID is zero and updates it otherwise. msXMLLoadValues
' holds the XML taken after the last load or save, and the update path compares it with the
' current XML, so it must be refreshed after each of them. msGetVariantXml builds a Params
' document for variant selection from the stored unbooked serials and charges, and mbAddVariantXml
' reads such a document back and rewrites those rows.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.Sys.Main

Public Class ProductionOrderPos
    ''' <summary>
    ''' Backing store for oMember, created on first access. mbClear empties it in place rather than
    ''' replacing it.
    ''' </summary>
    Private moDynamic As DynamicObject

    ''' <summary>
    ''' Entries are either ProductionOrderPos or ProductionOrder objects; sXml and gbSave tell them
    ''' apart by runtime type name.
    ''' </summary>
    Private moPositions As ProductionOrderPositions

    Private moPosTimes As ProductionOrderPositionTimes
    Private moPosCosts As ProductionOrderPositionCosts
    Private moPosSerials As ProductionOrderPosSerials
    Private moPosCharges As ProductionOrderPosCharges
    Private moPosPrintStates As ProductionOrderPrintStates

    ''' <summary>
    ''' XML of the members as last loaded or saved. gbSave's update path passes it as the old values
    ''' to gbBuildUpdateExpression next to the current sXml(False), so it must be taken after each
    ''' load and save.
    ''' </summary>
    Public msXMLLoadValues As String

#Region "Create from tdProductionOrderPositions"
    ''' <summary>
    ''' Every column value of the position lives in this bag by column name; the typed properties
    ''' below read from it.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moDynamic Is Nothing Then moDynamic = New Sys.Tools.DynamicObject
            Return moDynamic
        End Get
    End Property

    ''' <summary>
    ''' Only ComponentPosTypeID is set. ProductionOrderPosID stays unset, so a following gbSave
    ''' takes the insert path.
    ''' </summary>
    Public Function gbNew(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lPosType As Integer) As Boolean
        mbClear()
        oMember.Prop("ComponentPosTypeID") = lPosType

        gbNew = True
        msXMLLoadValues = "<tdProductionOrderPositions></tdProductionOrderPositions>"
    End Function

    ''' <summary>
    ''' Expects a root element whose direct children each become one property, named after the
    ''' element and holding its text as a string. When the XML does not parse, the reason is logged
    ''' and the function returns False with the members already cleared.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sXmlProductionOrderPos As String, _
                                  Optional ByVal bWithSub As Boolean = False) As Boolean

        Dim oNode As Sys.Xml.XmlNode
        Dim oNodes As Sys.Xml.XmlNode
        Dim oNodeList As Sys.Xml.XmlNodeList
        Dim oXmlDoc As New Sys.Xml.XmlDocument
        Dim sName As String

        mbClear()

        If Not oXmlDoc.loadXML(sXmlProductionOrderPos) Then

            oClientInfo.LogSysEvent(Sys.Tools.StringFunctions.vbCrLf() & _
                                 "ProductionOrder:gbInitFromXml " & oXmlDoc.parseError.reason & Sys.Tools.StringFunctions.vbCrLf())

        Else
            oNodes = oXmlDoc.documentElement
            For Each oNode In oNodes.childNodes
                sName = oNode.nodeName
                oMember.Prop(sName) = oNode.text
            Next
            ' The IDs come from the ProductionOrderID and ProductionOrderPosID elements just
            ' parsed, so the XML must contain both for gbLoadSub to find the child rows of this
            ' position.
            If bWithSub Then
                gbLoadSub(oClientInfo, lProductionOrderID, lProductionOrderPosID)
            End If
            gbInitFromXML = True
        End If

    End Function

    ''' <summary>
    ''' Writes one element per member with XML-encoded values, then nested positions when requested,
    ''' then all times and costs. The form without positions is what gbSave hands to the
    ''' table-definition builders and what msXMLLoadValues stores.
    ''' </summary>
    Public Function sXml(Optional ByVal bWithPositions As Boolean = False) As String
        ' This local shadows the oMember property, which is why the loop reaches the property
        ' through Me.
        Dim oMember As Sys.Tools.DynamicObjectProperty
        Dim oPos As Object
        Dim oPosCost As ProductionOrderPositionCost
        Dim oPosTime As ProductionOrderPositionTime

        Dim oFast As New Sys.Tools.FastString

        oFast.bAppend("<tdProductionOrderPositions>" & Sys.Tools.StringFunctions.vbCrLf())
        For Each oMember In Me.oMember
            oFast.bAppend("<" & oMember.sName & ">" & Sys.Xml.XmlFunctions.gsXMLEncode(oMember.vntValue) & "</" & oMember.sName & ">" & Sys.Tools.StringFunctions.vbCrLf())
        Next
        If bWithPositions Then
            For Each oPos In Positions
                ' ProductionOrder entries are added by gbLoadSub for positions that reference
                ' another order. Any other type is cast to ProductionOrderPos.
                If oPos.GetType.Name = "ProductionOrder" Then
                    oFast.bAppend(CType(oPos, ProductionOrder).sXml(bWithPositions))
                Else
                    oFast.bAppend(CType(oPos, ProductionOrderPos).sXml(bWithPositions))
                End If
            Next
        End If
        ' Times and costs are written whether or not bWithPositions is set.
        For Each oPosTime In PosTimes
            oFast.bAppend(oPosTime.sXml())
        Next
        For Each oPosCost In PosCosts
            oFast.bAppend(oPosCost.sXml())
        Next

        oFast.bAppend("</tdProductionOrderPositions>" & Sys.Tools.StringFunctions.vbCrLf())
        Return oFast.sString
    End Function

    ''' <summary>
    ''' Reads the row matching both IDs. When no row matches, the members keep their earlier values,
    ''' because mbClear is not called here.
    ''' </summary>
    Public Function gbLoad(ByVal oClientInfo As Sys.Data.ClientInfo, _
                           ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, _
                           Optional ByVal bWithSub As Boolean = False) As Boolean
        Dim rs As Sys.Data.Recordset

        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
                                                    "ProductionOrderPosID=" & lProductionOrderPosID & " AND ProductionOrderID=" & lProductionOrderID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not rs.EOF Then
            ' A failed init jumps straight to the exit label, past the sub-load and the recordset
            ' close.
            If Not Sys.Data.DynamicObjectTools.gbInit(Me.oMember, rs) Then
                GoTo MyEXITFUNCTION
            End If
        End If
        If bWithSub Then
            ' Passes the IDs read from the row, which match the parameters when a row was found.
            gbLoadSub(oClientInfo, Me.lProductionOrderID, Me.lProductionOrderPosID)
        End If


        rs.Close()

MyEXITFUNCTION:
    End Function

    ''' <summary>
    ''' Loads the positions whose ParentID equals lParentID, in PosIndex order. Each child recurses
    ''' with its own ProductionOrderPosID as the new parent, so the whole subtree is built
    ''' depth-first. Times and costs keyed to lParentID follow, then the additionals. Returns True
    ''' only when every step succeeded; on an init failure the collections built so far remain.
    ''' </summary>
    Public Function gbLoadSub(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer, ByVal lParentID As Integer) As Boolean
        Dim rs As Sys.Data.Recordset
        Dim oPos As ProductionOrderPos
        Dim oPosProductionOrder As ProductionOrder
        Dim oPosCost As ProductionOrderPositionCost
        Dim oPosTime As ProductionOrderPositionTime

        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
                                                    "ParentID=" & lParentID & " AND ProductionOrderID=" & lProductionOrderID, "", "PosIndex", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            ' A non-zero ReferenceProductionOrderID marks a position that stands for another
            ' production order. That order is loaded with its positions and put both into the
            ' child's Positions and into this object's Positions. The child ProductionOrderPos
            ' itself is not added at this level.
            If rs.Fields("ReferenceProductionOrderID").lValue <> 0 Then
                oPos = New ProductionOrderPos
                If Not Sys.Data.DynamicObjectTools.gbInit(oPos.oMember, rs) Then
                    GoTo MyEXITFUNCTION
                End If
                If Not oPos.gbLoadSub(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue) Then
                    GoTo MyEXITFUNCTION
                End If

                oPosProductionOrder = New ProductionOrder

                ' The result of loading the referenced order is not checked.
                oPosProductionOrder.gbLoad(oClientInfo, rs.Fields("ReferenceProductionOrderID").lValue, True)
                oPos.Positions.bAddProductionOrder(oPosProductionOrder)
                Positions.bAddProductionOrder(oPosProductionOrder)
            Else
                oPos = New ProductionOrderPos
                If Not Sys.Data.DynamicObjectTools.gbInit(oPos.oMember, rs) Then
                    GoTo MyEXITFUNCTION
                End If
                If Not oPos.gbLoadSub(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue) Then
                    GoTo MyEXITFUNCTION
                End If
                Positions.bAdd(oPos)
            End If
            rs.MoveNext()
        Loop
        rs.Close()

        'Read Times
        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionTimes", _
                                                    "ProductionOrderPosID=" & lParentID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' Times are matched only by ProductionOrderPosID = lParentID. In every call made in this
        ' class, that is the ID of this object's own position.
        Do While Not rs.EOF
            oPosTime = New ProductionOrderPositionTime
            If Not Sys.Data.DynamicObjectTools.gbInit(oPosTime.oMember, rs) Then
                GoTo MyEXITFUNCTION
            End If
            PosTimes.bAdd(oPosTime)
            rs.MoveNext()
        Loop
        rs.Close()

        'Read Costs
        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionCosts", _
                                                    "ProductionOrderPosID=" & lParentID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            oPosCost = New ProductionOrderPositionCost
            If Not Sys.Data.DynamicObjectTools.gbInit(oPosCost.oMember, rs) Then
                GoTo MyEXITFUNCTION
            End If
            PosCosts.bAdd(oPosCost)
            rs.MoveNext()
        Loop
        rs.Close()

        ' gbLoadAdditionals selects rows by Me.lProductionOrderPosID, and its result is not
        ' checked.
        gbLoadAdditionals(oClientInfo)

        gbLoadSub = True

        ' The baseline for later update diffs is taken only after a fully successful load. It
        ' includes the time and cost elements that sXml appends.
        msXMLLoadValues = sXml()
MyEXITFUNCTION:
    End Function

    ''' <summary>
    ''' Loads only unbooked serial numbers and charges (Booked NULL or 0), ordered by VariantID,
    ''' plus all print states. Rows are appended to the existing collections, so callers needing a
    ''' fresh view clear them first, as msGetVariantXml does. An exception is logged and gives
    ''' False.
    ''' </summary>
    Public Function gbLoadAdditionals(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean
        'ProductionOrder-VariantConfigs
        Dim rs As Sys.Data.Recordset
        Dim oPosSerial As ProductionOrderPosSerial
        Dim oPosCharge As ProductionOrderPosCharge
        Dim oPrintState As ProductionOrderPrintState

        Try
            ' The VariantID ordering is what lets msGetVariantXml group consecutive serials into
            ' one IdentGroups list per variant.
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPosSerialNumbers", _
                                                        "OrderPosID=" & lProductionOrderPosID & " AND (Booked IS NULL OR Booked=0)", "", "VariantID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            Do While Not rs.EOF
                oPosSerial = New ProductionOrderPosSerial
                If Not Sys.Data.DynamicObjectTools.gbInit(oPosSerial.oMember, rs) Then
                    GoTo MyEXITFUNCTION
                End If
                PosSerials.bAdd(oPosSerial)
                rs.MoveNext()
            Loop
            rs.Close()

            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPosCharges", _
                                                        "OrderPosID=" & lProductionOrderPosID & " AND (Booked IS NULL OR Booked=0)", "", "VariantID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            Do While Not rs.EOF
                oPosCharge = New ProductionOrderPosCharge
                If Not Sys.Data.DynamicObjectTools.gbInit(oPosCharge.oMember, rs) Then
                    GoTo MyEXITFUNCTION
                End If
                PosCharges.bAdd(oPosCharge)
                rs.MoveNext()
            Loop
            ' Print states are not filtered by booking state.
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPrintStates", _
                                                        "ProductionOrderPosID=" & lProductionOrderPosID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            Do While Not rs.EOF
                oPrintState = New ProductionOrderPrintState
                If Not Sys.Data.DynamicObjectTools.gbInit(oPrintState.oMember, rs) Then
                    GoTo MyEXITFUNCTION
                End If
                PosPrintStates.bAdd(oPrintState)
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            oClientInfo.LogSysEvent("gbLoadAdditionals ProductionOrderPos :" & ex.Message)
            gbLoadAdditionals = False
            GoTo MyEXITFUNCTION
        End Try

        ' True is reached only after all three loops have finished without an exception.
        gbLoadAdditionals = True
        rs.Close()

MyEXITFUNCTION:
    End Function

    ''' <summary>
    ''' Deletion is delegated to Functions.gbDeleteProductionOrderPos. A position that was never
    ''' stored has ID 0, so nothing is called and False is returned.
    ''' </summary>
    Public Function gbDelete(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lDeleteType As Manufacturing.Components.PublicEnums.wfEnumComponentDeleteTypes) As Boolean
        ' A non-zero Integer converts to True here, so 0 skips the delete.
        If lProductionOrderPosID Then
            gbDelete = Functions.gbDeleteProductionOrderPos(oClientInfo, lProductionOrderID, lProductionOrderPosID, lDeleteType)
        End If
    End Function

    ''' <summary>
    ''' gbSave treats a value of 0 from lProductionOrderPosID as not yet stored.
    ''' </summary>
    Public ReadOnly Property lProductionOrderID() As Integer
        Get
            Return oMember.lProp("ProductionOrderID")
        End Get
    End Property

    Public ReadOnly Property lProductionOrderPosID() As Integer
        Get
            Return oMember.lProp("ProductionOrderPosID")
        End Get
    End Property

    ''' <summary>
    ''' Created on first access, like the other collection properties below, so these properties
    ''' never return Nothing.
    ''' </summary>
    Public ReadOnly Property Positions() As ProductionOrderPositions
        Get
            If moPositions Is Nothing Then
                moPositions = New ProductionOrderPositions
            End If
            Return moPositions
        End Get
    End Property

    Public ReadOnly Property PosTimes() As ProductionOrderPositionTimes
        Get
            If moPosTimes Is Nothing Then
                moPosTimes = New ProductionOrderPositionTimes
            End If
            Return moPosTimes
        End Get
    End Property

    Public ReadOnly Property PosCosts() As ProductionOrderPositionCosts
        Get
            If moPosCosts Is Nothing Then
                moPosCosts = New ProductionOrderPositionCosts
            End If
            Return moPosCosts
        End Get
    End Property

    Public ReadOnly Property PosSerials() As ProductionOrderPosSerials
        Get
            If moPosSerials Is Nothing Then
                moPosSerials = New ProductionOrderPosSerials
            End If
            Return moPosSerials
        End Get
    End Property

    Public ReadOnly Property PosCharges() As ProductionOrderPosCharges
        Get
            If moPosCharges Is Nothing Then
                moPosCharges = New ProductionOrderPosCharges
            End If
            Return moPosCharges
        End Get
    End Property

    Public ReadOnly Property PosPrintStates() As ProductionOrderPrintStates
        Get
            If moPosPrintStates Is Nothing Then
                moPosPrintStates = New ProductionOrderPrintStates
            End If
            Return moPosPrintStates
        End Get
    End Property

    ''' <summary>
    ''' Writes ProductionOrderID, and ParentID unless it is -1, into the members before building
    ''' SQL. It inserts when the position ID is 0 and updates otherwise. Without bWithPositions it
    ''' returns True right after the row is written. With bWithPositions it goes on to child
    ''' positions, times, costs and the snapshot. Failures are logged and added to
    ''' oClientInfo.oErrors instead of being thrown.
    ''' </summary>
    Public Function gbSave(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Long,
                           Optional ByVal lParentID As Long = -1, Optional ByVal bWithPositions As Boolean = False,
                           Optional ByVal bDissolve As Boolean = True) As Boolean
        Dim sSQL As String
        Dim sTableDefPath As String
        Dim sFields As String
        Dim sExpressions As String
        Dim sError As String
        Dim lNewID As Integer
        Dim oPos As Object
        Dim oPosCost As ProductionOrderPositionCost
        Dim oPosTime As ProductionOrderPositionTime
        Dim sValues As String

        sSQL = ""
        ' This must come before sXml(False), so the generated insert or update sees the order ID
        ' passed in.
        oMember.Prop("ProductionOrderID") = lProductionOrderID
        ' Children are saved with the parent's ProductionOrderPosID here. A top-level call with
        ' the default -1 reuses the ParentID already in the members, for example 0.
        If lParentID <> -1 Then
            oMember.Prop("ParentID") = lParentID
        Else
            lParentID = oMember.lProp("ParentID")
        End If

        Try
            ' The table definition XML decides which members become columns in the generated
            ' expressions.
            sTableDefPath = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPos.xml"

            'Production Order-Position
            If lProductionOrderPosID = 0 Then
                ' For work-process positions, WorkcenterID is copied from the tdWorkProcesses row
                ' whose WorkProcessID is ReferenceKeyID.
                If oMember.lProp("ComponentPosTypeID") = wfEnumComponentPosTypes.wfComponentPosWorkProcess Then
                    oMember.Prop("WorkcenterID") = DataMethods.glGetDBValue(oClientInfo, "WorkcenterID", "tdWorkProcesses", "WorkProcessID=" & oMember.lProp("ReferenceKeyID"))
                End If
                ' PosIndex 0 means append at the end: the count over siblings with the same order
                ' and parent, plus one. For example, a count of 3 gives PosIndex 4.
                If oMember.lProp("PosIndex") = 0 Then
                    oMember.Prop("PosIndex") = DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderPositions", _
                         "ProductionOrderID=" & Me.lProductionOrderID & " AND ParentID=" & oMember.lProp("ParentID"), "PosIndex") + 1
                End If
                ' The three key columns are written explicitly in front of the generated field and
                ' value lists.
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(False), sTableDefPath, sFields, sValues, sError, False) Then
                    ' The new ID is stored in the members only after the INSERT affects a row.
                    ' After a failed insert the position ID stays 0, so the next save inserts
                    ' again.
                    lNewID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPositions")
                    sSQL = "INSERT INTO tdProductionOrderPositions(ProductionOrderPosID,ProductionOrderID,ParentID," & sFields & ") VALUES(" & lNewID & "," & lProductionOrderID & "," & lParentID & "," & sValues & ")"
                    If DataMethods2.glDBExecute(oClientInfo, sSQL) > 0 Then
                        oMember.Prop("ProductionOrderPosID") = lNewID
                        If Not bWithPositions Then
                            gbSave = True
                            Exit Function
                        End If
                    Else
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsposition:" & sSQL)
                        'Register Error
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsposition:" & sSQL)
                    End If
                Else
                    oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsposition:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sError & ")")
                    'Register Error
                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsposition:" & sError)
                End If
            Else
                'Update
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml(False), sTableDefPath, sExpressions, sError, False) Then
                    ' The comma is added only when there are generated expressions, so the order
                    ' and parent IDs are always set. With nothing else changed, the result is, for
                    ' example, "ProductionOrderID=5,ParentID=0".
                    If sExpressions <> "" Then
                        sExpressions = sExpressions & ","
                    End If
                    sExpressions = sExpressions & "ProductionOrderID=" & lProductionOrderID & ",ParentID=" & lParentID
                    ' The update is keyed only by ProductionOrderPosID.
                    If DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPositions", sExpressions, "ProductionOrderPosID=" & lProductionOrderPosID) > 0 Then
                        If Not bWithPositions Then
                            gbSave = True
                            Exit Function
                        End If
                    Else
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsposition:Update(" & sExpressions & "):Errors(" & sError & ")")
                        'Register Error
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsposition:" & sError)
                    End If
                End If
            End If

            ' Children are saved with this position's ID as parent and with bWithPositions True,
            ' so the whole subtree is written. ProductionOrder entries are skipped here.
            If bWithPositions Then
                For Each oPos In Positions
                    If oPos.GetType.Name = "ProductionOrder" Then
                    Else
                        oPos = CType(oPos, ProductionOrderPos).gbSave(oClientInfo, lProductionOrderID, lProductionOrderPosID, True, True)
                    End If
                Next
            End If
            ' Times and costs are saved after the children, each given lNewID as the key.
            For Each oPosTime In PosTimes
                oPosTime.gbSave(oClientInfo, lNewID)
            Next
            For Each oPosCost In PosCosts
                oPosCost.gbSave(oClientInfo, lNewID)
            Next

            ' Refreshes the baseline so the next update is built against the state just saved.
            msXMLLoadValues = sXml()

        Catch ex As Exception
            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsposition:" & ex.Message)
            'Register Error
            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsposition:" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Parses a Params document of the form msGetVariantXml produces. It first deletes this
    ''' position's unbooked charges and serial numbers. Then each Variant with a non-zero VariantID
    ''' gets a new charge carrying its Quantity, and each non-empty IdentGroups entry gets a serial
    ''' row. When the XML does not parse, nothing is deleted or written.
    ''' </summary>
    Public Function mbAddVariantXml(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sXml As String) As Boolean
        Dim aText() As String
        Dim lVariantID As Integer
        Dim sIdentGroup As String
        Dim oMemberCharge As ProductionOrderPosCharge
        Dim oMemberSerial As ProductionOrderPosSerial
        Dim oNode As Sys.Xml.XmlNode
        Dim oNodeConfig As Sys.Xml.XmlNode
        Dim oNodeQuantity As Sys.Xml.XmlNode
        Dim oNodeValue As Sys.Xml.XmlNode
        Dim oXmlDoc As New Sys.Xml.XmlDocument

        If oXmlDoc.loadXML(sXml) Then
            ' Booked rows survive the delete; only the unbooked ones are replaced by the rows
            ' built below.
            DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPosCharges", "OrderPosID=" & lProductionOrderPosID & " AND (Booked=0 OR Booked IS NULL)")
            DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderPosID=" & lProductionOrderPosID & " AND (Booked=0 OR Booked IS NULL)")
            ' The paths start with //, so every search covers the whole document, not just the
            ' node it is called on. Every Variant element anywhere in the document is processed.
            oNode = oXmlDoc.selectSingleNode("//Params")
            oNode = oNode.selectSingleNode("//Configs")
            For Each oNodeConfig In oNode.selectNodes("//Variant")
                oNodeValue = oNodeConfig.selectSingleNode("VariantID")
                ' VariantID is compared as text. A "0" variant creates no charge, and its serials
                ' are stored with VariantID 0.
                If oNodeValue.text <> "0" Then
                    lVariantID = oNodeValue.text
                    oMemberCharge = New ProductionOrderPosCharge
                    oMemberCharge.gbNew(oClientInfo)
                    oMemberCharge.oMember.Prop("VariantID") = lVariantID
                    oNodeQuantity = oNodeConfig.selectSingleNode("Quantity")
                    If Not oNodeQuantity Is Nothing Then
                        ' Quantity and BaseQuantity get the same value. Without a Quantity
                        ' element, the charge keeps whatever gbNew gave it.
                        oMemberCharge.oMember.Prop("Quantity") = DataTypeFunctions.gcCCur(oNodeQuantity.text)
                        oMemberCharge.oMember.Prop("BaseQuantity") = DataTypeFunctions.gcCCur(oNodeQuantity.text)
                    End If
                    oMemberCharge.gbSave(oClientInfo, lProductionOrderID, lProductionOrderPosID)
                Else
                    lVariantID = 0
                End If
                oNodeValue = oNodeConfig.selectSingleNode("IdentGroups")
                If Not oNodeValue Is Nothing Then
                    ' For example, "12;;15" gives serial rows for ident groups 12 and 15; the
                    ' empty entry is skipped.
                    aText = StringFunctions.Split(oNodeValue.text, ";")
                    For Each sIdentGroup In aText
                        If sIdentGroup <> "" Then
                            oMemberSerial = New ProductionOrderPosSerial
                            oMemberSerial.gbNew(oClientInfo)
                            oMemberSerial.oMember.Prop("VariantID") = lVariantID
                            oMemberSerial.oMember.Prop("IdentGroup") = DataTypeFunctions.glCInt(sIdentGroup)
                            oMemberSerial.gbSave(oClientInfo, lProductionOrderID, lProductionOrderPosID)
                        End If
                    Next
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Same as the full overload with bOnlyConfig False, so the complete Params document is
    ''' returned.
    ''' </summary>
    Function msGetVariantXml(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal bWithoutVariant As Boolean, ByVal lMovementID As Integer, ByVal lWarehouseID As Integer) As String
        Return msGetVariantXml(oClientInfo, cQuantity, bWithoutVariant, lMovementID, lWarehouseID, False)
    End Function

    ''' <summary>
    ''' Works only for component and material positions; any other type returns "". For the product
    ''' in ReferenceKeyID, bCharge comes from a charge dimension type, and bVariant and bSerial come
    ''' from counts of non-serial and serial dimensions. bOnlyConfig returns just the Configs block,
    ''' and bWithoutVariant leaves out the Variant elements but keeps the totals.
    ''' </summary>
    Function msGetVariantXml(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal bWithoutVariant As Boolean, ByVal lMovementID As Integer, ByVal lWarehouseID As Integer, ByVal bOnlyConfig As Boolean) As String

        Dim bCharge As Boolean
        Dim bSerial As Boolean
        Dim bVariant As Boolean
        Dim oUniquePos As Sys.Tools.Collection
        Dim rs As Sys.Data.Recordset
        Dim sUniqueSerial As String

        Dim sVariantXml As String = ""
        Dim lSerialCount As Integer
        Dim cQuantityCharges As Decimal
        Dim lVariantCount As Integer
        Dim sVariants As String = ""
        Dim aText() As String = Nothing
        Dim sTmpVariant As String = ""
        Dim oMemberCharge As ProductionOrderPosCharge
        Dim oMemberSerial As ProductionOrderPosSerial

        oUniquePos = New Sys.Tools.Collection
        sUniqueSerial = ""

        'Varianten Dialog aufrufen
        If oMember.lProp("ComponentPosTypeID") = wfEnumComponentPosTypes.wfComponentPosComponent Or oMember.lProp("ComponentPosTypeID") = wfEnumComponentPosTypes.wfComponentPosMaterial Then
            'Produkte und ProductionOrders
            bCharge = DataMethods.gbDBExists(oClientInfo, "ProductID", _
                                              "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", _
                                              "ProductID=" & oMember.lProp("ReferenceKeyID") & " AND dt.IsCharge=-1")

            rs = DataMethods.grsGetDBRecordset(oClientInfo, "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, " & _
                                                            " HasVariants = " & _
                                                "(Select count(*)" & _
                                                " from tdProductDimensions, tdDimensions, tdDimensionTypes " & _
                                                " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " & _
                                                "  AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " & _
                                                "  AND ProductID=" & oMember.lProp("ReferenceKeyID") & _
                                                "   AND IsSerialNumber=0), " & _
                                                            "HasSerialNumbers = " & _
                                                "(Select count(*)" & _
                                                " from tdProductDimensions, tdDimensions, tdDimensionTypes " & _
                                                " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " & _
                                                "  AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " & _
                                                "  AND ProductID=" & oMember.lProp("ReferenceKeyID") & _
                                                "   AND IsSerialNumber=-1)", _
                                                "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID", "ProductID=" & oMember.lProp("ReferenceKeyID"), "", "", _
                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' The flags hold -1 or 0, so CInt writes -1 for true in the XML.
            bVariant = BasicFunctions.IIf(rs.Fields("HasVariants").lValue > 0, -1, 0)
            bSerial = BasicFunctions.IIf(rs.Fields("HasSerialNumbers").lValue > 0, -1, 0)

            sVariantXml = "<Params>"
            sVariantXml = sVariantXml & "<ProductID>" & oMember.lProp("ReferenceKeyID") & "</ProductID>"
            sVariantXml = sVariantXml & "<ProductNumber>" & XmlFunctions.gsXMLEncode(DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" & oMember.lProp("ReferenceKeyID"), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) & "</ProductNumber>"
            sVariantXml = sVariantXml & "<Matchcode>" & XmlFunctions.gsXMLEncode(oMember.sProp("DescriptionText")) & "</Matchcode>"
            sVariantXml = sVariantXml & "<Quantity>" & cQuantity & "</Quantity>"
            sVariantXml = sVariantXml & "<Unit>" & XmlFunctions.gsXMLEncode(oMember.sProp("ComponentPosUnit")) & "</Unit>"
            sVariantXml = sVariantXml & "<UnitDecimals>" & oMember.sProp("ComponentPosDecimals") & "</UnitDecimals>"

            sVariantXml = sVariantXml & "<HasVariants>" & CInt(bVariant) & "</HasVariants>"
            sVariantXml = sVariantXml & "<HasSerialNumbers>" & CInt(bSerial) & "</HasSerialNumbers>"
            sVariantXml = sVariantXml & "<DisableSerialNumbers>0</DisableSerialNumbers>"
            sVariantXml = sVariantXml & "<ShowAllVariants>-1</ShowAllVariants>"
            sVariantXml = sVariantXml & "<PosID>0</PosID>"

            sVariantXml = sVariantXml & "<MovementTypeID>" & lMovementID & "</MovementTypeID>"
            sVariantXml = sVariantXml & "<WarehouseID>" & lWarehouseID & "</WarehouseID>"
            sVariantXml = sVariantXml & "<ShowSingle>0</ShowSingle>"
            ' In config-only mode the Params header is dropped. The result is "" when the product
            ' has neither variants nor serial numbers, even if it has charges.
            If bOnlyConfig Then
                If Not (bVariant Or bSerial) Then
                    Return ""
                Else
                    sVariantXml = ""
                End If
            End If

            ' Without any charge, serial or variant dimension, the result is the Params header
            ' alone.
            If bCharge Or bSerial Or bVariant Then

                sVariantXml = sVariantXml & "<Configs>"
                'Now build Configs from
                'ProductionOrderPosCharges
                'ProductionOrderPosSerials
                PosSerials.bClear()
                ' Both collections are emptied and reloaded so the Configs reflect the database.
                ' Because gbLoadAdditionals appends, skipping the clear would duplicate entries.
                PosCharges.bClear()
                gbLoadAdditionals(oClientInfo)
                ' -1 means no group is open yet. Consecutive serials with the same VariantID are
                ' joined with ';' and stored under that VariantID as
                ' "<IdentGroups>...</IdentGroups>$!$id". For example, serials (5,10), (5,11),
                ' (7,3) give "<IdentGroups>10;11</IdentGroups>$!$5" and
                ' "<IdentGroups>3</IdentGroups>$!$7", and cQuantityCharges becomes 3.
                lVariantCount = -1
                If PosSerials.lCount() > 0 Then
                    For Each oMemberSerial In PosSerials
                        If lVariantCount <> oMemberSerial.oMember.lProp("VariantID") Then
                            If lVariantCount <> -1 Then
                                sTmpVariant = sTmpVariant & "</IdentGroups>$!$" & lVariantCount
                                oUniquePos.Add(sTmpVariant, lVariantCount)
                            End If
                            lVariantCount = oMemberSerial.oMember.lProp("VariantID")
                            sTmpVariant = "<IdentGroups>"
                        Else
                            sTmpVariant = sTmpVariant & ";"
                        End If
                        sTmpVariant = sTmpVariant & oMemberSerial.oMember.sProp("IdentGroup")
                        ' Counts the serials; this total becomes the quantity when there are no
                        ' charges.
                        cQuantityCharges = cQuantityCharges + 1
                    Next
                    ' Closes the group left open after the last serial.
                    If lVariantCount <> -1 Then
                        sTmpVariant = sTmpVariant & "</IdentGroups>$!$" & lVariantCount
                        oUniquePos.Add(sTmpVariant, lVariantCount)
                    End If
                End If

                sVariants = ""

                ' With charges, one Variant is written per charge, described by the ChargeNumber
                ' found for its VariantID. cQuantityCharges is reset and becomes the sum of the
                ' charge quantities instead of the serial count.
                If PosCharges.lCount() > 0 Then
                    cQuantityCharges = 0
                    'Alle Variants durchlaufen
                    For Each oMemberCharge In PosCharges
                        sVariants = sVariants & "<Variant>"
                        lSerialCount = lSerialCount + 1
                        sVariants = sVariants & "<VariantID>" & oMemberCharge.oMember.lProp("VariantID") & "</VariantID>"
                        sVariants = sVariants & "<VariantDesc>" & XmlFunctions.gsXMLEncode(DataMethods.gsGetDBValue(oClientInfo, "ChargeNumber", "tdDimensionCombinations dc INNER JOIN tdCharges c ON dc.DimensionValueID = c.ChargeID", "VariantID=" & oMemberCharge.oMember.lProp("VariantID"), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) & "</VariantDesc>"
                        Try
                            ' Looks up the serial group by VariantID. A variant without serials
                            ' has no key, so the lookup throws and an empty IdentGroups element is
                            ' written instead.
                            sUniqueSerial = oUniquePos.Item(oMemberCharge.oMember.sProp("VariantID"))
                            aText = StringFunctions.Split(sUniqueSerial, "$!$")
                            sVariants = sVariants & aText(0)
                        Catch ex As Exception
                            sVariants = sVariants & "<IdentGroups></IdentGroups>"
                        End Try
                        sVariants = sVariants & "<Quantity>" & oMemberCharge.oMember.cProp("Quantity") & "</Quantity>"
                        cQuantityCharges = cQuantityCharges + oMemberCharge.oMember.cProp("Quantity")
                        sVariants = sVariants & "</Variant>"
                    Next
                Else
                    'Alle Serienbasierten Variants durchlaufen
                    For Each sTmpVariant In oUniquePos
                        ' Without charges, one Variant is written per serial group, and each
                        ' carries cQuantityCharges, the serial count over all groups, as its
                        ' Quantity.
                        sVariants = sVariants & "<Variant>"
                        lSerialCount = lSerialCount + 1
                        aText = StringFunctions.Split(sTmpVariant, "$!$")
                        sVariants = sVariants & "<VariantID>" & aText(1) & "</VariantID>"
                        sVariants = sVariants & aText(0)
                        sVariants = sVariants & "<Quantity>" & cQuantityCharges & "</Quantity>"
                        sVariants = sVariants & "</Variant>"
                    Next

                End If
                ' Variant elements are left out here, but AddQuantity, DividingExpected and
                ' QuantitySelected below are still written.
                If Not bWithoutVariant Then sVariantXml = sVariantXml & sVariants
                sVariantXml = sVariantXml & "<AddQuantity>0</AddQuantity>"
                ' lSerialCount counts the Variant elements built in either branch.
                ' DividingExpected is -1 when there is more than one, even if bWithoutVariant left
                ' them out.
                If lSerialCount > 1 Then
                    sVariantXml = sVariantXml & "<DividingExpected>-1</DividingExpected>"
                Else
                    sVariantXml = sVariantXml & "<DividingExpected>0</DividingExpected>"
                End If
                sVariantXml = sVariantXml & "<MainVariantID>-1</MainVariantID>"
                sVariantXml = sVariantXml & "<QuantitySelected>" & cQuantityCharges & "</QuantitySelected>"
                sVariantXml = sVariantXml & "</Configs>"

                ' In config-only mode the Configs block is returned without the Params wrapper.
                If bOnlyConfig Then Return sVariantXml

            End If
            sVariantXml = sVariantXml & "</Params>"

        End If

        ' For positions that are neither components nor materials, this is still the empty initial
        ' value.
        Return sVariantXml
    End Function

    ''' <summary>
    ''' Resets only the member bag, Positions and the snapshot. Times, costs, serials, charges and
    ''' print states keep their entries.
    ''' </summary>
    Private Function mbClear() As Boolean
        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If
        Positions.bClear()

        mbClear = True
        msXMLLoadValues = "<tdProductionOrderPositions></tdProductionOrderPositions>"
    End Function
#End Region

End Class
