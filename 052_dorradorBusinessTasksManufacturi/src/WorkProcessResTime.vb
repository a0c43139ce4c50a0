' Holds one work-process resource time record as a set of named dynamic properties and moves it
' between XML and the tdWorkProcessResourceTimes table. Values come in through gbInitFromXML or
' are set directly on oMember. sXml writes them back in the same flat element-per-property layout.
' gbSave turns the entered time into a base value, then inserts the record when its ID is zero and
' updates it otherwise. msXMLLoadValues keeps the XML as it stood after the last gbNew or gbSave.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Base.Updates
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Main.TableDefFunctions

Public Class WorkProcessResTime
    ''' <summary>
    ''' Created on first access through oMember and emptied, not discarded, by mbClear, so all
    ''' methods of an instance share one property store.
    ''' </summary>
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Snapshot of the record's XML: gbNew sets an empty root element, gbSave sets the serialised
    ''' properties, and gbInitFromXML leaves it untouched.
    ''' </summary>
    Public msXMLLoadValues As String

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Dynamic property
    ''' </summary>
    ''' <value>Returns the value of the dynamic property for the calling property name.</value>
    ''' <remarks>Call: .oMember.nameOfDynamec property</remarks>
    ''' --------------------------------------------------------------------------------
    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New DynamicObject()
            End If
            Return moDynamic
        End Get
    End Property

    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        ' Clears existing properties so a reused instance starts empty; oClientInfo is not used.
        Call mbClear()
        gbNew = True
        msXMLLoadValues = "<tdWorkProcessResourceTimes></tdWorkProcessResourceTimes>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlWorkProcessResTime As String) As Boolean
        Dim hDOMDocument As XmlDocument
        Dim hDOMNode As XmlNode
        Dim hDOMNodes As XmlNode
        Dim sElementName As String

        Call mbClear()

        hDOMDocument = New XmlDocument()
        hDOMNodes = Nothing
        ' On a parse failure the reason is logged and the function returns its default False, with
        ' the properties already cleared.
        If (Not hDOMDocument.loadXML(sXmlWorkProcessResTime)) Then
            oClientInfo.LogSysEvent(StringFunctions.vbCrLf() & "WorkprocessResTime:gbInitFromXml " & hDOMDocument.parseError.reason & StringFunctions.vbCrLf())
        Else
            hDOMNodes = hDOMDocument.documentElement
            ' Each direct child of the root becomes one property named after the element and
            ' holding its text, so <TimeValue>5</TimeValue> sets TimeValue to "5".
            For Each hDOMNode In hDOMNodes.childNodes() 'step through the child nodes
                sElementName = hDOMNode.nodeName ' get the name and value for each node
                oMember.Prop(sElementName) = hDOMNode.text
            Next
            gbInitFromXML = True
        End If
    End Function

    Public Function sXml() As String
        Dim oDynamic As DynamicObjectProperty
        Dim oXml As FastString

        oXml = New FastString
        oXml.bAppend("<tdWorkProcessResourceTimes>" & StringFunctions.vbCrLf())
        ' Writes one element per stored property with its value XML-encoded, giving the flat
        ' layout gbInitFromXML reads and the form the insert and update builders in gbSave
        ' receive.
        For Each oDynamic In oMember
            oXml.bAppend("<" & oDynamic.sName & ">" & XmlFunctions.gsXMLEncode(oDynamic.vntValue) & "</" & oDynamic.sName & ">" & StringFunctions.vbCrLf)
        Next

        oXml.bAppend("</tdWorkProcessResourceTimes>" & StringFunctions.vbCrLf)
        sXml = oXml.sString
    End Function
    Public ReadOnly Property lWorkProcessID() As Integer
        Get
            lWorkProcessID = oMember.lProp("WorkProcessID")
        End Get
    End Property
    Public ReadOnly Property lResourceID() As Integer
        Get
            lResourceID = oMember.lProp("ResourceID")
        End Get
    End Property
    Public ReadOnly Property lResourceGroupID() As Integer
        Get
            lResourceGroupID = oMember.lProp("ResourceGroupID")
        End Get
    End Property
    Public ReadOnly Property lWorkProcessResourceTimeID() As Integer
        Get
            ' A value of 0 makes gbSave insert a new row; any other value makes it update that
            ' row.
            lWorkProcessResourceTimeID = oMember.lProp("WorkProcessResourceTimeID")
        End Get
    End Property
    Public Function gbSave(ByVal oClientInfo As ClientInfo) As Boolean

        Dim sDBFilePath As String = ""
        Dim sSQLFields As String = ""
        Dim sSQL As String
        Dim sSQLValues As String = ""
        Dim sErrorDescription As String = ""
        Dim lID As Integer
        Dim lUnitFactor As Integer
        Dim bInsert As Boolean

        'get the database update path
        sDBFilePath = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\workprocesses\tableworkprocessrestime.xml"

        lID = Me.lWorkProcessResourceTimeID()
        ' Recorded before an ID is assigned so a failed insert can be recognised and undone after
        ' the Try block.
        bInsert = (lID = 0)
        ' basic values with standard database format
        oMember.Prop("BaseTimeUnit") = "s" 'Temp

        ' The unit name is looked up in tdTimeUnits with single quotes doubled so it can sit
        ' inside the SQL string literal.
        lUnitFactor = glGetDBValue(oClientInfo, "UnitFactor", "tdTimeUnits", "UnitName='" & Replace(oMember.sProp("TimeUnit"), "'", "''") & "'")
        ' IsDivide sets the direction of the conversion: with TimeValue 90 and UnitFactor 60, a
        ' dividing unit gives BaseTimeValue 1.5 and any other unit gives 5400.
        If glGetDBValue(oClientInfo, "IsDivide", "tdTimeUnits", "UnitName='" & Replace(oMember.sProp("TimeUnit"), "'", "''") & "'") = True Then
            oMember.Prop("BaseTimeValue") = CDec(oMember.cProp("TimeValue")) / lUnitFactor
        Else
            oMember.Prop("BaseTimeValue") = CDec(oMember.cProp("TimeValue")) * lUnitFactor
        End If
        Try
            If lID = 0 Then
                lID = RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcessResourceTimes")
                ' Stored before sXml() is called so the generated XML, and therefore the INSERT,
                ' carries the new ID.
                oMember.Prop("WorkProcessResourceTimeID") = lID
                ' On success the builder's column and value lists in sSQLFields and sSQLValues
                ' form the INSERT; on failure its error text becomes a table-specific message in
                ' the client's error list.
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sDBFilePath, sSQLFields, sSQLValues, sErrorDescription) Then
                    sSQL = "INSERT INTO tdWorkProcessResourceTimes(" & sSQLFields & ") VALUES(" & sSQLValues & ")"
                    ' Zero affected rows counts as a failure and is both logged and added to the
                    ' client's errors.
                    If glDBExecute(oClientInfo, sSQL) > 0 Then
                        gbSave = True
                    Else
                        oClientInfo.LogSysEvent("Error saving WorkProcessResTime:Fields(" & sSQLFields & "):Values(" & sSQLValues & "):Errors(" & sErrorDescription & ")")
                        oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessResTime:Fields(" & sSQLFields & "):Values(" & sSQLValues & "):Errors(" & sErrorDescription & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else
                    sErrorDescription = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdWorkProcessResourceTimes", sErrorDescription)
                    oClientInfo.oErrors.bAdd(sErrorDescription)
                End If
            Else
                Dim rs As Recordset
                Dim sXmlOld As String

                ' The stored row is read and rendered as XML so the update builder receives the
                ' old and new XML together.
                rs = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResourceTimes", "WorkProcessResourceTimeID=" & lID)
                sXmlOld = gsRecord2Xml(rs)
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sXmlOld, sXml, sDBFilePath, sSQLValues, sErrorDescription) Then
                    ' An empty value list is accepted as a successful save without issuing an
                    ' UPDATE.
                    If Not sSQLValues = "" Then
                        If glDBUpdate(oClientInfo, "tdWorkProcessResourceTimes", sSQLValues, "WorkProcessResourceTimeID=" & lID) > 0 Then
                            gbSave = True
                        Else
                            oClientInfo.LogSysEvent("Error saving WorkProcessResTime:Update(" & sSQLValues & "):Errors(" & sErrorDescription & ")")
                            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessResTime:Update(" & sSQLValues & "):Errors(" & sErrorDescription & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                        End If
                    Else
                        gbSave = True
                    End If
                Else
                    sErrorDescription = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdWorkProcessResourceTimes", sErrorDescription)
                    oClientInfo.oErrors.bAdd(sErrorDescription)
                End If
            End If
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error saving WorkProcessResTime:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessResTime:" & ex.Message, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try
        ' Sets the ID back to 0 after a failed insert so a retry of gbSave takes the insert path
        ' again instead of updating a row that was never written.
        If bInsert AndAlso Not gbSave Then
            oMember.Prop("WorkProcessResourceTimeID") = 0
        End If
        ' Runs whether or not the save succeeded, so msXMLLoadValues then holds the BaseTimeValue
        ' and, after a successful insert, the generated ID.
        msXMLLoadValues = sXml()
    End Function

    Private Function mbClear() As Boolean
        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If
        Return True
    End Function
End Class
