' Holds one tdWorkprocesses row in a dynamic property bag, together with its resource, time, cost
' and external production children. gbLoad or gbInitFromXML fill the object, sXml serializes it,
' and gbSave writes it back. gbLoad and gbSave keep an XML snapshot of the loaded state in
' msXMLLoadValues. gbSave inserts when the ID is 0; otherwise it diffs that snapshot against the
' current XML to build an update. With bWithSubs set, gbSave also saves the child collections
' under the parent's ID.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports System.Array
Imports dorrador.Sys.Main
Imports System.Runtime.InteropServices.Marshal
Imports dorrador.BusinessTasks.Base.Updates
Imports dorrador.BusinessTasks.Manufacturing.Production
Imports dorrador.BusinessTasks.Reports.Update

Public Class WorkProcess
    ''' <summary>
    ''' Created on first access through oMember, so the property bag is never Nothing for callers.
    ''' </summary>
    Private moDynamic As DynamicObject
    Private moWorkProcessResources As WorkProcessResources
    Private moWorkProcessTimes As WorkProcessTimes
    Private moWorkProcessCosts As WorkProcessCosts
    ''' <summary>
    ''' Unlike the other children this one is created eagerly, and mbClear does not reset it.
    ''' </summary>
    Private moWorkProcessExtProd As New WorkProcessExternalProduction
    ''' <summary>
    ''' Serves as the "before" image for gbBuildUpdateExpression. It is set after a successful load,
    ''' after a save that reaches the end of gbSave, and to an empty root by gbNew.
    ''' </summary>
    Public msXMLLoadValues As String

#Region "Dynamic Properties"
    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then moDynamic = New DynamicObject
            oMember = moDynamic
        End Get
    End Property
    Public ReadOnly Property lWorkprocessID() As Integer
        Get
            ' Read straight from the property bag, so setting oMember.Prop("WorkProcessID") to 0
            ' is what sends gbSave into its insert branch.
            lWorkprocessID = oMember.lProp("WorkprocessID")
        End Get
    End Property

#End Region


    Public ReadOnly Property WorkprocessResources() As WorkProcessResources
        Get
            ' Collections are created lazily, so callers can iterate them on a fresh object
            ' without a Nothing check.
            If moWorkProcessResources Is Nothing Then moWorkProcessResources = New WorkProcessResources
            WorkprocessResources = moWorkProcessResources
        End Get
    End Property

    Public ReadOnly Property WorkProcessTimes() As WorkProcessTimes
        Get
            If moWorkProcessTimes Is Nothing Then moWorkProcessTimes = New WorkProcessTimes
            WorkProcessTimes = moWorkProcessTimes
        End Get
    End Property

    Public ReadOnly Property WorkProcessCosts() As WorkProcessCosts
        Get
            If moWorkProcessCosts Is Nothing Then moWorkProcessCosts = New WorkProcessCosts
            WorkProcessCosts = moWorkProcessCosts
        End Get
    End Property

    Public ReadOnly Property WorkProcessExternalProduction() As WorkProcessExternalProduction
        Get
            If moWorkProcessExtProd Is Nothing Then moWorkProcessExtProd = New WorkProcessExternalProduction
            WorkProcessExternalProduction = moWorkProcessExtProd
        End Get
    End Property

    ''' <summary>
    ''' Each direct child element of the root sets the property of the same name to that element's
    ''' text. The function returns False, its default, after logging the reason when the XML does
    ''' not parse.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, sXmlWorkprocess As String) As Boolean
        Dim oNode As XmlNode
        Dim sNodeName As String
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlNode

        ' Resources loaded earlier are dropped first; any property not named in the XML keeps its
        ' current value.
        Call mbClear()

        If Not oDoc.loadXML(sXmlWorkprocess) Then
            Call oClientInfo.LogSysEvent(vbCrLf & "Workprocess:gbInitFromXml " & oDoc.parseError.reason & vbCrLf)
            Exit Function
        End If

        oRoot = oDoc.documentElement
        For Each oNode In oRoot.childNodes
            sNodeName = oNode.nodeName
            oMember.Prop(sNodeName) = oNode.text
        Next

        gbInitFromXML = True
    End Function

    ''' <summary>
    ''' Loads the tdWorkprocesses row, all its resource, time and cost rows and its external
    ''' production. Returns False
    ''' when the before-load event cancels, no row has that ID, or a row cannot be mapped.
    ''' Exceptions are logged and rethrown.
    ''' </summary>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lWorkprocessID As Integer) As Boolean
        Try
            Dim oWorkProcessCost As WorkProcessCost
            Dim oWorkProcessRes As WorkProcessRes
            Dim oWorkProcessTime As WorkProcessTime
            Dim oRs As Recordset
            Dim sErrorDescription As String = ""

            Call mbClear()

            ' A before-load event handler can veto the load; its message is added to oErrors and
            ' the function returns False.
            If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WorkProcess", "Load", lWorkprocessID, Me, sErrorDescription) Then
                Call oClientInfo.oErrors.bAdd(0, sErrorDescription, "", wfEnumErrorTypes.wfErrorTypeError)
                GoTo ExitSub
            End If

            oRs = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcesses", "WorkprocessID=" & lWorkprocessID)

            If oRs.EOF Then GoTo ExitSub

            ' The main row's columns become the object's properties, which overwrites any unsaved
            ' edits.
            If Not DynamicObjectTools.gbInit(oMember, oRs) Then GoTo ExitSub

            oRs.Close()


            oRs = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResources", "WorkprocessID=" & lWorkprocessID)

            While Not oRs.EOF
                oWorkProcessRes = New WorkProcessRes
                If Not DynamicObjectTools.gbInit(oWorkProcessRes.oMember, oRs) Then GoTo ExitSub
                ' Each resource loads its own sub-data, keyed by this work process and the row's
                ' ResourceID, before it is added.
                oWorkProcessRes.gbLoadSub(oClientInfo, lWorkprocessID, oRs.Fields("ResourceID").lValue)
                WorkprocessResources.bAdd(oWorkProcessRes)
                oRs.MoveNext()
            End While
            oRs.Close()

            oRs = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessTimes", "WorkprocessID=" & lWorkprocessID)

            While Not oRs.EOF
                oWorkProcessTime = New WorkProcessTime
                If Not DynamicObjectTools.gbInit(oWorkProcessTime.oMember, oRs) Then GoTo ExitSub
                Call Me.WorkProcessTimes.bAdd(oWorkProcessTime)
                oRs.MoveNext()
            End While
            oRs.Close()

            oRs = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessCosts", "WorkprocessID=" & lWorkprocessID)

            While Not oRs.EOF
                oWorkProcessCost = New WorkProcessCost
                If Not DynamicObjectTools.gbInit(oWorkProcessCost.oMember, oRs) Then GoTo ExitSub
                Call Me.WorkProcessCosts.bAdd(oWorkProcessCost)
                oRs.MoveNext()
            End While
            oRs.Close()

            If Not Me.WorkProcessExternalProduction.gbLoad(oClientInfo, lWorkprocessID) Then GoTo ExitSub

            ' The snapshot is taken only once every table and the external production have loaded,
            ' so a partial load never becomes the diff baseline.
            msXMLLoadValues = sXml()
            gbLoad = True

