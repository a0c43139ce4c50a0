' Holds production order position time and serial number records as property bags, and offers
' ordered collections of each. The property bags are loaded from a database row or from XML,
' turned back into XML and written back to the database. Callers fill a record with gbNew, gbLoad
' or gbInitFromXML and then call gbSave with the parent ids. gbSave serializes the record with
' sXml and hands that XML plus a table definition file to TableDefFunctions to build the INSERT or
' UPDATE column lists. msXMLLoadValues holds the XML of the previously known state, which the
' update path passes alongside the current XML.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main


''' <summary>
''' One time entry of a production order position; every column value lives in the lazily created
''' DynamicObject rather than in typed fields.
''' </summary>
Public Class ProductionOrderPositionTime
    Private moDynamic As DynamicObject

    Public ReadOnly Property oMember() As DynamicObject
        Get
            ' Created on first access, so callers and the methods below never see Nothing even
            ' before gbNew or gbLoad.
            If moDynamic Is Nothing Then moDynamic = New DynamicObject
            Return moDynamic
        End Get
    End Property
    ''' <summary>
    ''' Previously known state in the same XML shape as sXml, passed to gbBuildUpdateExpression as
    ''' the old values; every reset in this class sets it to an empty root element.
    ''' </summary>
    Public msXMLLoadValues As String


    ''' <summary>
    ''' Starts a fresh record: clears all properties and seeds ResourceID and ResourceGroupID with 0
    ''' so they appear in the XML that gbSave builds.
    ''' </summary>
    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        mbClear()
        gbNew = True
        oMember.Prop("ResourceID") = 0
        oMember.Prop("ResourceGroupID") = 0
        msXMLLoadValues = "<tdProductionOrderPositionTimes></tdProductionOrderPositionTimes>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPosTimes As String) As Boolean
        ' Clears existing properties before reading, the same as passing bClearValues True.
        Return gbInitFromXML(oClientInfo, sXmlProductionOrderPosTimes, True)
    End Function

    ''' <summary>
    ''' Properties der ProductionOrderPositionTime aus sXmlProductionOrderPosTimes abfüllen.
    ''' </summary>
    ''' <param name="oClientInfo">In Methode verwendetes ClientInfo.</param>
    ''' <param name="sXmlProductionOrderPosTimes">XML, das die Daten enthält.</param>
    ''' <param name="bClearValues">Sollen die bisherigen Properties vorher gelöscht werden?</param>
    ''' <returns>True bei Erfolg.</returns>
    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPosTimes As String, ByVal bClearValues As Boolean) As Boolean
        ' With bClearValues False the XML values are merged into the existing properties, and
        ' same-named ones are overwritten.
        If bClearValues = True Then
            mbClear()
        End If

        Dim oDOM As XmlDocument
        oDOM = New XmlDocument
        ' On a parse failure the reason is logged and the function falls through returning False,
        ' leaving the properties as cleared or as they were.
        If Not oDOM.loadXML(sXmlProductionOrderPosTimes) Then
            oClientInfo.LogSysEvent(vbCrLf & "ProductionOrderPositionTime:gbInitFromXml " _
                        & oDOM.parseError.reason & vbCrLf)
        Else
            Dim oRoot As XmlNode
            oRoot = oDOM.documentElement
            Dim n As XmlNode
            ' The root element's name is not checked; each direct child element becomes a property
            ' named after the element, with its text as a string value, so
            ' <TimeValue>90</TimeValue> sets Prop("TimeValue") = "90".
            For Each n In oRoot.childNodes()
                Dim sName As String = n.nodeName
                oMember.Prop(sName) = n.text
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' ProductionOrderPositionTime als XML-String zurückgeben.
    ''' </summary>
    ''' <returns>String als XML-Nachricht.</returns>
    Public Function sXml() As String
        ' Output root tdProductionOrderPositionTimes; each property becomes one child element, in
        ' the order the DynamicObject enumerates them, with the value XML-encoded so the text
        ' survives a later gbInitFromXML.
        Dim oXML As New FastString
        oXML.bAppend("<tdProductionOrderPositionTimes>" & vbCrLf)
        For Each p As DynamicObjectProperty In oMember
            oXML.bAppend("<" & p.sName & ">" & gsXMLEncode(p.vntValue) & "</" & p.sName & ">" & vbCrLf)
        Next
        oXML.bAppend("</tdProductionOrderPositionTimes>" & vbCrLf)
        Return oXML.sString
    End Function



    Public ReadOnly Property lProductionOrderPosID() As Integer
        Get
            ' Reads the ProductionOrderPosID column, which gbSave sets from its parameter; 0 when
            ' absent.
            Return oMember.lProp("ProductionOrderPosID", 0)
        End Get

    End Property

    Public ReadOnly Property lProductionOrderPosTimeID() As Integer
        Get
            ' The primary key is stored under the column name OrderPosTimeID; 0 means the record
            ' has not been inserted yet, which gbSave uses to choose INSERT.
            Return oMember.lProp("OrderPosTimeID", 0)
        End Get

    End Property
    ''' <summary>
    ''' Reads the row whose OrderPosTimeID matches and copies all its columns into oMember; returns
    ''' True only when a row was found and copied.
    ''' </summary>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderPosTimeID As Integer) As Boolean
        Dim oRs As Recordset

        oRs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionTimes", _
                                "OrderPosTimeID=" & lProductionOrderPosTimeID, _
                                "", "", wfEnumDataSources.wfDataSourceData)

        If Not oRs.EOF Then
            ' If copying the row fails, the recordset is closed and False is returned, and
            ' msXMLLoadValues is left unchanged.
            If DynamicObjectTools.gbInit(oMember, oRs) = False Then
                oRs.Close()
                Exit Function
            End If
            gbLoad = True
        End If
        oRs.Close()
        ' Reset after any load attempt, so a following update is built against an empty old-value
        ' document.
        msXMLLoadValues = "<tdProductionOrderPositionTimes></tdProductionOrderPositionTimes>"
    End Function

    ''' <summary>
    ''' Writes the record as a child of lProductionOrderPosID; returns True only when the insert or
    ''' update touched at least one row, and otherwise logs and adds an error to
    ''' oClientInfo.oErrors.
    ''' </summary>
    Public Function gbSave(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderPosID As Integer) As Boolean

        Dim sSql As String = ""
        Dim lNewProductionOrderPosTimeID As Integer

        Dim sProductionOrderPositionTimeXML As String
        Dim sTableDefXml As String = ""
        Dim sFields As String = ""
        Dim sValues As String = ""
        Dim sErrors As String = ""

        ' Set before sXml runs so the parent link and base unit are part of the serialized record.
        oMember.Prop("ProductionOrderPosID") = lProductionOrderPosID
        oMember.Prop("BaseTimeUnit") = "s"

        ''Berechnen der Basiszeit in Sekunden
        'Als erstes den Multiplikationsfaktor aus der tdTimeUnits ziehen:
        Dim lUnitFactor As Integer = glGetDBValue(oClientInfo, "UnitFactor", "tdTimeUnits", _
                   "UnitName='" & Replace(oMember.sProp("TimeUnit", ""), "'", "''") & "'", 0, wfEnumDataSources.wfDataSourceData)

        'Die Zeit mit dem Faktor multiplizieren
        If glGetDBValue(oClientInfo, "IsDivide", "tdTimeUnits", _
                   "UnitName='" & Replace(oMember.sProp("TimeUnit", ""), "'", "''") & "'", 0, wfEnumDataSources.wfDataSourceData) = True Then
            ' With IsDivide set, the time is divided by the factor, so TimeValue 90 with
            ' factor 60 gives 1.5.
            oMember.Prop("BaseTimeValue") = oMember.cProp("TimeValue", 0) / lUnitFactor
        Else
            ' Without IsDivide the time is multiplied, so TimeValue 2 in a unit with factor 60
            ' gives BaseTimeValue 120 seconds.
            oMember.Prop("BaseTimeValue") = oMember.cProp("TimeValue", 0) * lUnitFactor
        End If

        Try
            'Daten sichern
            sTableDefXml = oClientInfo.sAppPath _
                        & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPosTimes.xml"

            ' Serialized after BaseTimeValue and the other fields are set, so the XML carries the
            ' computed values.
            sProductionOrderPositionTimeXML = Me.sXml()

            ' Refers to the lProductionOrderPosTimeID property, not a parameter; a record never
            ' saved or loaded has no OrderPosTimeID and goes down the INSERT path.
            If lProductionOrderPosTimeID = 0 Then

                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sProductionOrderPositionTimeXML, sTableDefXml, sFields, sValues, sErrors, False, -1) _
                    = True Then
                    ' A new key is fetched only after the insert expression was built, so a failed
                    ' build consumes no id.
                    lNewProductionOrderPosTimeID = glGetNextRecordID(oClientInfo, "tdProductionOrderPositionTimes")

                    ' OrderPosTimeID and ProductionOrderPosID are placed first explicitly, ahead
                    ' of the column list produced from the table definition.
                    sSql = "INSERT INTO tdProductionOrderPositionTimes(OrderPosTimeID,ProductionOrderPosID," _
                           & sFields & ") VALUES(" & lNewProductionOrderPosTimeID & "," _
                           & lProductionOrderPosID & "," & sValues & ")"

                    If glDBExecute(oClientInfo, sSql) > 0 Then
                        ' Storing the new key makes the next gbSave on this object take the UPDATE
                        ' path.
                        oMember.Prop("OrderPosTimeID") = lNewProductionOrderPosTimeID
                        gbSave = True
                    Else
                        ''Fehler:
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionzeit:" & sSql)
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionzeit:" & sSql, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else

                    ''Fehler:
                    oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionzeit:" _
                               & "Fields(" & sFields & "):" _
                               & "Values(" & sValues & "):" _
                               & "Errors(" & sErrors & ")")

                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionzeit:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                End If

            Else
                ' The old-value XML and the current XML are both passed to the builder, which
                ' fills sValues with the SET part of the update.
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sProductionOrderPositionTimeXML, sTableDefXml, sValues, sErrors, False, -1) = True Then

                    ' The comma is added only when the builder produced assignments, so an empty
                    ' result yields just "ProductionOrderPosID=…".
                    If sValues <> "" Then sValues = sValues & ","

                    ' Always written so the parent link is set even when no other column was
                    ' produced.
                    sValues = sValues & "ProductionOrderPosID=" & lProductionOrderPosID

                    If glDBUpdate(oClientInfo, "tdProductionOrderPositionTimes", sValues, _
                                        "OrderPosTimeID=" & lProductionOrderPosTimeID) > 0 Then
                        'Sichern erfolgreich ausgeführt.
                        gbSave = True
                    Else
                        ''Fehler:
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionzeit:Update(" _
                                   & sValues & "):" _
                                   & "Errors(" & sErrors & ")")
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionzeit:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                End If

            End If

        Catch ex As Exception
            ' Any exception from the lookups, building or database calls ends here, and the
            ' function returns False.
            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionzeit:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionzeit:" & ex.Message, "", wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try
    End Function


    ''' <summary>
    ''' Empties the properties without creating the DynamicObject, and resets the old-value XML to
    ''' an empty root.
    ''' </summary>
    Private Function mbClear() As Boolean

        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If

        mbClear = True
        msXMLLoadValues = "<tdProductionOrderPositionTimes></tdProductionOrderPositionTimes>"
    End Function

