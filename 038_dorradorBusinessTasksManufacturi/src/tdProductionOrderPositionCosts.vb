' Keeps cost rows of production-order positions as named values and saves them to
' tdProductionOrderPositionCosts. It also holds two lists: one of cost objects, and one of
' positions that can also contain whole production orders. Values come from XML child elements or
' a database row, and sXml writes them back as XML. gbSave passes that XML, with the
' msXMLLoadValues snapshot, to the table-definition helpers to build an INSERT or UPDATE. Each
' list creates its collection on the first add or enumeration and drops it in bClear.
Option Strict Off
Option Explicit On 

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.Recordset
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main

Public Class ProductionOrderPositionCost

    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Holds the old values that gbSave compares against for an update. gbNew, gbLoad and mbClear
    ''' reset it to an empty root, and gbSave never replaces it.
    ''' </summary>
    Public msXMLLoadValues As String

    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New DynamicObject
            End If
            Return moDynamic
        End Get
    End Property

    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        mbClear()

        gbNew = True
        ' Set after clearing, so a new cost's XML always contains ResourceID even if the caller
        ' never sets it.
        oMember.Prop("ResourceID") = 0
        msXMLLoadValues = "<tdProductionOrderPositionCost></tdProductionOrderPositionCost>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPosCosts As String) As Boolean
        ' The default overload clears the current values before reading.
        Return gbInitFromXML(oClientInfo, sXmlProductionOrderPosCosts, True)
    End Function
    ''' <summary>
    ''' With bClearValues False, the XML is merged into the current values: elements that are
    ''' present overwrite same-named properties, and all other properties keep their values.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPosCosts As String, ByVal bClearValues As Boolean) As Boolean
        Dim oXMLDoc As XmlDocument
        Dim oNode As XmlNode
        Dim oChildNode As XmlNode
        Dim sNodeName As String

        'Objekt leeren
        If bClearValues Then mbClear()

        oXMLDoc = New XmlDocument()
        ' A parse failure only logs the reason and returns False. When bClearValues is True, the
        ' values have already been cleared by then.
        If Not oXMLDoc.loadXML(sXmlProductionOrderPosCosts) Then
            oClientInfo.LogSysEvent(StringFunctions.vbCrLf & "ProductionOrderPositionCost:gbInitFromXml " & oXMLDoc.parseError.reason & StringFunctions.vbCrLf)
        Else
            oNode = oXMLDoc.documentElement

            For Each oChildNode In oNode.childNodes()
                sNodeName = oChildNode.nodeName
                oMember.Prop(sNodeName) = oChildNode.text
            Next

            gbInitFromXML = True
        End If
    End Function

    Public Function sXml() As String
        Dim oTmpMember As DynamicObjectProperty
        Dim oXML As New FastString

        oXML.bAppend("<tdProductionOrderPositionCost>" & StringFunctions.vbCrLf)

        For Each oTmpMember In oMember
            ' Each property becomes one element holding its encoded string value; property names
            ' are written as element names without encoding.
            oXML.bAppend("<" & oTmpMember.sName & ">" & XmlFunctions.gsXMLEncode(CType(oTmpMember.vntValue, String)) & "</" & oTmpMember.sName & ">" & StringFunctions.vbCrLf)
        Next
        oXML.bAppend("</tdProductionOrderPositionCost>" & StringFunctions.vbCrLf)

        sXml = oXML.sString
    End Function

    Public ReadOnly Property lProductionOrderPosID() As Integer
        Get
            ' Reads ProductionOrderPosID, the property that gbSave fills from its argument.
            Return oMember.lProp("ProductionOrderPosID", 0)
        End Get
    End Property

    Public ReadOnly Property lProductionOrderPosCostID() As Integer
        Get
            ' 0 means the cost has not been inserted yet, which makes gbSave take the INSERT path.
            Return oMember.lProp("OrderPosCostID", 0)
        End Get
    End Property

    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderPosCostID As Integer) As Boolean
        Dim oRS As Recordset

        ' Finds the row by its own ID only, with no position filter.
        oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionCosts", _
                                                "OrderPosCostID=" & lProductionOrderPosCostID, _
                                                "", "", wfEnumDataSources.wfDataSourceData)
        ' If no row is found, the values stay as they were and False is returned. If filling from
        ' the recordset fails, the recordset is closed and the function exits early.
        If Not oRS.EOF Then
            If Not DynamicObjectTools.gbInit(oMember, oRS) Then oRS.Close() : Exit Function
            gbLoad = True
        End If
        oRS.Close()

        ' After a load the snapshot is an empty root, not the loaded values.
        msXMLLoadValues = "<tdProductionOrderPositionCost></tdProductionOrderPositionCost>"
    End Function

    Public Function gbSave(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderPosID As Integer) As Boolean
        Dim sSQL As String
        Dim lCount As Integer
        Dim sError As String
        Dim sFields As String = ""
        Dim sBaseTable As String = ""
        Dim sValues As String = ""
        Dim sUpdate As String = ""
        Dim sErrors As String = ""

        Dim lNewOrderPosCostID As Integer

        ' Written before sXml is built so that the position ID is part of the generated fields and
        ' the update comparison.
        oMember.Prop("ProductionOrderPosID") = lProductionOrderPosID

        Try
            sBaseTable = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPosCosts.xml"

            If lProductionOrderPosCostID = 0 Then
                ' On success, sFields and sValues hold the column and value lists built from sXml.
                ' Otherwise sErrors is logged along with them and added to the client's errors.
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sBaseTable, sFields, sValues, sErrors, False, -1) Then
                    ' The new ID stays in a local variable and is copied into the properties only
                    ' after the INSERT affects a row, so a failed insert leaves the object ready
                    ' to be inserted again.
                    lNewOrderPosCostID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPositionCosts")

                    ' For example, new ID 88 for position 12 gives VALUES(88,12,...) followed by
                    ' the generated values.
                    sSQL = "INSERT INTO tdProductionOrderPositionCosts(OrderPosCostID,ProductionOrderPosID," & sFields & _
                                    ") VALUES(" & lNewOrderPosCostID & "," & lProductionOrderPosID & "," & sValues & ")"
                    lCount = DataMethods2.glDBExecute(oClientInfo, sSQL)
                    If lCount > 0 Then
                        oMember.Prop("OrderPosCostID") = lNewOrderPosCostID
                        gbSave = True
                    Else
                        sError = "Fehler beim Speichern der Produktionsauftragspositionkosten:" & sSQL
                        oClientInfo.LogSysEvent(sError)
                        oClientInfo.oErrors.bAdd(0, sError, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else
                    oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionkosten:" _
                                                & "Fields(" & sFields & "):" _
                                                & "Values(" & sValues & "):" _
                                                & "Errors(" & sErrors & ")")
                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionkosten:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                End If
            Else
                ' The builder compares the snapshot with the current XML. If the build fails, the
                ' function returns False without logging.
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml, sBaseTable, sUpdate, sErrors, False, -1) Then
                    If sUpdate <> "" Then sUpdate = sUpdate & ","
                    ' The position ID is always added, so with no changed fields the statement is
                    ' just ProductionOrderPosID=12.
                    sUpdate = sUpdate & "ProductionOrderPosID=" & lProductionOrderPosID

                    lCount = DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPositionCosts", sUpdate, "OrderPosCostID=" & lProductionOrderPosCostID)
                    ' Zero affected rows, for example when no row has this ID, is logged with the
                    ' update text and reported as an error.
                    If lCount > 0 Then
                        gbSave = True
                    Else
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionkosten:" _
                                                    & "Update(" & sUpdate & "):" _
                                                    & "Errors(" & sErrors & ")")
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionkosten:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception, including one from the ID generator or a database call, is logged,
            ' added to the client's errors, and makes the function return False.
            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragspositionkosten:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragspositionkosten:" & ex.Message, "", wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try
    End Function

    ''' <summary>
    ''' Clears the values if they exist and resets the snapshot to an empty root.
    ''' </summary>
    Private Function mbClear() As Boolean
        'Objekt leeren
        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If

        mbClear = True
        msXMLLoadValues = "<tdProductionOrderPositionCost></tdProductionOrderPositionCost>"
    End Function
