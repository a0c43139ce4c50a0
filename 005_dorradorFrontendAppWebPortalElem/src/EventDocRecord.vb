' Handles system events, and before the web portal emits a record from the "Documents" data source
' it can mark that record hidden. Filtering applies only when the portal parameter
' DocClause_ShowPrivate_<ElementID> is nonzero. Then documents with a PrivateDocID other than 0 or
' -1 are hidden when either the item permission check or gbCheckRights fails. Hiding is signalled
' through the HideRecord property of the data-source info passed in oParam. OnAfter and OnInfo do
' nothing.
Imports dorrador.FrontendApp.WebPortal.Base
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools


Public Class EventDocRecord
	Implements Main.ISysEvents2

	Public Sub OnBefore(ByVal oClientInfo As Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements Main.ISysEvents2.OnBefore
		Dim lTemplateID As Integer, lPortalID As Integer
		Dim sMailFooter As String = ""
		Dim lDocumentID As Integer, lShowPrivateDoc As Integer
		Dim oDataSourceInfo As DynamicObject
		Dim oPortalInfo As Base.PortalInfo
		Dim lDocID As Integer
		Dim oRS As Recordset
		Dim bSendMail As Boolean
		Dim lGroupID As Integer


		' Nested selects narrow the event to publisher "WebPortal", event "DataSourceRecord" and
		' parameter "Documents"; every other event is ignored.
		Select Case sPublisher

			Case "WebPortal" : Select Case sEventName

					Case "DataSourceRecord" : Select Case sParams
							Case "Documents"
								oDataSourceInfo = oParam
								If oDataSourceInfo Is Nothing Then Exit Sub

								oPortalInfo = oDataSourceInfo.oProp("PortalInfo")
								If oPortalInfo Is Nothing Then Exit Sub

								lTemplateID = oDataSourceInfo.lProp("ElementID", 0)

								' The parameter name is built per template: ElementID 42 reads
								' "DocClause_ShowPrivate_42". A zero result leaves every record
								' visible.
								lShowPrivateDoc = Toolfunctions.glGetWebPortalParam(oPortalInfo, "DocClause_ShowPrivate_" & lTemplateID)
								If lShowPrivateDoc <> 0 Then

									oRS = oDataSourceInfo.oProp("Recordset")
									If oRS Is Nothing OrElse oRS.EOF Then Exit Sub

									' The document ID comes from the WPParamField column of the
									' current row; a missing recordset or EOF exits first.
									lDocumentID = oRS("WPParamField").lValue

									Dim lPrivateDocID As Integer = glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" & lDocumentID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

									' PrivateDocID 0 or -1, including the 0 default for a missing
									' row, leaves the record visible.
									If lPrivateDocID = 0 Or lPrivateDocID = -1 Then
										Exit Sub
									End If

									'check permission
									If ItemApprovals.gbCheckItemPermission(oClientInfo, 6000, lDocumentID, Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly,
									oClientInfo.oClientProperties.sCurrentUser, 0) = False Then
										' Both checks must pass; the first failure sets HideRecord
										' and exits without touching bCancel.
										oDataSourceInfo.Prop("HideRecord") = True
										Exit Sub
									End If

									If Toolfunctions.gbCheckRights(oPortalInfo, lDocumentID, wfEnumRecordEntityIDs.wfDocuments) = False Then
										oDataSourceInfo.Prop("HideRecord") = True 'Do not display
										Exit Sub
									End If

								End If

						End Select

				End Select

		End Select
	End Sub

	''' <summary>
	''' Required by ISysEvents2 but empty, so nothing happens after records are processed.
	''' </summary>
	Public Sub OnAfter(ByVal oClientInfo As Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements Main.ISysEvents2.OnAfter

	End Sub

	Public Sub OnInfo(ByVal oClientInfo As Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements Main.ISysEvents2.OnInfo

	End Sub
End Class