End Class

''' <summary>
''' Ordered list of time entries over a VB Collection that is created only when an item is added or
''' enumerated.
''' </summary>
Public Class ProductionOrderPositionTimes
    Implements System.Collections.IEnumerable
    Private mcolPositions As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As ProductionOrderPositionTime
        Get
            ' Index is passed to the VB Collection, which is 1-based.
            Return mcolPositions(lIndex)
        End Get
    End Property

    Public Function lCount() As Integer
        ' A list never filled or just cleared reports 0 rather than failing.
        If mcolPositions Is Nothing Then
            lCount = 0
        Else
            lCount = mcolPositions.Count
        End If
    End Function

    Public Function bAdd(ByVal oProductionOrderPositionTime As ProductionOrderPositionTime, _
                      Optional ByVal lPos As Integer = -1) As Boolean

        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If

        ' A negative or too large lPos takes the first branch; otherwise lPos is passed as the
        ' position argument.
        If lPos < 0 Or lPos > mcolPositions.Count Then
            mcolPositions.Add(oProductionOrderPositionTime, "", -1, -1)
        Else
            mcolPositions.Add(oProductionOrderPositionTime, "", lPos, -1)
        End If

        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolPositions Is Nothing Then
            Exit Function
        End If

        ' An index above Count returns False without touching the collection.
        If lIndex > mcolPositions.Count Then
            Exit Function
        End If

        mcolPositions.Remove(lIndex)
        bRemove = True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creates an empty collection so a For Each over an unused list runs zero times instead of
        ' failing.
        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If
        Return mcolPositions.GetEnumerator
    End Function

    Public Function bClear() As Boolean
        ' Drops the collection; lCount returns 0 until the next bAdd creates a new one.
        mcolPositions = Nothing
        bClear = True
    End Function