End Class

''' <summary>
''' Ordered list of cost objects. The collection is created on the first add or enumeration and
''' dropped by bClear.
''' </summary>
Public Class ProductionOrderPositionCosts
    Implements IEnumerable

    Private mcolPositions As Collection
    Default Public Overloads ReadOnly Property oItem(ByVal lIndex As Integer) As ProductionOrderPositionCost
        Get
            Return CType(mcolPositions(lIndex), ProductionOrderPositionCost)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 while no collection has been created.
    ''' </summary>
    Public Function lCount() As Integer
        If mcolPositions Is Nothing Then
            Exit Function
        End If

        lCount = mcolPositions.Count()
    End Function

    Public Function bAdd(ByVal oProductionOrderPositionCost As ProductionOrderPositionCost, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If
        ' A negative position, or one beyond the count, appends the item; any other value is
        ' passed on as the insertion position.
        If lPos < 0 Or lPos > mcolPositions.Count() Then
            mcolPositions.Add(oProductionOrderPositionCost, "", -1, -1)
        Else
            mcolPositions.Add(oProductionOrderPositionCost, "", lPos, -1)
        End If

        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolPositions Is Nothing Then Exit Function
        ' An index above the count returns False and leaves the list unchanged.
        If lIndex > mcolPositions.Count() Then Exit Function

        mcolPositions.Remove(lIndex)

        bRemove = True
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creating an empty collection lets For Each work before anything has been added.
        If mcolPositions Is Nothing Then mcolPositions = New Collection
        Return mcolPositions.GetEnumerator
    End Function
    Public Function bClear() As Boolean
        ' lCount then returns 0, and the next add starts a new collection.
        mcolPositions = Nothing

        bClear = True
    End Function
End Class

''' <summary>
''' Holds position objects and whole production orders in one list, so callers receive items as
''' Object and must check which kind they got.
''' </summary>
Public Class ProductionOrderPositions
    Implements IEnumerable

    Private mcolPositions As Collection
    Default Public Overloads ReadOnly Property oItem(ByVal lIndex As Integer) As Object
        Get
            ' The item is fetched first so its runtime type name can be tested. Only a type named
            ' exactly ProductionOrder takes the first cast, and every other item goes through the
            ' ProductionOrderPos cast. The result is still returned as Object.
            Dim oChild As Object = mcolPositions(lIndex)
            If oChild.GetType.Name = "ProductionOrder" Then
                oChild = CType(mcolPositions(lIndex), ProductionOrder)
            Else
                oChild = CType(mcolPositions(lIndex), ProductionOrderPos)
            End If
            Return oChild
        End Get
    End Property

    Public Function lCount() As Integer
        If mcolPositions Is Nothing Then
            Exit Function
        End If

        lCount = mcolPositions.Count()
    End Function
    Public Function bAdd(ByVal oProductionOrderPos As ProductionOrderPos, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If
        If lPos < 0 Or lPos > mcolPositions.Count() Then
            mcolPositions.Add(oProductionOrderPos, "", -1, -1)
        Else
            mcolPositions.Add(oProductionOrderPos, "", lPos, -1)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Follows the same insertion rule as bAdd, so orders and positions share one index sequence.
    ''' </summary>
    Public Function bAddProductionOrder(ByVal oProductionOrder As ProductionOrder, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If
        If lPos < 0 Or lPos > mcolPositions.Count() Then
            mcolPositions.Add(oProductionOrder, "", -1, -1)
        Else
            mcolPositions.Add(oProductionOrder, "", lPos, -1)
        End If

        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolPositions Is Nothing Then Exit Function
        ' The same rule applies to both kinds of item: an index above the count returns False.
        If lIndex > mcolPositions.Count() Then Exit Function

        mcolPositions.Remove(lIndex)

        bRemove = True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolPositions Is Nothing Then mcolPositions = New Collection
        Return mcolPositions.GetEnumerator
    End Function

    Public Function bClear() As Boolean
        ' Drops positions and orders together, after which lCount returns 0.
        mcolPositions = Nothing

        bClear = True
    End Function
End Class