ExitSub:
        Catch oEx As Exception
            gbLoad = False
            oClientInfo.LogSysEvent("Error in Workprocess.gbLoad: " & oEx.Message)
            ' The error is logged and rethrown, so callers such as the copy routine see the
            ' failure and can roll back.
            Throw oEx
        End Try
    End Function

    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        Call mbClear()

        msXMLLoadValues = "<tdWorkprocesses></tdWorkprocesses>"
        gbNew = True
    End Function

    Public Function gbSave(ByVal oClientInfo As ClientInfo, Optional ByVal bWithSubs As Boolean = False) As Boolean
        Dim sTableDefPath As String = ""
        Dim sFieldNames As String = ""
        Dim sFieldValues As String = ""
        Dim sErrors As String = ""
        Dim sSQLUpdate As String = ""

        Try
            Dim sSQL As String
            Dim sNewXML As String
            Dim lNewWorkprocessID As Integer

            ' The table definition file under the application path decides which properties map to
            ' columns for both insert and update.
            sTableDefPath = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\workprocesses\tableworkprocessesMain.xml"

            If lWorkprocessID = 0 Then
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sTableDefPath, sFieldNames, sFieldValues, sErrors) Then
                    ' The new ID is taken from glGetNextRecordID and written explicitly, and it is
                    ' stored on the object only if the insert affected a row.
                    lNewWorkprocessID = glGetNextRecordID(oClientInfo, "tdWorkprocesses")
                    sSQL = "INSERT INTO tdWorkprocesses(WorkprocessID," & sFieldNames & ") " & "VALUES(" & lNewWorkprocessID & "," & sFieldValues & ")"
                    If glDBExecute(oClientInfo, sSQL) > 0 Then
                        oMember.Prop("WorkprocessID") = lNewWorkprocessID
                        gbSave = True
                        ' Without subs the method leaves here, before the snapshot at the end is
                        ' refreshed.
                        If Not bWithSubs Then
                            gbSave = True
                            GoTo ExitSub
                        End If
                    Else
                        Call oClientInfo.LogSysEvent("Error saving Workprocess:Fields(" & sFieldNames & "):Values(" & sFieldValues & "):Errors(" & sErrors & ")")
                        Call oClientInfo.oErrors.bAdd(0, "Error saving Workprocess:Fields(" & sFieldNames & "):Values(" & sFieldValues & "):Errors(" & sErrors & ")", "", wfEnumErrorTypes.wfErrorTypeError)
                    End If
                Else
                    sErrors = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdWorkprocesses", sErrors)
                    Call oClientInfo.oErrors.bAdd(sErrors)
                End If
            Else
                ' The current state must be captured first, because gbLoad overwrites the members
                ' and resets msXMLLoadValues to the stored row, making the diff "database versus
                ' edits".
                sNewXML = sXml()
                Call gbLoad(oClientInfo, lWorkprocessID)
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sNewXML, sTableDefPath, sSQLUpdate, sErrors) Then
                    ' An empty update expression means no mapped field changed, which counts as
                    ' success with no database call.
                    If sSQLUpdate <> "" Then
                        If glDBUpdate(oClientInfo, "tdWorkprocesses", sSQLUpdate, "WorkprocessID=" & lWorkprocessID) > 0 Then
                            gbSave = True
                            If Not bWithSubs Then
                                gbSave = True
                                GoTo ExitSub
                            End If
                        Else
                            Call oClientInfo.LogSysEvent("Error saving Workprocess:Update(" & sSQLUpdate & "):Errors(" & sErrors & ")")
                            Call oClientInfo.oErrors.bAdd(0, "Error saving Workprocess:Update(" & sSQLUpdate & "):Errors(" & sErrors & ")", "", wfEnumErrorTypes.wfErrorTypeError)
                        End If
                    Else
                        gbSave = True
                    End If
                Else
                    ' Table-definition errors are turned into a readable message for oErrors
                    ' instead of being thrown.
                    sErrors = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdWorkprocesses", sErrors)
                    Call oClientInfo.oErrors.bAdd(sErrors)
                End If
            End If

            ' Runs after the main row, so lWorkprocessID already holds the ID from a fresh
            ' insert. Resources get that ID passed in, times and costs take it before they save.
            If bWithSubs Then
                For Each oItem As WorkProcessRes In WorkprocessResources
                    oItem.gbSave(oClientInfo, lWorkprocessID, , bWithSubs)
                Next
                For Each oItem As WorkProcessTime In Me.WorkProcessTimes
                    oItem.oMember.Prop("WorkProcessID") = lWorkprocessID
                    Call oItem.gbSave(oClientInfo)
                Next
                For Each oItem As WorkProcessCost In Me.WorkProcessCosts
                    oItem.oMember.Prop("WorkProcessID") = lWorkprocessID
                    Call oItem.gbSave(oClientInfo)
                Next
            End If
        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error saving Workprocess:" & oEx.Message)
            Call oClientInfo.oErrors.bAdd(0, "Error saving Workprocess:" & oEx.Message, "", wfEnumErrorTypes.wfErrorTypeError)
        End Try

        ' The snapshot is refreshed so the next save diffs against what was just written.
        msXMLLoadValues = sXml()

