' Keeps one production-order-position charge row as a set of named values and moves it between
' XML, the tdProductionOrderPosCharges table and a list. Values come from the child elements of an
' XML string or from a database row. sXml turns them back into XML. gbSave passes that XML, with
' the msXMLLoadValues snapshot, to the table-definition helpers to build an INSERT or UPDATE, then
' makes the saved XML the new snapshot. ProductionOrderPosCharges keeps such objects in order.
Option Strict Off
Option Explicit On 

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.Recordset
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main

Public Class ProductionOrderPosCharge

    ''' <summary>
    ''' Created lazily by oMember, so it stays Nothing until a property is first used; mbClear
    ''' therefore clears it only when it exists.
    ''' </summary>
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Holds the old values that gbSave compares against when it builds an update; gbNew, gbLoad
    ''' and mbClear reset it to an empty root element.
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
        msXMLLoadValues = "<tdProductionOrderPosCharges></tdProductionOrderPosCharges>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPosCharge As String) As Boolean
        Dim oXMLDoc As XmlDocument
        Dim oNode As XmlNode
        Dim oChildNode As XmlNode
        Dim sNodeName As String

        'Objekt leeren
        mbClear()

        oXMLDoc = New XmlDocument()
        ' A parse failure only logs the parser's reason and returns False, with the values already
        ' cleared.
        If Not oXMLDoc.loadXML(sXmlProductionOrderPosCharge) Then
            oClientInfo.LogSysEvent(StringFunctions.vbCrLf & "ProductionOrderPosCharges:gbInitFromXml " & oXMLDoc.parseError.reason & StringFunctions.vbCrLf)
        Else
            oNode = oXMLDoc.documentElement

            ' Each direct child element is stored as a property named after the element, with its
            ' text as the value.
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

        oXML.bAppend("<tdProductionOrderPosCharges>" & StringFunctions.vbCrLf)

        ' Each property becomes one element, e.g. OrderPosID 12 gives <OrderPosID>12</OrderPosID>.
        ' Values are converted to strings and encoded, but names are written as they are.
        For Each oTmpMember In oMember
            oXML.bAppend("<" & oTmpMember.sName & ">" & XmlFunctions.gsXMLEncode(CType(oTmpMember.vntValue, String)) & "</" & oTmpMember.sName & ">" & StringFunctions.vbCrLf)
        Next
        oXML.bAppend("</tdProductionOrderPosCharges>" & StringFunctions.vbCrLf)

        sXml = oXML.sString
    End Function

    Public ReadOnly Property lProductionOrderPosID() As Integer
        Get
            Return oMember.lProp("OrderPosID", 0)
        End Get
    End Property

    Public ReadOnly Property lProductionOrderPosChargeID() As Integer
        Get
            ' 0 is the default, and gbSave treats it as a row that has not been inserted yet.
            Return oMember.lProp("OrderPosChargeID", 0)
        End Get
    End Property

    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer) As Boolean
        Dim oRS As Recordset
        oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPosCharges", _
                                                "OrderPosID=" & lProductionOrderPosID & " AND OrderID=" & lProductionOrderID, _
                                                "", "", wfEnumDataSources.wfDataSourceData)
        ' With no matching row the current values stay as they were and False is returned.
        If Not oRS.EOF Then
            ' If filling from the recordset fails, the recordset is closed and the function exits
            ' early, which skips the snapshot reset below.
            If Not DynamicObjectTools.gbInit(oMember, oRS) Then oRS.Close() : Exit Function
            gbLoad = True
        End If
        oRS.Close()

        ' Runs whether or not a row was found, so after a load the snapshot is an empty root
        ' rather than the loaded values.
        msXMLLoadValues = "<tdProductionOrderPosCharges></tdProductionOrderPosCharges>"
    End Function

    Public Function gbSave(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Long, ByVal lOrderPosID As Long) As Boolean
        Dim sSQL As String
        Dim lCount As Long
        Dim sError As String
        Dim sFields As String = ""
        Dim sBaseTable As String = ""
        Dim sValues As String = ""
        Dim sUpdate As String = ""
        Dim sErrors As String = ""
        Dim bNew As Boolean

        ' Written before sXml is built so that the generated field list and the update comparison
        ' include the parent IDs.
        oMember.Prop("OrderPosID") = lOrderPosID
        oMember.Prop("OrderID") = lOrderID

        bNew = (lProductionOrderPosChargeID = 0)

        Try
            sBaseTable = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPosCharges.xml"

            If bNew Then
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sBaseTable, sFields, sValues, sErrors, False, -1) Then
                    'Get Next RecordNo.
                    oMember.Prop("OrderPosChargeID") = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPosCharges")

                    ' The ID columns come before the generated ones; for example, ID 501, order 7
                    ' and position 12 give VALUES(501,7,12,...).
                    sSQL = "INSERT INTO tdProductionOrderPosCharges(OrderPosChargeID,OrderID,OrderPosID," & sFields & _
                                    ") VALUES(" & lProductionOrderPosChargeID & "," & lOrderID & "," & lOrderPosID & "," & sValues & ")"
                    lCount = DataMethods2.glDBExecute(oClientInfo, sSQL)
                    If lCount > 0 Then
                        gbSave = True
                    Else
                        sError = "Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sSQL
                        oClientInfo.LogSysEvent(sError)
                        oClientInfo.oErrors.bAdd(0, sError, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else
                    oClientInfo.LogSysEvent("Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" _
                                                & "Fields(" & sFields & "):" _
                                                & "Values(" & sValues & "):" _
                                                & "Errors(" & sErrors & ")")
                    oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                End If
            Else
                ' The builder compares the snapshot with the current XML. If the build fails, the
                ' function returns False without logging.
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml, sBaseTable, sUpdate, sErrors, False, -1) Then
                    If sUpdate <> "" Then sUpdate = sUpdate & ","
                    ' OrderPosID is always added, so "A=1" becomes "A=1,OrderPosID=12" and an
                    ' empty string becomes "OrderPosID=12".
                    sUpdate = sUpdate & "OrderPosID=" & lOrderPosID

                    lCount = DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPosCharges", sUpdate, "OrderPosChargeID=" & lProductionOrderPosChargeID)
                    If lCount > 0 Then
                        gbSave = True
                    Else
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" _
                                                    & "Update(" & sUpdate & "):" _
                                                    & "Errors(" & sErrors & ")")
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Seriennummern bei der Produktionsauftragsposition:" & sErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                End If
            End If

            ' Reached after a success and after a reported failure, but not after an exception. It
            ' makes the current XML the baseline for the next update.
            msXMLLoadValues = sXml
        Catch ex As Exception
            ' The exception is logged and added to the client's errors, the function returns
            ' False, and the snapshot keeps its old value.
            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsposition:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsposition:" & ex.Message, "", wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try

    End Function

    Private Function mbClear() As Boolean
        'Objekt leeren
        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If

        mbClear = True
        msXMLLoadValues = "<tdProductionOrderPosCharges></tdProductionOrderPosCharges>"
    End Function
End Class

''' <summary>
''' Ordered list of charge objects. The collection is created on the first add or enumeration and
''' dropped by bClear.
''' </summary>
Public Class ProductionOrderPosCharges
    Implements IEnumerable

    Private mcolPosCharges As Collection

    Default Public Overloads ReadOnly Property oItem(ByVal lIndex As Integer) As ProductionOrderPosCharge
        Get
            Return CType(mcolPosCharges(lIndex), ProductionOrderPosCharge)
        End Get
    End Property

    Public Function lCount() As Integer
        If mcolPosCharges Is Nothing Then
            Exit Function
        End If

        lCount = mcolPosCharges.Count()
    End Function

    Public Function bAdd(ByVal oProductionOrderPosCharge As ProductionOrderPosCharge, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolPosCharges Is Nothing Then
            mcolPosCharges = New Collection
        End If
        ' A negative position, or one beyond the current count, appends the item at the end; any
        ' other value is passed on as the insertion position.
        If lPos < 0 Or lPos > mcolPosCharges.Count() Then
            mcolPosCharges.Add(oProductionOrderPosCharge, "", -1, -1)
        Else
            mcolPosCharges.Add(oProductionOrderPosCharge, "", lPos, -1)
        End If

        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolPosCharges Is Nothing Then Exit Function
        ' An index above the count returns False and removes nothing.
        If lIndex > mcolPosCharges.Count() Then Exit Function

        mcolPosCharges.Remove(lIndex)

        bRemove = True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creating an empty collection here lets For Each run over a list that was never filled.
        If mcolPosCharges Is Nothing Then mcolPosCharges = New Collection
        Return mcolPosCharges.GetEnumerator
    End Function

    Public Function bClear() As Boolean
        ' Because the reference is dropped rather than emptied, lCount then returns 0 and the next
        ' bAdd starts a fresh collection.
        mcolPosCharges = Nothing

        bClear = True
    End Function
End Class
