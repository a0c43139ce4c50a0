' Holds one work-process resource row in a dynamic property bag, along with its lists of time and
' cost items. gbInitFromXML fills the bag from XML, gbLoadSub fills the child lists from the
' database, sXml writes everything back out and gbSave stores it. gbSave chooses between insert
' and update by looking up the WorkProcessID, ResourceID and ResourceGroupID triple.
' msXMLLoadValues keeps an XML snapshot of the bag after loads and saves. mbClear empties the bag
' and drops the child lists, and gbNew and gbInitFromXML both run it first.
Option Strict On
Option Explicit On

Public Class WorkProcessRes

    ''' <summary>
    ''' Property bag holding the row's fields by name, created on first use of oMember.
    ''' </summary>
    Private moDynamic As Sys.Tools.DynamicObject
    Private moWorkProcessResTimes As WorkProcessResTimes
    Private moWorkProcessResCosts As WorkProcessResCosts

    ''' <summary>
    ''' XML snapshot of the bag's fields only, without child lists. gbLoadSub and the end of gbSave
    ''' refresh it, and gbNew sets it to an empty root element.
    ''' </summary>
    Public msXMLLoadValues As String

    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New Sys.Tools.DynamicObject()
            End If
            oMember = moDynamic
        End Get
    End Property

    ''' <summary>
    ''' Resets the bag and both child lists, sets the snapshot to an empty root, and always returns
    ''' True.
    ''' </summary>
    Public Function gbNew(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean
        Call mbClear()
        gbNew = True
        msXMLLoadValues = "<tdWorkProcessResources></tdWorkProcessResources>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sXmlWorkProcessRes As String) As Boolean

        Dim oField As Sys.Xml.XmlNode
        Dim oXMLRoot As Sys.Xml.XmlNode
        Dim oXMLDoc As Sys.Xml.XmlDocument
        Dim sFieldName As String

        mbClear()
        oXMLDoc = New Sys.Xml.XmlDocument

        ' On a parse failure the reason is logged and the function returns False, leaving the
        ' object cleared.
        If oXMLDoc.loadXML(sXmlWorkProcessRes) = False Then
            oClientInfo.LogSysEvent(Sys.Tools.StringFunctions.vbCrLf() & _
                "WorkprocessRes:gbInitFromXml " & oXMLDoc.parseError.reason & Sys.Tools.StringFunctions.vbCrLf)
            Exit Function
        Else
            oXMLRoot = oXMLDoc.documentElement
            ' Each direct child element of the root becomes a property of the same name holding
            ' its text, so <Quantity>3</Quantity> sets Quantity to "3". msXMLLoadValues is not
            ' touched here.
            For Each oField In oXMLRoot.childNodes()
                sFieldName = oField.nodeName
                oMember.Prop(sFieldName) = oField.text
            Next
        End If

        gbInitFromXML = True

    End Function

    ''' <summary>
    ''' Writes each bag property as an element named after it, in the order the bag enumerates them,
    ''' with the value converted to String and XML-encoded. With bWithSubs, the time items' XML and
    ''' then the cost items' XML follow inside the same root.
    ''' </summary>
    Public Function sXml(Optional ByVal bWithSubs As Boolean = False) As String
        Dim oField As Sys.Tools.DynamicObjectProperty
        Dim oSub As WorkProcessResCost
        Dim oSubTime As WorkProcessResTime
        Dim oXml As New Sys.Tools.FastString

        oXml.bAppend("<tdWorkProcessResources>" & Sys.Tools.StringFunctions.vbCrLf())


        For Each oField In oMember
            oXml.bAppend("<" & oField.sName & ">" & Sys.Xml.XmlFunctions.gsXMLEncode(CType(oField.vntValue, String)) & "</" & oField.sName & ">" & Sys.Tools.StringFunctions.vbCrLf())
        Next

        If bWithSubs = True Then
            For Each oSubTime In Me.WorkProcessResTimes
                oXml.bAppend(oSubTime.sXml)
            Next
            For Each oSub In Me.WorkProcessResCosts
                oXml.bAppend(oSub.sXml)
            Next
        End If

        oXml.bAppend("</tdWorkProcessResources>" & Sys.Tools.StringFunctions.vbCrLf())

        sXml = oXml.sString

    End Function

    ''' <summary>
    ''' Appends the time rows and then the cost rows whose ResourceID and WorkProcessID match the
    ''' arguments. The lists are not cleared first, so a second call adds the rows again. If a row
    ''' cannot be copied into a new item, the recordset is closed and False is returned, keeping the
    ''' items added so far.
    ''' </summary>
    Public Function gbLoadSub(ByVal oClientInfo As Sys.Data.ClientInfo, _
                              ByVal lWorkProcessID As Integer, _
                              ByVal lResourceID As Integer) As Boolean

        Dim oRs As Sys.Data.Recordset
        Dim oSub As WorkProcessResCost
        Dim oSubTime As WorkProcessResTime

        oRs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkprocessResourceTimes", _
                "ResourceID=" & lResourceID & " AND WorkProcessID=" & lWorkProcessID, _
                "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Do While oRs.EOF = False
            oSubTime = New WorkProcessResTime
            If Sys.Data.DynamicObjectTools.gbInit(oSubTime.oMember, oRs) = False Then
                oRs.Close()
                Exit Function
            End If
            Me.WorkProcessResTimes.bAdd(oSubTime, -1)
            oRs.MoveNext()
        Loop
        oRs.Close()

        oRs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkprocessResourceCosts", _
                "ResourceID=" & lResourceID & " AND WorkProcessID=" & lWorkProcessID, _
                "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Do While oRs.EOF = False
            oSub = New WorkProcessResCost
            If Sys.Data.DynamicObjectTools.gbInit(oSub.oMember, oRs) = False Then
                oRs.Close()
                Exit Function
            End If
            Me.WorkProcessResCosts.bAdd(oSub)
            oRs.MoveNext()
        Loop
        oRs.Close()

        gbLoadSub = True

        ' The snapshot is taken without child lists, so it reflects only the bag's own fields.
        msXMLLoadValues = Me.sXml()

    End Function

    Public ReadOnly Property lWorkProcessID() As Integer
        Get
            ' A missing property reads as 0 through lProp's default, here and in the other ID
            ' getters.
            lWorkProcessID = oMember.lProp("WorkProcessID", 0)
        End Get
    End Property


    Public ReadOnly Property lResourceID() As Integer
        Get
            lResourceID = oMember.lProp("ResourceID", 0)
        End Get
    End Property

    Public ReadOnly Property lResourceGroupID() As Integer
        Get
            lResourceGroupID = oMember.lProp("ResourceGroupID", 0)
        End Get
    End Property

    Public ReadOnly Property lResourceCatalogID() As Integer
        Get
            lResourceCatalogID = oMember.lProp("ResourceCatalogID", 0)
        End Get
    End Property

    ''' <summary>
    ''' Created on first access, so callers and mbClear can use the list without a null check.
    ''' </summary>
    Public ReadOnly Property WorkProcessResTimes() As WorkProcessResTimes
        Get
            If moWorkProcessResTimes Is Nothing Then
                moWorkProcessResTimes = New WorkProcessResTimes
            End If
            WorkProcessResTimes = moWorkProcessResTimes
        End Get
    End Property

    Public ReadOnly Property WorkProcessResCosts() As WorkProcessResCosts
        Get
            If moWorkProcessResCosts Is Nothing Then
                moWorkProcessResCosts = New WorkProcessResCosts
            End If
            WorkProcessResCosts = moWorkProcessResCosts
        End Get
    End Property

    ''' <summary>
    ''' Stores WorkProcessID in the bag, and ResourceID too unless it is -1; in that case the bag's
    ''' ResourceID is used, or 0 if absent. For example, lWorkProcessID 12 with lResourceID -1, a
    ''' bag ResourceID of 7 and no ResourceGroupID gives the lookup WorkProcessID=12 AND
    ''' ResourceID=7 AND ResourceGroupID=0.
    ''' </summary>
    Public Function gbSave(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lWorkProcessID As Long, _
                           Optional ByVal lResourceID As Long = -1, Optional ByVal bWithSubs As Boolean = False) As Boolean

        Dim bInsert As Boolean
        Dim sSQL As String
        Dim sUpdate As String = ""
        Dim sFields As String = ""
        Dim sErrors As String = ""
        Dim sValues As String = ""
        Dim oSub As WorkProcessResCost
        Dim oSubTime As WorkProcessResTime

        oMember.Prop("WorkProcessID") = lWorkProcessID
        If lResourceID <> -1 Then
            oMember.Prop("ResourceID") = lResourceID
        Else
            lResourceID = oMember.lProp("ResourceID", 0)
        End If

        ' A row with the same three keys means update; no such row means insert.
        bInsert = Not Sys.Data.DataMethods.gbDBExists(oClientInfo, "WorkProcessID", "tdWorkProcessResources", _
            "WorkProcessID=" & lWorkProcessID & " AND ResourceID=" & lResourceID & " AND ResourceGroupID=" & lResourceGroupID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Try

            If bInsert = True Then
                ' Only these four columns are inserted, with Quantity read as an integer and 0
                ' when absent.
                sSQL = "INSERT INTO tdWorkProcessResources(WorkProcessID,ResourceID,Quantity,ResourceGroupID) VALUES(" &
                        Me.lWorkProcessID & "," & Me.lResourceID & "," & oMember.lProp("Quantity", 0) & "," & lResourceGroupID & ")"
                If Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL) > 0 Then
                    gbSave = True
                    ' Without child saving, success returns at once, which skips the snapshot
                    ' refresh at the end of the method.
                    If bWithSubs = False Then
                        gbSave = True
                        Exit Function
                    End If
                Else
                    oClientInfo.LogSysEvent("Error saving WorkProcessRes:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
                    oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessRes:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                End If

            Else

                ' An existing row gets only its Quantity changed; no other bag field is written.
                If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdWorkProcessResources", _
                                        "Quantity=" & oMember.lProp("Quantity", 0), _
                                        "WorkProcessID=" & lWorkProcessID & " AND ResourceID=" & lResourceID & " AND ResourceGroupID=" & lResourceGroupID) > 0 Then
                    gbSave = True
                    If bWithSubs = False Then
                        gbSave = True
                        Exit Function
                    End If
                Else
                    oClientInfo.LogSysEvent("Error saving WorkProcessRes:Update(" & sValues & "):Errors(" & sErrors & ")")
                    oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessRes:Update(" & sValues & "):Errors(" & sErrors & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                End If

            End If
            ' Children are saved even when the main row failed, and any child failure makes the
            ' result False; a failed main row keeps it False. Each child saves with the keys in
            ' its own bag, since none are copied from this row.
            If bWithSubs = True Then
                For Each oSubTime In Me.WorkProcessResTimes
                    If oSubTime.gbSave(oClientInfo) = False Then gbSave = False
                Next

                For Each oSub In Me.WorkProcessResCosts
                    If oSub.gbSave(oClientInfo) = False Then gbSave = False
                Next
            End If

        Catch ex As Exception
            ' Any exception returns False, and the snapshot below is still refreshed.
            gbSave = False
            oClientInfo.LogSysEvent("Error saving WorkProcessRes:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessRes:" & ex.Message, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try

        msXMLLoadValues = Me.sXml

    End Function

    ''' <summary>
    ''' Empties the bag if it exists and drops both child lists' contents. The list wrappers remain,
    ''' created through the properties if needed.
    ''' </summary>
    Private Function mbClear() As Boolean
        If moDynamic IsNot Nothing Then
            moDynamic.gbClear()
        End If
        Me.WorkProcessResCosts.bClear()
        Me.WorkProcessResTimes.bClear()
        Return True
    End Function

End Class
