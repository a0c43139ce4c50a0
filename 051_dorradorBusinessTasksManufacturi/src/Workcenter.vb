' Keeps one workcenter's fields as named members of a lazily created dynamic object, which is
' filled from a row of tdWorkcenters, from an XML string, or with defaults for a new record. sXml
' serializes those members as XML, and gbInitFromXML reads that same element layout back. gbLoad
' and a successful gbSave store that XML in msXMLLoadValues as a snapshot. gbSave compares against
' that snapshot when it updates an existing row. A WorkcenterID of 0 makes gbSave insert a new row
' instead of updating.
Imports dorrador.Sys.Xml
Imports dorrador.Sys
Imports dorrador.Sys.Data

Public Class Workcenter
	Private moDynamic As Sys.Tools.DynamicObject
	Public msXMLLoadValues As String

	''' <summary>
	''' Access to public members.
	''' </summary>
	Public ReadOnly Property oMember As Sys.Tools.DynamicObject
		Get
			' Created on first access, so every property read and write, and the loop in sXml,
			' share one member set.
			If moDynamic Is Nothing Then moDynamic = New Sys.Tools.DynamicObject
			Return moDynamic
		End Get
	End Property

	''' <summary>
	''' Direktzugriff auf die ID des Arbeitsplatzes
	''' </summary>
	Public ReadOnly Property lWorkcenterID As Integer
		Get
			' Returns 0 after gbNew, which gbSave takes to mean the row does not exist yet.
			Return oMember.lProp("WorkcenterID")
		End Get
	End Property

	''' <summary>
	''' Each child element of the root becomes a member named after the element, holding its text.
	''' On a parse error the reason is logged and the result stays False. msXMLLoadValues is left
	''' unchanged here.
	''' </summary>
	Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, _
																ByVal sXmlWorkcenter As String) As Boolean

		Dim oNode As XmlNode
		Dim oInfo As Xml.XmlNode
		Dim sPropName As String

		mbClear()

		Dim oXML As New XmlDocument


		If oXML.loadXML(sXmlWorkcenter) = False Then
			oClientInfo.LogSysEvent(Tools.StringFunctions.vbCrLf & "Workcenter:gbInitFromXml " & oXML.parseError.reason & Tools.StringFunctions.vbCrLf)

		Else

			oInfo = oXML.documentElement

			For Each oNode In oInfo.childNodes

				sPropName = oNode.nodeName
				oMember.Prop(sPropName) = oNode.text

			Next

			gbInitFromXML = True

		End If

	End Function

	''' <summary>
	''' Arbeitsplatz laden
	''' </summary>
	Public Function gbLoad(ByVal oClientInfo As ClientInfo, _
												ByVal lWorkcenterID As Integer) As Boolean

		Dim oRs As Recordset
		Dim sMsg As String = ""

		Try

			mbClear()

			' A registered before-load handler can veto the load. Its message goes into the
			' client's error list and the function returns False.
			If Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Workcenter", "Load", lWorkcenterID, Me, sMsg) = False Then
				oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
				Exit Function
			End If

			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkcenters", "WorkcenterID=" & lWorkcenterID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

			' A missing row returns False without adding an error.
			If oRs.EOF Then
				Exit Function
			End If

			If DynamicObjectTools.gbInit(oMember, oRs) = False Then
				Exit Function
			End If

			' This snapshot is the baseline that gbSave's update branch passes to
			' gbBuildUpdateExpression.
			msXMLLoadValues = sXml()

			gbLoad = True

		Catch ex As Exception

			oClientInfo.LogSysEvent("Error in Workcenter.gbLoad: " & ex.Message)
			Throw ex

		End Try

	End Function


	Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean

		mbClear()

		oMember.Prop("CreationDate") = Date.Today
		oMember.Prop("CreationUser") = oClientInfo.oClientProperties.sCurrentUser

		oMember.Prop("WorkcenterID") = 0
		oMember.Prop("VariantID") = 0

		' After gbNew, WorkcenterID is 0, so gbSave takes the insert branch, which does not read
		' this snapshot.
		msXMLLoadValues = "<tdWorkcenter></tdWorkcenter>"

		gbNew = True

	End Function

	''' <summary>
	''' Die Save-Methode erstellt, wenn nötig gleichzeitig den Arbeitsplatz
	''' </summary>
	Public Function gbSave(ByVal oClientInfo As ClientInfo, _
													Optional ByVal lResourceID As Integer = 0) As Boolean

		Dim sMsg As String = ""
		Dim sFields As String = ""
		Dim sValues As String = ""
		Dim sErrors As String = ""
		Dim lWorkcenterID As Integer
		Dim lResourceType As Integer
		Dim oResource As Resources.Resource
		Dim sSql As String
		Dim sFilter As String
		Dim sUpdate As String
		Dim sFileName As String

		Try

			' Enable the use without ResourceID
			If lResourceID = 0 Then lResourceID = oMember.lProp("ResourceID")

			' This table definition file is handed to both the insert and the update expression
			' builders.
			sFileName = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\Workcenters\tableWorkcenters.xml"

			If Me.lWorkcenterID = 0 Then
				' Not yet Created

				' Check if the ResourceID is already set because otherwise it 
				' has to be created first.
				If lResourceID = 0 Then

					lResourceType = Resources.ToolFunctions.glCheckResourceTypeExisting(oClientInfo, "Arbeitsplatz", 0, True, "s")
					oResource = New Resources.Resource

					' The new resource is named from the number and the name, e.g.
					' WorkCenterNumber "WC10" and Name1 "Lathe" give "WC10 - Lathe".
					lResourceID = oResource.glCreateResource(oClientInfo, lResourceType, oMember.sProp("WorkCenterNumber") & " - " & oMember.sProp("Name1"), 0, 0)

				End If

				If Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sFileName, sFields, sValues, sErrors) Then

					' The ID is reserved before the insert. It and the ResourceID are placed ahead
					' of the generated column list.
					lWorkcenterID = RecordID.glGetNextRecordID(oClientInfo, "tdWorkcenters")
					sSql = "INSERT INTO tdWorkcenters(WorkcenterID,ResourceID," &
								 sFields & ") " &
								 "VALUES(" & lWorkcenterID & "," & lResourceID & "," &
								 sValues & ")"

					If Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0 Then

						' The members receive the new IDs only when the insert reports affected
						' rows, so a failed insert leaves WorkcenterID at 0.
						oMember.Prop("WorkcenterID") = lWorkcenterID
						oMember.Prop("ResourceID") = lResourceID

						gbSave = True

					Else

						oClientInfo.LogSysEvent("Error saving Workcenter:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
						oClientInfo.oErrors.bAdd(0, "Error saving Workcenter:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError)

					End If

				End If

			Else

				If Main.TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml(), sFileName, sUpdate, sErrors) Then

					' ResourceID is added on every update. For example, "Name1='X'" becomes
					' "Name1='X',ResourceID=5", and an empty change list becomes just
					' "ResourceID=5".
					If sUpdate <> "" Then sUpdate = sUpdate & ","
					sUpdate = sUpdate & "ResourceID=" & lResourceID

					sFilter = "WorkcenterID=" & Me.lWorkcenterID

					If Data.DataMethods2.glDBUpdate(oClientInfo, "tdWorkcenters", sUpdate, sFilter) > 0 Then

						gbSave = True

					Else

						oClientInfo.LogSysEvent("Error saving Workcenter:Update(" & sUpdate & "):Errors(" & sErrors & ")")
						oClientInfo.oErrors.bAdd(0, "Error saving Workcenter:Update(" & sUpdate & "):Errors(" & sErrors & ")", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError)

					End If

				End If

			End If

		Catch ex As Exception

			' Unlike gbLoad, which rethrows, exceptions here are logged and added to the errors,
			' and gbSave returns False.
			oClientInfo.LogSysEvent("Error saving Workcenter:" & ex.Message)
			oClientInfo.oErrors.bAdd(0, "Error saving Workcenter:" & ex.Message, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError)

		End Try

		' Runs only after a successful save, so the next update is diffed
		' against the members as last saved.
		If gbSave Then msXMLLoadValues = sXml()

	End Function

	''' <summary>
	''' Writes one element per member, with the value XML-encoded and each element on its own
	''' CRLF-terminated line, inside a tdWorkcenter root.
	''' </summary>
	Public Function sXml() As String

		Dim oProp As Tools.DynamicObjectProperty
		Dim oText As New Tools.FastString

		oText.bAppend("<tdWorkcenter>" & Tools.StringFunctions.vbCrLf)

		For Each oProp In oMember

			oText.bAppend("<" & oProp.sName & ">" & Xml.XmlFunctions.gsXMLEncode(oProp.vntValue) & "</" & oProp.sName & ">" & Tools.StringFunctions.vbCrLf)

		Next

		oText.bAppend("</tdWorkcenter>" & Tools.StringFunctions.vbCrLf)

		sXml = oText.sString

	End Function

	Private Function mbClear() As Boolean
		Return True
	End Function


End Class