ExitSub:
    End Function

    ''' <summary>
    ''' Writes one element per property, with values XML-encoded. Subs are added only on request:
    ''' external production, costs, times, and then resources with their own subs.
    ''' </summary>
    Public Function sXml(Optional ByVal bWithSubs As Boolean = False) As String
        Dim oItem As DynamicObjectProperty
        Dim oEntry As WorkProcessCost
        Dim oResource As WorkProcessRes
        Dim oTime As WorkProcessTime
        Dim oXML As New FastString

        oXML.bAppend("<tdWorkprocesses>" & vbCrLf)

        For Each oItem In oMember
            Call oXML.bAppend("<" & oItem.sName & ">" & gsXMLEncode(oItem.vntValue) & "</" & oItem.sName & ">" & vbCrLf)
        Next

        If bWithSubs Then


            oXML.bAppend(WorkProcessExternalProduction.sXml)

            For Each oEntry In WorkProcessCosts
                oXML.bAppend(oEntry.sXml)
            Next

            For Each oTime In WorkProcessTimes
                oXML.bAppend(oTime.sXml)
            Next

            For Each oResource In WorkprocessResources
                oXML.bAppend(oResource.sXml(True))
            Next

        End If
        oXML.bAppend("</tdWorkprocesses>" & vbCrLf)

        sXml = oXML.sString
    End Function

    ''' <summary>
    ''' Resets only the resources collection and always returns True; times, costs, external
    ''' production and properties are left as they are.
    ''' </summary>
    Private Function mbClear() As Boolean
        mbClear = True
        moWorkProcessResources = Nothing
    End Function
End Class
