' Holds one work process cost record as a dynamic property bag and stores it in the
' tdWorkProcessCosts table. Values come in through gbInitFromXML or by direct oMember assignment,
' and sXml writes them back out in the same flat element format. gbSave chooses insert or update
' from WorkProcessCostID: zero means an insert with a newly drawn ID. Otherwise it builds an
' update expression by comparing msXMLLoadValues, the snapshot of the last known stored state,
' with the current sXml. Callers set that snapshot through gbNew or by assigning the public field
' directly.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Xml


Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataMethods

#If Not cDiscoveryDebug = 1 Then
Imports dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData
Imports dorrador.BusinessTasks.Base.Updates
#End If

Public Class WorkProcessCost

#Region "       Dynamic-Properties"
	Private moDynamic As DynamicObject
	''' <summary>
	''' Created lazily on first access, so every other member can use oMember without a separate
	''' initialization step.
	''' </summary>
	Public ReadOnly Property oMember As DynamicObject
		Get
			If moDynamic Is Nothing Then moDynamic = New dorrador.Sys.Tools.DynamicObject
			oMember = moDynamic
		End Get
	End Property
#End Region

#Region "       Public-Methodes"
	''' <summary>
	''' Snapshot of the XML last treated as stored. gbSave compares the current sXml against it to
	''' find changed columns, and refreshes it after a successful update.
	''' </summary>
	Public msXMLLoadValues As String

	Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
		Call mbClear()
		gbNew = True
		' An empty root element in the shape sXml produces, meaning no stored values yet.
		msXMLLoadValues = "<tdWorkProcessCosts></tdWorkProcessCosts>"
	End Function

	Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, _
	 ByVal sXmlWorkProcessCost As String) As Boolean
		Call mbClear()
		Dim oXML As New XmlDocument
		' On a parse failure the reason is logged and the function returns False, with the
		' properties already cleared.
		If Not oXML.loadXML(sXmlWorkProcessCost) Then
			oClientInfo.LogSysEvent(vbCrLf & "WorkprocessCost:gbInitFromXml " & oXML.parseError.reason & vbCrLf)
		Else
			Dim oNode, oParent As XmlNode
			oParent = oXML.documentElement
			Dim sPropName As String
			' Each direct child of the root element becomes a property named after the element and
			' holding its text. msXMLLoadValues is left untouched here.
			For Each oNode In oParent.childNodes
				sPropName = oNode.nodeName
				oMember.Prop(sPropName) = oNode.text
			Next

			gbInitFromXML = True
		End If
	End Function

	Public Function sXml() As String
		Dim oFastString As New FastString
		Dim oProp As DynamicObjectProperty
		oFastString.bAppend("<tdWorkProcessCosts>" & vbCrLf)

		' Values are XML-encoded but names are written as they stand, each element on its own
		' CRLF-terminated line. For example, a WorkProcessCostID of 7 gives
		' "<WorkProcessCostID>7</WorkProcessCostID>".
		For Each oProp In Me.oMember
			oFastString.bAppend("<" & oProp.sName & ">" & gsXMLEncode(oProp.vntValue) & "</" & oProp.sName & ">" & vbCrLf)
		Next

		oFastString.bAppend("</tdWorkProcessCosts>" & vbCrLf)
		sXml = oFastString.sString
	End Function
#End Region

#Region "       Dynamic-Properties-Read-Only"
	Public ReadOnly Property lWorkProcessID As Integer
		Get
			lWorkProcessID = oMember.lProp("WorkProcessID")
		End Get
	End Property

	Public ReadOnly Property lWorkProcessCostID As Integer
		Get
			lWorkProcessCostID = oMember.lProp("WorkProcessCostID")
		End Get
	End Property

#End Region

#Region "       Public-Methodes"

	Public Function gbSave(ByVal oClientInfo As ClientInfo) As Boolean
		Dim sSQL As String
		Dim sFields As String = ""
		Dim sValues As String = ""
		Dim sErrors As String = ""
		Dim lCostID As Integer = oMember.lProp("WorkProcessCostID")
		' Captured before the Try because lCostID is overwritten with a new ID below. The Catch
		' uses bNew to undo that assignment.
		Dim bNew As Boolean = (lCostID = 0)
		Try
			' Generate Update or Insert SQL-String
			Dim sTableXMLPath As String = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\workprocesses\tableworkprocesscosts.xml"
			If lCostID = 0 Then
				' The ID is drawn and written into the property before sXml is built, so the
				' INSERT includes it.
				lCostID = RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcessCosts")
				oMember.Prop("WorkProcessCostID") = lCostID
				If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sTableXMLPath, sFields, sValues, sErrors) Then
					sSQL = "INSERT INTO tdWorkProcessCosts(" & sFields & ") VALUES(" & sValues & ")"
					If glDBExecute(oClientInfo, sSQL) > 0 Then
						gbSave = True
					Else
						oClientInfo.LogSysEvent("Error saving WorkProcessCost:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
						oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessCost:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", 1)
					End If
				Else
					sErrors = gsGetUpdateErrorMessage(oClientInfo, "tdWorkProcessCosts", sErrors)
					oClientInfo.oErrors.bAdd(sErrors)
				End If
				' Resets the ID on any failed insert, so the next call takes the insert path again
				' and draws a fresh ID.
				If Not gbSave Then oMember.Prop("WorkProcessCostID") = 0
			Else
				' Compares the snapshot with the current XML against the table definition file.
				' sValues comes back empty when nothing differs.
				If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml, sTableXMLPath, sValues, sErrors) Then
					If sValues <> "" Then
						' The update is keyed by WorkProcessCostID and counts as a success only if
						' at least one row is affected. The snapshot then follows the saved state.
						If glDBUpdate(oClientInfo, "tdWorkProcessCosts", sValues, "WorkProcessCostID=" & lCostID) > 0 Then
							gbSave = True
							msXMLLoadValues = sXml
						Else
							oClientInfo.LogSysEvent("Error saving WorkProcessCost:Update(" & sValues & "):Errors(" & sErrors & ")")
							oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessCost:Update(" & sValues & "):Errors(" & sErrors & ")", "", 1)
						End If
					Else
						' No changed columns counts as success without touching the database.
						gbSave = True
					End If
				Else
					sErrors = gsGetUpdateErrorMessage(oClientInfo, "tdWorkProcessCosts", sErrors)
					oClientInfo.oErrors.bAdd(sErrors)
				End If
			End If
		Catch Exception As Exception
			' Exceptions are reported through the log and oErrors instead of being rethrown, so
			' callers only see False.
			If bNew Then oMember.Prop("WorkProcessCostID") = 0
			oClientInfo.LogSysEvent("Error saving WorkProcessCost:" & Exception.Message)
			oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessCost:" & Exception.Message, "", 1)
		End Try

	End Function

#End Region

#Region "       Private-Methodes"
	Private Function mbClear() As Boolean
		' moDynamic may still be Nothing here; the next oMember access creates it.
		If Not moDynamic Is Nothing Then moDynamic.gbClear()
		mbClear = True
	End Function
#End Region

End Class
