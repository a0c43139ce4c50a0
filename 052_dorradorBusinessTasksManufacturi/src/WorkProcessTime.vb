' Holds one work-process time record as named dynamic properties and carries it between XML and
' the tdWorkProcessTimes table. gbInitFromXML fills the properties from a flat XML element, and
' sXml writes them back in that layout. gbSave derives BaseTimeValue from TimeValue and the unit
' table, then uses WorkProcessTimeID to choose between insert and update. Loading and saving both
' work on the shared DynamicObject behind oMember, which mbClear empties before each load.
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

Public Class WorkProcessTime
    ''' <summary>
    ''' One property store per instance, created on demand by oMember.
    ''' </summary>
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Set by gbNew to an empty root and by gbSave to the serialised record; gbInitFromXML does not
    ''' touch it.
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
        ' Reusing an instance for a new record relies on this clear; oClientInfo is unused.
        Call mbClear()
        gbNew = True
        msXMLLoadValues = "<tdWorkProcessTimes></tdWorkProcessTimes>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlWorkProcessTime As String) As Boolean
        Dim hDOMDocument As XmlDocument
        Dim hDOMNode As XmlNode
        Dim hDOMNodes As XmlNode
        Dim sElementName As String

        Call mbClear()

        hDOMDocument = New XmlDocument()
        hDOMNodes = Nothing
        ' A malformed string logs the parser's reason and returns the default False, with the old
        ' properties already gone.
        If (Not hDOMDocument.loadXML(sXmlWorkProcessTime)) Then
            oClientInfo.LogSysEvent(StringFunctions.vbCrLf() & "WorkprocessTime:gbInitFromXml " & hDOMDocument.parseError.reason & StringFunctions.vbCrLf())
        Else
            hDOMNodes = hDOMDocument.documentElement
            ' Every direct child of the root is copied as a property under its element name, so
            ' <WorkProcessID>7</WorkProcessID> sets WorkProcessID to "7".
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
        oXml.bAppend("<tdWorkProcessTimes>" & StringFunctions.vbCrLf())
        ' Values are XML-encoded per property; the resulting flat document is what gbInitFromXML
        ' accepts and what the insert and update builders receive.
        For Each oDynamic In oMember
            oXml.bAppend("<" & oDynamic.sName & ">" & XmlFunctions.gsXMLEncode(oDynamic.vntValue) & "</" & oDynamic.sName & ">" & StringFunctions.vbCrLf)
        Next

        oXml.bAppend("</tdWorkProcessTimes>" & StringFunctions.vbCrLf)
        sXml = oXml.sString
    End Function
    Public ReadOnly Property lWorkProcessID() As Integer
        Get
            lWorkProcessID = oMember.lProp("WorkProcessID")
        End Get
    End Property
    Public ReadOnly Property lWorkProcessTimeID() As Integer
        Get
            ' Zero sends gbSave down the insert path; a non-zero ID is updated in place.
            lWorkProcessTimeID = oMember.lProp("WorkProcessTimeID")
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

        'get the database update path
        sDBFilePath = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\workprocesses\tableworkprocesstimes.xml"

        lID = Me.lWorkProcessTimeID()
        ' Captured before a new ID is drawn, so the insert case can still be recognised after the
        ' Try block.
        Dim bInsert As Boolean = (lID = 0)
        ' basic values with standard database format
        oMember.Prop("BaseTimeUnit") = "s" 'Temp

        ' Quotes in the unit name are doubled before it is placed in the WHERE clause literal.
        lUnitFactor = glGetDBValue(oClientInfo, "UnitFactor", "tdTimeUnits", "UnitName='" & Replace(oMember.sProp("TimeUnit"), "'", "''") & "'")
        ' For TimeValue 3 with UnitFactor 60, a unit marked IsDivide yields BaseTimeValue 0.05 and
        ' any other unit yields 180.
        If glGetDBValue(oClientInfo, "IsDivide", "tdTimeUnits", "UnitName='" & Replace(oMember.sProp("TimeUnit"), "'", "''") & "'") = True Then
            oMember.Prop("BaseTimeValue") = CDec(oMember.cProp("TimeValue")) / lUnitFactor
        Else
            oMember.Prop("BaseTimeValue") = CDec(oMember.cProp("TimeValue")) * lUnitFactor
        End If
        Try
            If lID = 0 Then
                lID = RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcessTimes")
                ' Assigned to the property first so sXml() includes the new ID in the insert.
                oMember.Prop("WorkProcessTimeID") = lID
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sDBFilePath, sSQLFields, sSQLValues, sErrorDescription) Then
                    ' An empty column list skips the INSERT without adding an error, so gbSave
                    ' stays False and the ID is reset below.
                    If Not sSQLFields = "" Then
                        sSQL = "INSERT INTO tdWorkProcessTimes(" & sSQLFields & ") VALUES(" & sSQLValues & ")"
                        If glDBExecute(oClientInfo, sSQL) > 0 Then
                            gbSave = True
                        Else
                            oClientInfo.LogSysEvent("Error saving WorkProcessTime:Fields(" & sSQLFields & "):Values(" & sSQLValues & "):Errors(" & sErrorDescription & ")")
                            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessTime:Fields(" & sSQLFields & "):Values(" & sSQLValues & "):Errors(" & sErrorDescription & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                        End If
                    End If
                Else
                    ' Builder errors are turned into a table-specific message for the client's
                    ' error list rather than logged.
                    sErrorDescription = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdWorkProcessTimes", sErrorDescription)
                    oClientInfo.oErrors.bAdd(sErrorDescription)
                End If
            Else
                Dim rs As Recordset
                Dim sXmlOld As String

                ' The current database row is rendered as XML and passed with the new XML to the
                ' update builder.
                rs = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessTimes", "WorkProcessTimeID=" & lID)
                sXmlOld = gsRecord2Xml(rs)
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sXmlOld, sXml, sDBFilePath, sSQLValues, sErrorDescription) Then
                    ' An empty value list means no UPDATE is run, and the save still reports
                    ' success.
                    If Not sSQLValues = "" Then
                        If glDBUpdate(oClientInfo, "tdWorkProcessTimes", sSQLValues, "WorkProcessTimeID=" & lID) > 0 Then
                            gbSave = True
                        Else
                            oClientInfo.LogSysEvent("Error saving WorkProcessTime:Update(" & sSQLValues & "):Errors(" & sErrorDescription & ")")
                            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessTime:Update(" & sSQLValues & "):Errors(" & sErrorDescription & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                        End If
                    Else
                        gbSave = True
                    End If
                Else
                    sErrorDescription = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdWorkProcessTimes", sErrorDescription)
                    oClientInfo.oErrors.bAdd(sErrorDescription)
                End If
            End If
        Catch ex As Exception
            ' Exceptions from ID allocation, the builders or the database end here and leave
            ' gbSave False.
            oClientInfo.LogSysEvent("Error saving WorkProcessTime:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessTime:" & ex.Message, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try
        ' Clearing the ID after a failed insert keeps the next gbSave call on the insert path.
        If bInsert AndAlso Not gbSave Then
            oMember.Prop("WorkProcessTimeID") = 0
        End If
        ' Runs whether or not the save succeeded, so msXMLLoadValues then includes
        ' BaseTimeValue, and the generated ID when the insert succeeded.
        msXMLLoadValues = sXml()
    End Function

    Private Function mbClear() As Boolean
        ' Does not create the store, so a fresh instance has none until oMember is first read.
        If Not moDynamic Is Nothing Then
            moDynamic.gbClear()
        End If
        Return True
    End Function
End Class
