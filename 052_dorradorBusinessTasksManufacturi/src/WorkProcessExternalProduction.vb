' Holds the single external production record of a work process as a dynamic property bag and
' moves it between XML, memory and the tdWorkProcessExternalProduction table. gbLoad reads the row
' for a work process ID and records it in msXMLLoadValues, the snapshot that gbSave compares
' against to build column updates. gbSave stamps the work process ID and decides between insert
' and update by whether a row for that ID already exists. On update it reloads the stored row to
' refresh the snapshot before comparing. gbInitFromXML and sXml convert between the flat element
' format and the properties.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Xml

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataMethods

Public Class WorkProcessExternalProduction

#Region "       Dynamic-Properties"
	Private moDynamic As DynamicObject
	''' <summary>
	''' Created lazily on first access, so every other member can rely on oMember.
	''' </summary>
	Public ReadOnly Property oMember As DynamicObject
		Get
			If moDynamic Is Nothing Then moDynamic = New dorrador.Sys.Tools.DynamicObject
			oMember = moDynamic
		End Get
	End Property
#End Region

#Region "       Dynamic-Properties-Read-Only"
	Public ReadOnly Property lWorkProcessID As Integer
		Get
			lWorkProcessID = oMember.lProp("WorkProcessID")
		End Get
	End Property

	Public ReadOnly Property lProductID As Integer
		Get
			lProductID = oMember.lProp("ProductID")
		End Get
	End Property
#End Region

#Region "       Public-Methodes"
	Public msXMLLoadValues As String

	Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
		Call mbClear()
		gbNew = True
		' An empty root element serves as the snapshot for a record not yet read from the
		' database.
		msXMLLoadValues = "<tdWorkProcessExternalProduction></tdWorkProcessExternalProduction>"
	End Function

	Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlWorkProcessExtProd As String) As Boolean
		' //////////////////////////////////////////////////////////////
		' Funktion:		Laden einer WorkProcessExtProd Instanz
		' Parameter:	sXmlWorkProcessExtProd - ein Xml-String der die WorkProcessExtProd Instanz abbildet
		' Rückgabe:		Erfolg der Operation
		' //////////////////////////////////////////////////////////////
		Call mbClear()
		Dim oXML As New XmlDocument
		' A parse failure logs the reason and returns False, with the properties already cleared.
		If Not oXML.loadXML(sXmlWorkProcessExtProd) Then
			oClientInfo.LogSysEvent(vbCrLf & "WorkprocessRes:gbInitFromXml " & oXML.parseError.reason & vbCrLf)
		Else
			Dim oNode, oParent As XmlNode
			oParent = oXML.documentElement
			Dim sPropName As String
			' Each direct child of the root becomes a property of the same name holding the
			' element text. The snapshot is not changed here.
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
		oFastString.bAppend("<tdWorkProcessExternalProduction>" & vbCrLf)

		For Each oProp In Me.oMember
			oFastString.bAppend("<" & oProp.sName & ">" & gsXMLEncode(oProp.vntValue) & "</" & oProp.sName & ">" & vbCrLf)
		Next

		oFastString.bAppend("</tdWorkProcessExternalProduction>" & vbCrLf)
		sXml = oFastString.sString
	End Function

	Public Function gbLoad(ByVal oClientInfo As ClientInfo, _
	ByVal lWorkprocessID As Integer) _
	As Boolean
		' //////////////////////////////////////////////////////////////
		' Funktion:		      Laden eines WorkprocessExternalProduction Members
		' Parameter:	      lWorkprocessID - es wird nur 1 WorkprocessExternalProduction pro Arbeitsgang unterstützt.
		' Rückgabe:		      Erfolg der Operation
		' //////////////////////////////////////////////////////////////
		Dim oRS As Recordset
		Dim sLoadXml As String = ""

		Try
			mbClear()

			' The row is selected by WorkprocessID, and only the current row of the recordset is
			' used, matching one record per work process.
			oRS = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessExternalProduction", _
			"WorkprocessID=" & lWorkprocessID, , , wfEnumDataSources.wfDataSourceData)
			' When no row exists, the properties stay empty and the call still returns True, with
			' the snapshot set to an empty root element.
			If Not oRS.EOF Then
				'alle Properties setzen
				If Not DynamicObjectTools.gbInit(oMember, oRS) Then
					' Returns False and leaves the previous snapshot in place.
					Exit Function
				End If
			End If

			' The snapshot is taken from the serialized properties, so it has the same format as
			' the XML that gbSave compares against it.
			msXMLLoadValues = sXml()

			gbLoad = True

		Catch Exception As Exception
			gbLoad = False
			oClientInfo.LogSysEvent("Error in Workprocess.gbLoad: " & Exception.Message)
			' Unlike gbSave, this method logs the exception and then rethrows it, with the result
			' False.
			Throw Exception
		End Try

	End Function


	Public Function gbSave(ByVal oClientInfo As ClientInfo, ByVal lWorkProcessID As Long) As Boolean
		Dim sSQL As String
		Dim sFields As String = ""
		Dim sValues As String = ""
		Dim sErrors As String = ""

		Dim blnInsert As Boolean

		' Written first so that the existence test, the INSERT, and the Me.lWorkProcessID read in
		' the update path all use this value.
		oMember.Prop("WorkProcessID") = lWorkProcessID

		' Insert versus update is decided by whether the row exists in the database, not by any
		' in-memory ID.
		blnInsert = Not gbDBExists(oClientInfo, "WorkProcessID", "tdWorkProcessExternalProduction", "WorkProcessID=" & lWorkProcessID, wfEnumDataSources.wfDataSourceData)

		Try
			' Generate Update or Insert SQL-String
			Dim sTableXMLPath As String = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\workprocesses\tableworkprocessexternalproduction.xml"
			If blnInsert Then
				' A missing or empty ProductID is stored as 0 before the insert expression is
				' built.
				If oMember.sProp("ProductID","") = "" Then
					oMember.Prop("ProductID") = 0
				End If
				If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sTableXMLPath, sFields, sValues, sErrors) Then
					sSQL = "INSERT INTO tdWorkProcessExternalProduction(" & sFields & ") VALUES(" & sValues & ")"
					If glDBExecute(oClientInfo, sSQL) > 0 Then
						gbSave = True
					Else
						oClientInfo.LogSysEvent("Error saving WorkProcessExtProd:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
						oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessExtProd:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", 1)
						gbSave = False
					End If
				Else
					oClientInfo.LogSysEvent("Error saving WorkProcessExtProd:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
					oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessExtProd:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", 1)
					gbSave = False
				End If
			Else
				' The pending values are kept aside because gbLoad below clears the properties.
				Dim swXmlTosave As String = sXml
				' Reloading refreshes msXMLLoadValues from the stored row, so the comparison
				' reflects the database rather than an older snapshot. An exception here falls
				' through to the Catch.
				gbLoad(oClientInfo, Me.lWorkProcessID)
				' Restores the pending values. Because gbInitFromXML clears first, the properties
				' become exactly those in swXmlTosave.
				gbInitFromXML(oClientInfo, swXmlTosave)
				If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, swXmlTosave, sTableXMLPath, sValues, sErrors) Then
					If sValues <> "" Then
						' The update is keyed by WorkProcessID and counts as a success only if at
						' least one row is affected.
						If glDBUpdate(oClientInfo, "tdWorkProcessExternalProduction", sValues, "WorkProcessID=" & lWorkProcessID) > 0 Then
							gbSave = True
						Else
							oClientInfo.LogSysEvent("Error saving WorkProcessExtProd:Update(" & sValues & "):Errors(" & sErrors & ")")
							oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessExtProd:Update(" & sValues & "):Errors(" & sErrors & ")", "", 1)
							gbSave = False
						End If
					Else
						' No differing columns counts as success without a database write.
						gbSave = True
					End If
				Else
					oClientInfo.LogSysEvent("Error saving WorkProcessExtProd:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
					oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessExtProd:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", 1)
					gbSave = False
				End If
			End If
		Catch Exception As Exception
			' Errors are reported through the log and oErrors, not rethrown, so the caller sees
			' False.
			oClientInfo.LogSysEvent("Error saving WorkProcessExtProd:" & Exception.Message)
			oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessExtProd:" & Exception.Message, "", 1)
			gbSave = False
		End Try

		' Runs after every path, including failed saves, setting the snapshot to the current
		' in-memory values.
		msXMLLoadValues = sXml
	End Function

#End Region

#Region "       Private-Methodes"

	Private Function mbClear() As Boolean
		' Clears any existing properties. If no object exists yet, the next oMember access creates
		' one.
		If Not moDynamic Is Nothing Then moDynamic.gbClear()
		mbClear = True
	End Function

#End Region

End Class