End Class

''' <summary>
''' Serial number data of a production order position, stored like the time entry in a lazily
''' created DynamicObject.
''' </summary>
Public Class ProductionOrderPosSerial
    Private moDynamic As DynamicObject

    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then moDynamic = New DynamicObject
            Return moDynamic
        End Get
    End Property
    Public msXMLLoadValues As String

    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        mbClear()
        gbNew = True
        ' Unlike mbClear, which uses the table name tdProductionOrderPosSerialNumbers, this sets
        ' the root name used by sXml.
        msXMLLoadValues = "<tdProductionOrderPosSerials></tdProductionOrderPosSerials>"
    End Function


    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPosSerial As String) As Boolean
        ' Always clears first, so no values survive from an earlier load.
        mbClear()

        Dim oDOM As New XmlDocument
        If Not oDOM.loadXML(sXmlProductionOrderPosSerial) Then
            oClientInfo.LogSysEvent(vbCrLf & "ProductionOrderPosSerials:gbInitFromXml " _
                        & oDOM.parseError.reason & vbCrLf)
        Else
            Dim oRoot As XmlNode
            oRoot = oDOM.documentElement
            Dim n As XmlNode
            ' Every element text is stored as the integer result of glCInt, whichever branch runs,
            ' so this record holds only numeric values.
            For Each n In oRoot.childNodes()
                Dim sName As String = n.nodeName
                If n.text = "" Then
                    oMember.Prop(sName) = glCInt(n.text)
                Else
                    oMember.Prop(sName) = glCInt(n.text)
                End If

            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' ProductionOrderPosSerial als XML-String zurückgeben.
    ''' </summary>
    ''' <returns>String als XML-Nachricht.</returns>
    Public Function sXml() As String
        Dim oXML As New FastString
        oXML.bAppend("<tdProductionOrderPosSerials>" & vbCrLf)
        For Each p As DynamicObjectProperty In oMember
            oXML.bAppend("<" & p.sName & ">" & gsXMLEncode(p.vntValue) & "</" & p.sName & ">" & vbCrLf)
        Next
        oXML.bAppend("</tdProductionOrderPosSerials>" & vbCrLf)
        Return oXML.sString
    End Function

    Public ReadOnly Property lProductionOrderPosID() As Integer
        Get
            ' Reads the OrderPosID column, which gbSave sets from its lOrderPosID parameter before
            ' writing.
            Return oMember.lProp("OrderPosID", 0)
        End Get
    End Property


    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer) As Boolean
        Dim oRs As Recordset

        ' Looks up by both position and order id; only the first matching row is copied into
        ' oMember.
        oRs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPosSerialNumbers", _
                                "OrderPosID=" & lProductionOrderPosID & " AND OrderID=" & lProductionOrderID, _
                                "", "", wfEnumDataSources.wfDataSourceData)

        If Not oRs.EOF Then
            If DynamicObjectTools.gbInit(oMember, oRs) = False Then
                oRs.Close()
                Exit Function
            End If
            gbLoad = True
        End If
        oRs.Close()
        msXMLLoadValues = "<tdProductionOrderPosSerialNumbers></tdProductionOrderPosSerialNumbers>"
    End Function


    ''' <summary>
    ''' Insert or update is chosen by an existence query on the four key columns rather than by a
    ''' stored primary key.
    ''' </summary>
    Public Function gbSave(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Long, ByVal lOrderPosID As Long) As Boolean

        Dim sSql As String = ""
        Dim bExists As Boolean

        Dim sProductionOrderPosSerialXML As String
        Dim sTableDefXml As String = ""
        Dim sFields As String = ""
        Dim sValues As String = ""
        Dim sErrors As String = ""

        ' Set first so both the existence check and the later lProductionOrderPosID property
        ' reflect the target position.
        oMember.Prop("OrderPosID") = lOrderPosID
        Try
            ' Kontrolle ob SerialNumber bereits vorhanden ist.
            bExists = gbDBExists(oClientInfo, "OrderPosID", "tdProductionOrderPosSerialNumbers", _
                                "OrderID=" & lOrderID & " AND OrderPosID=" & lOrderPosID & _
                                " AND VariantID=" & oMember.lProp("VariantID", 0) & _
                                " AND IdentGroup=" & oMember.lProp("IdentGroup", 0), _
                                wfEnumDataSources.wfDataSourceData)

            'Daten sichern
            sTableDefXml = oClientInfo.sAppPath _
                            & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPosSerialNumbers.xml"

            sProductionOrderPosSerialXML = Me.sXml()
            If Not bExists Then

                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sProductionOrderPosSerialXML, sTableDefXml, sFields, sValues, sErrors, False, -1) _
                    = True Then

                    ' OrderID and OrderPosID are placed first explicitly, before the columns
                    ' produced from the table definition.
                    sSql = "INSERT INTO tdProductionOrderPosSerialNumbers(OrderID,OrderPosID," _
                           & sFields & ") VALUES(" & lOrderID & "," & lOrderPosID & "," & sValues & ")"

                    If glDBExecute(oClientInfo, sSql) > 0 Then
                        gbSave = True
                    Else
                        ''Fehler:
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sSql)
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sSql, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else
                    ''Fehler:
                    oClientInfo.LogSysEvent("Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" _
                               & "Fields(" & sFields & "):" _
                               & "Values(" & sValues & "):" _
                               & "Errors(" & sErrors & ")")

                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                End If
            Else
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sProductionOrderPosSerialXML, sTableDefXml, sValues, sErrors, False, -1) = True Then

                    ' The comma is added only when the builder produced assignments, so the result
                    ' never starts with a comma.
                    If sValues <> "" Then sValues = sValues & ","

                    sValues = sValues & "OrderPosID=" & lOrderPosID

                    ' lProductionOrderPosID here is the property, which equals lOrderPosID because
                    ' of the assignment at the top of the method.
                    If glDBUpdate(oClientInfo, "tdProductionOrderPosSerialNumbers", sValues, _
                                        "OrderID=" & lOrderID & " AND OrderPosID=" & lProductionOrderPosID & _
                                        " AND VariantID=" & oMember.lProp("VariantID", 0) & _
                                        " AND IdentGroup=" & oMember.lProp("IdentGroup", 0)) > 0 Then
                        'Sichern erfolgreich ausgeführt.
                        gbSave = True
                    Else
                        ''Fehler:
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:Update(" _
                                   & sValues & "):" _
                                   & "Errors(" & sErrors & ")")
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                End If
            End If
            ' Stores the current XML as the known state after either branch, whether or not the
            ' write succeeded; an exception skips this line.
            msXMLLoadValues = Me.sXml

        Catch ex As Exception
            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsposition:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsposition:" & ex.Message, "", wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try
    End Function

    ''' <summary>
    ''' Empties the properties if they exist and resets the known state to an empty root element.
    ''' </summary>
    Private Function mbClear() As Boolean

        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If

        mbClear = True
        msXMLLoadValues = "<tdProductionOrderPosSerialNumbers></tdProductionOrderPosSerialNumbers>"

    End Function
End Class

''' <summary>
''' Ordered list of serial records, built the same way as ProductionOrderPositionTimes over a lazily
''' created 1-based VB Collection.
''' </summary>
Public Class ProductionOrderPosSerials
    Implements System.Collections.IEnumerable
    Private mcolPosSerials As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As ProductionOrderPosSerial
        Get
            Return mcolPosSerials(lIndex)
        End Get
    End Property

    Public Function lCount() As Integer
        If mcolPosSerials Is Nothing Then
            lCount = 0
        Else
            lCount = mcolPosSerials.Count
        End If
    End Function

    Public Function bAdd(ByVal oProductionOrderPosSerial As ProductionOrderPosSerial, _
                      Optional ByVal lPos As Integer = -1) As Boolean

        If mcolPosSerials Is Nothing Then
            mcolPosSerials = New Collection
        End If

        ' A negative or too large lPos takes the first branch; otherwise lPos is passed as the
        ' position argument.
        If lPos < 0 Or lPos > mcolPosSerials.Count Then
            mcolPosSerials.Add(oProductionOrderPosSerial, "", -1, -1)
        Else
            mcolPosSerials.Add(oProductionOrderPosSerial, "", lPos, -1)
        End If

        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolPosSerials Is Nothing Then
            Exit Function
        End If

        ' An index above Count returns False; no other bounds check is made before Remove.
        If lIndex > mcolPosSerials.Count Then
            Exit Function
        End If

        mcolPosSerials.Remove(lIndex)
        bRemove = True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creates an empty collection so enumerating an unused list yields no items.
        If mcolPosSerials Is Nothing Then
            mcolPosSerials = New Collection
        End If
        Return mcolPosSerials.GetEnumerator
    End Function

    Public Function bClear() As Boolean
        ' Drops the collection; lCount returns 0 until the next bAdd.
        mcolPosSerials = Nothing
        bClear = True
    End Function
End Class
