Option Explicit On
Option Strict On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Permissions

''' <summary>
''' Shared permission checks for documents, document groups and personal folders. Each check
''' grants on ownership first and only then consults item approvals.
''' </summary>
Public Class DocPermissions

#Region "Permissions Enums, etc."

	''' <summary>
	''' These values come from wfEnumPermissions, so PermAll = 1 and PermRead = 3. Renumbering
	''' that enum changes them.
	''' </summary>
	Public Enum AccessRightsEnum
		PermAll = wfEnumPermissions.wfPermissionAllowed
		PermRead = wfEnumPermissions.wfPermissionReadOnly
	End Enum

	''' <summary>
	''' The approval calls below use Permissions.Permissions.wfEnumPermissions, not this enum.
	''' This one only supplies the AccessRightsEnum values.
	''' </summary>
	Public Enum wfEnumPermissions
		wfPermissionNone = 0
		wfPermissionAllowed = 1
		wfPermissionDenied = 2
		wfPermissionReadOnly = 3
	End Enum

#End Region

	' Document Access Permissions
	Public Shared Function gbCheckDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer, Optional ByVal sAccess As AccessRightsEnum = AccessRightsEnum.PermRead, Optional ByVal sUserInitials As String = "") As Boolean
		' Portal address and contact 0 mean no portal customer is being checked.
		Return gbCheckDocPermission(oClientInfo, lDocumentID, sAccess, sUserInitials, 0, 0)
	End Function
	Public Shared Function gbCheckDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer, ByVal sAccess As AccessRightsEnum, ByVal sUserInitials As String, ByVal lPortalAddressID As Integer, ByVal lPortalContactID As Integer) As Boolean
		' Sales order 0 selects the Document Center rule instead of the order-reference rule.
		Return gbCheckDocPermission(oClientInfo, lDocumentID, sAccess, sUserInitials, lPortalAddressID, lPortalContactID, 0)
	End Function

	''' <summary>
	''' Order matters. A non-private document is allowed at once. A private one is tried by
	''' portal customer or owner, and only then by approvals.
	''' </summary>
	Public Shared Function gbCheckDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer, ByVal sAccess As AccessRightsEnum, ByVal sUserInitials As String, ByVal lPortalAddressID As Integer, ByVal lPortalContactID As Integer, ByVal lPortalSalesOrderID As Integer) As Boolean

		Dim sCurrentUserInitials As String

		Dim lEntityID As Integer

		Dim bIsPrivate As Boolean

		lEntityID = Entities.glGetEntityID(oClientInfo, "Documents")

		bIsPrivate = DocDocumentsT.gbCheckDocIsPrivate(oClientInfo, lDocumentID)

		If bIsPrivate = False Then
			Return True		' Document is not private --> allow access
		End If

		' check if document is private then check if user has access for it
		' everything below here is only checked if the document is private
		If sUserInitials = "" Then
			' An empty sUserInitials falls back to the logged-in user, but only for the SHOP
			' and owner checks.
			sCurrentUserInitials = oClientInfo.oClientProperties.sCurrentUser
		Else
			sCurrentUserInitials = sUserInitials
		End If

		' Documents uploaded within the portal has Owner "SHOP". But the user uploading them is a different one.
		' Therefore the first check below fails and we have to check whether the right customer is logged in before we
		' grant permission based on this Owner yet.
		If sCurrentUserInitials.ToLower() = "shop" Then
			' With no portal address the SHOP user gets nothing here and goes on to the
			' approval check.
			If lPortalAddressID > 0 Then
				' Check customer for documents in PortalDocumentCenter only (where SalesOrderID = 0).
				' In Portal OrderOverview we just check for DocumentReference to Sales Order.
				If lPortalSalesOrderID = 0 Then
					' fdsDoc(0) and fdsDoc(1) are read by position in this column list, so
					' reordering the columns swaps address and contact. With no row (EOF) no
					' access is granted here and the check goes on to approvals.
					Dim fdsDoc As FastRecordset = DataMethods.gfrsGetFastRecordset(oClientInfo, "PortalAdressID, PortalContactID", "tdDocuments", "DocumentID=" & lDocumentID, "", "", wfEnumDataSources.wfDataSourceData)
					' PERMISSION granted
					If fdsDoc.EOF = False AndAlso fdsDoc(0).lValue > 0 Then
						If fdsDoc(0).lValue = lPortalAddressID Then
							Dim bDontCheckPortalContactPermission As Boolean = GeneralProperties.gbGetGeneralProperty(oClientInfo, "WebPortalDontCheckDocumentContactPermissions", False, 0, 0) ' to give access to documents uploaded by a different person from the same customer
							' Allow permission to contact within Document Center if the original uploader of the document was the same Aspnet user.
							' (Not if user was uploaded by the same customer through Sales Order Overview!)
							' If the exact Aspnet user uploaded the document, skip this test.
							If bDontCheckPortalContactPermission = True OrElse fdsDoc(1).lValue = 0 OrElse fdsDoc(1).lValue = lPortalContactID Then
								Return True
							End If
						End If
					End If
				Else
					Dim bCheck As Boolean
					' check if Sales Order has the Document being checked...
					bCheck = DataMethods.gbDBExists(oClientInfo, "1", "tdSalesOrders SO INNER JOIN tdDocumentReferences DR ON SO.OrderID = DR.ReferenceID AND DR.TypeID = 8 ", "SO.OrderID = " & lPortalSalesOrderID & " AND DR.DocumentID = " & lDocumentID & " AND SO.AddressID = " & lPortalAddressID, wfEnumDataSources.wfDataSourceData)
					If bCheck = True Then
						Return True
					End If
				End If
			End If
		Else
			' If a person is logged in check for ownership of the document provided the owner not shop
			Dim sCheckUserInitials As String
			' The UserName column of tdDocuments holds the owner's initials, which is why it
			' is compared with initials.
			sCheckUserInitials = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdDocuments", "DocumentID=" & lDocumentID, "", wfEnumDataSources.wfDataSourceData)
			If sCheckUserInitials = sCurrentUserInitials Then
				Return True
			End If
		End If

		' if owner is not the person to deal upon check access rights on document

		' check if the user has access to this document either as a normal user "READ" or as exclusive user "ALL"
		Select Case sAccess
			Case AccessRightsEnum.PermAll
				Return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lDocumentID, Permissions.Permissions.wfEnumPermissions.wfPermissionAllowed, sUserInitials, 0)
			Case AccessRightsEnum.PermRead
				Return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lDocumentID, Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly, sUserInitials, 0)
		End Select

		' Reached only when sAccess holds a value outside the two enum members.
		Return False

	End Function

	' Document Permission Functions
	Public Shared Function gbAddDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocID As Integer, ByVal wfPermission As Permissions.Permissions.wfEnumPermissions) As Boolean
		Return gbAddDocPermission(oClientInfo, lDocID, wfPermission, oClientInfo.oClientProperties.sCurrentUser)
	End Function
	Public Shared Function gbAddDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocID As Integer, ByVal wfPermission As Permissions.Permissions.wfEnumPermissions, ByVal sUserInitials As String) As Boolean

		Dim lEntityID As Integer
		Dim bResult As Boolean

		lEntityID = Entities.glGetEntityID(oClientInfo, "Documents")
		bResult = ItemApprovals.gbSetItemApproval(oClientInfo, lEntityID, lDocID, wfPermission, sUserInitials, 0)

		Return bResult

	End Function

	' Document Permission Functions
	Public Shared Function gbAddDocPermissionGroup(ByVal oClientInfo As ClientInfo, ByVal lDocID As Integer, ByVal wfPermission As Permissions.Permissions.wfEnumPermissions, ByVal sUserGroup As String) As Boolean

		Dim lEntityID As Integer
		Dim bResult As Boolean

		lEntityID = Entities.glGetEntityID(oClientInfo, "Documents")
		' Differs from gbAddDocPermission only in the last argument, -1 instead of 0, with a
		' group name in place of user initials.
		bResult = ItemApprovals.gbSetItemApproval(oClientInfo, lEntityID, lDocID, wfPermission, sUserGroup, -1)

		Return bResult

	End Function

	' Document Permission Functions
	Public Shared Function gbRemoveDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocID As Integer) As Boolean
		Return gbRemoveDocPermission(oClientInfo, lDocID, oClientInfo.oClientProperties.sCurrentUser)
	End Function
	Public Shared Function gbRemoveDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocID As Integer, ByVal sUserInitials As String) As Boolean

		Dim lEntityID As Integer
		Dim bResult As Boolean

		lEntityID = Entities.glGetEntityID(oClientInfo, "Documents")
		' Removes the approval entry of one user on one document. The short overload uses the
		' logged-in user.
		bResult = ItemApprovals.gbDeleteItemApproval(oClientInfo, lEntityID, lDocID, sUserInitials)

		Return bResult

	End Function


	' Group Permission Functions
	Public Shared Function gbCheckGroupPermission(ByVal oClientInfo As ClientInfo, ByVal sGroupName As String) As Boolean
		Return gbCheckGroupPermission(oClientInfo, sGroupName, AccessRightsEnum.PermRead, oClientInfo.oClientProperties.sCurrentUser)
	End Function
	Public Shared Function gbCheckGroupPermission(ByVal oClientInfo As ClientInfo, ByVal sGroupName As String, ByVal sAccess As AccessRightsEnum) As Boolean
		Return gbCheckGroupPermission(oClientInfo, sGroupName, sAccess, oClientInfo.oClientProperties.sCurrentUser)
	End Function
	Public Shared Function gbCheckGroupPermission(ByVal oClientInfo As ClientInfo, ByVal sGroupName As String, ByVal sAccess As AccessRightsEnum, ByVal sUserInitials As String) As Boolean

		Dim lEntityID As Integer
		Dim lGroupID As Integer
		Dim bResult As Boolean

		' Both lookups return 0 when the entity or group name is not found, and 0 is passed on
		' as the ID.
		lEntityID = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName=" & DataTools.gsStr2Sql("DocumentGroups"), 0, wfEnumDataSources.wfDataSourceData)
		lGroupID = DataMethods.glGetDBValue(oClientInfo, "GroupID", "tdDocumentGroups", "DocumentGroupName=" & DataTools.gsStr2Sql(sGroupName), 0, wfEnumDataSources.wfDataSourceData)

		Select Case sAccess
			Case AccessRightsEnum.PermAll
				bResult = ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lGroupID, Permissions.Permissions.wfEnumPermissions.wfPermissionAllowed, sUserInitials, 0)
			Case AccessRightsEnum.PermRead
				bResult = ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lGroupID, Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly, sUserInitials, 0)
		End Select

		' Stays False for any sAccess value outside the two enum members.
		Return bResult

	End Function

	' Folder Access Permissions
	Public Shared Function gbCheckFolderPermission(ByVal oClientInfo As ClientInfo, ByVal lFolderID As Integer) As Boolean
		Return gbCheckFolderPermission(oClientInfo, lFolderID, AccessRightsEnum.PermRead, oClientInfo.oClientProperties.sCurrentUser)
	End Function
	Public Shared Function gbCheckFolderPermission(ByVal oClientInfo As ClientInfo, ByVal lFolderID As Integer, ByVal sAccess As AccessRightsEnum) As Boolean
		Return gbCheckFolderPermission(oClientInfo, lFolderID, sAccess, oClientInfo.oClientProperties.sCurrentUser)
	End Function
	Public Shared Function gbCheckFolderPermission(ByVal oClientInfo As ClientInfo, ByVal lFolderID As Integer, ByVal sAccess As AccessRightsEnum, ByVal sUserInitials As String) As Boolean

		Dim sFolderOwnerInitials As String
		Dim lEntityID As Integer

		lEntityID = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName=" & DataTools.gsStr2Sql("DocumentGroupsPersonal"), 0, wfEnumDataSources.wfDataSourceData)

		' check first if current User is Folder Owner then allow access
		sFolderOwnerInitials = DataMethods.gsGetDBValue(oClientInfo, "UserInitials", "tdDocumentGroupsPersonal", "GroupID=" & lFolderID, "", wfEnumDataSources.wfDataSourceData)
		' The folder owner always has access, whatever access level is asked for.
		If sFolderOwnerInitials = sUserInitials Then
			Return True
		End If

		' if owner is not the person to deal upon check access rights on Folder

		' check first if user has approval entry on folder
		' if not check it he belongs to allowed UserGroup
		Select Case sAccess
			Case AccessRightsEnum.PermAll
				Return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lFolderID, Permissions.Permissions.wfEnumPermissions.wfPermissionAllowed, sUserInitials, 0)
			Case AccessRightsEnum.PermRead
				Return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lFolderID, Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly, sUserInitials, 0)
		End Select

		Return False

	End Function

	Public Shared Function gbDelPermUser(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sPermissionName As String) As Boolean
		Try

			' sPermissionName is converted to an integer and used as the DocumentID. This
			' deletes from tdDocumentPermissionUsers directly rather than through
			' ItemApprovals.
			DataMethods2.glDBDelete(oClientInfo, "tdDocumentPermissionUsers", " DocumentID=" & DataTypeFunctions.glCInt(sPermissionName) & " AND UserName=" & sUserName.gs2Sql)

			Return True
		Catch ex As Exception
			' Errors are logged and then rethrown, so callers still see the exception.
			oClientInfo.LogSysEvent("Error in gbDelPermUser: " & ex.Message)
			Throw ex
		End Try
	End Function

	Public Shared Function gsGetDocOwner(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As String
		Try
			Dim sUserInitials As String = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdDocuments", " DocumentID=" & lDocumentID, "", wfEnumDataSources.wfDataSourceData)
			' tsUsers is looked up by the initials stored as the document's UserName.
			Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", " UserInitials=" & sUserInitials.gs2Sql, "", wfEnumDataSources.wfDataSourceData)
			Dim sUserDesc As String = DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", " UserInitials=" & sUserInitials.gs2Sql, "", wfEnumDataSources.wfDataSourceData)

			' Result is "initials;name;description", for example "AB;UserName;UserDesc". A
			' user without a tsUsers row gives "AB;;". Fields are not escaped, so a ";" inside
			' a name shifts the fields.
			Return sUserInitials & ";" & sUserName & ";" & sUserDesc

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gsGetDocOwner: " & ex.Message)
			Throw ex
		End Try
	End Function

	Public Shared Function gsGetDocOwnerInitials(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As String
		Try
			Return DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdDocuments", " DocumentID=" & lDocumentID, "", wfEnumDataSources.wfDataSourceData)

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gsGetDocOwnerInitials: " & ex.Message)
			Throw ex
		End Try
	End Function

	Public Shared Function gsGetDocOwnerName(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As String
		Try
			Dim sUserInitials As String = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdDocuments", " DocumentID=" & lDocumentID, "", wfEnumDataSources.wfDataSourceData)
			Return DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", " UserInitials=" & sUserInitials.gs2Sql, "", wfEnumDataSources.wfDataSourceData)

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gsGetDocOwnerName: " & ex.Message)
			Throw ex
		End Try
	End Function

	Public Shared Function gsGetDocOwnerDesc(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As String
		Try
			Dim sUserInitials As String = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdDocuments", " DocumentID=" & lDocumentID, "", wfEnumDataSources.wfDataSourceData)
			Return DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", " UserInitials=" & sUserInitials.gs2Sql, "", wfEnumDataSources.wfDataSourceData)

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gsGetDocOwnerDesc: " & ex.Message)
			Throw ex
		End Try
	End Function

	Public Shared Function gbTransferFolderPermissions(ByVal oClientInfo As ClientInfo, ByVal lDocID As Integer, ByVal lFolderID As Integer) As Boolean
		' Only private documents receive folder approvals. For a public document False is
		' returned and nothing is changed, so False does not by itself mean the transfer
		' failed.
		If DocDocumentsT.gbCheckDocIsPrivate(oClientInfo, lDocID) Then
			Dim lParentEntityID As Integer = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName=" & DataTools.gsStr2Sql("DocumentGroupsPersonal"), 0, wfEnumDataSources.wfDataSourceData)
			Dim lChildEntityID As Integer = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName=" & DataTools.gsStr2Sql("Documents"), 0, wfEnumDataSources.wfDataSourceData)

			' Approvals of the personal folder are copied onto the document as the child item.
			Return ItemApprovals.gbTransferItemApprovals(oClientInfo, lParentEntityID, lFolderID, lChildEntityID, lDocID)
		Else
			Return False
		End If
	End Function

End Class
