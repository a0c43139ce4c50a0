Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Document
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions

' 009 DocPermissions: a personal document folder (tsEntities DocumentGroupsPersonal, owned by its
' UserInitials) is open to its owner and to whom it is approved; its approvals pass on to a private
' document filed in it.
Public Class PersonalFoldersTests

    ''' <summary>
    ''' Creates two personal folders in tdDocumentGroupsPersonal, owned by the initials ADM and EMP,
    ''' plus a private document stored from the admin session, and then checks folder and document
    ''' access from the employee session. The order of the steps matters. The employee is first
    ''' refused the ADM folder. A read-only approval for EMP then opens that folder, but not with
    ''' PermAll. The document opens only after the folder's permissions are transferred to it. Rows
    ''' with the fixed IDs are deleted before the setup and again in Finally.
    ''' </summary>
    Private Const sAdmin As String = "wf00000000-0000-0000-0000-000000000001"
    Private Const sEmployee As String = "wf00000000-0000-0000-0000-000000000009"

    <Fact>
    Public Sub PersonalFolderIsOpenToItsOwnerAndAsFarAsApproved()
        Dim oAdmin = goSession(sAdmin)
        Dim oEmployee = goSession(sEmployee)
        Dim lEntityID = Entities.glGetEntityID(oAdmin, "DocumentGroupsPersonal")
        ' The filter on the folder entity keeps approvals of other entities that use the same item
        ' IDs.
        DataMethods2.glDBDelete(oAdmin, "tsSecItemApprovals", "ItemID BETWEEN 3609001 AND 3609002 AND EntityID=" & lEntityID)
        DataMethods2.glDBDelete(oAdmin, "tdDocumentGroupsPersonal", "GroupID BETWEEN 3609001 AND 3609002")
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tdDocumentGroupsPersonal (GroupID, UserInitials) VALUES (3609001, 'ADM'), (3609002, 'EMP')")
        Dim lPrivID = DocStorage.glStoreBinary(oAdmin, {3, 6}, "folder36")
        Dim lDocID = DocDocumentsT.glAddDocument(oAdmin, "folder36/note.txt", "Note 36", "text/plain", 0, 0, 0, lPrivateDocID:=lPrivID)
        Try
            Assert.False(DocPermissions.gbCheckFolderPermission(oEmployee, 3609001))
            Assert.True(DocPermissions.gbCheckFolderPermission(oEmployee, 3609002, DocPermissions.AccessRightsEnum.PermAll))

            ' This grants read-only access only, which is enough for the default check but not for
            ' PermAll.
            Assert.True(ItemApprovals.gbSetItemApproval(oAdmin, lEntityID, 3609001, Permissions.wfEnumPermissions.wfPermissionReadOnly, "EMP", 0))
            Assert.True(DocPermissions.gbCheckFolderPermission(oEmployee, 3609001))
            Assert.False(DocPermissions.gbCheckFolderPermission(oEmployee, 3609001, DocPermissions.AccessRightsEnum.PermAll))

            ' The document stays closed until the folder approvals are transferred to it.
            Assert.False(DocPermissions.gbCheckDocPermission(oEmployee, lDocID))
            Assert.True(DocPermissions.gbTransferFolderPermissions(oAdmin, lDocID, 3609001))
            Assert.True(DocPermissions.gbCheckDocPermission(oEmployee, lDocID))
        Finally
            DocDocumentsT.gbDeleteDocument(oAdmin, lDocID)
            ' The transfer leaves approvals under the Documents entity, keyed by the document ID,
            ' so they are removed separately.
            DataMethods2.glDBDelete(oAdmin, "tsSecItemApprovals", "ItemID=" & lDocID & " AND EntityID=" & Entities.glGetEntityID(oAdmin, "Documents"))
            DataMethods2.glDBDelete(oAdmin, "tsSecItemApprovals", "ItemID BETWEEN 3609001 AND 3609002 AND EntityID=" & lEntityID)
            DataMethods2.glDBDelete(oAdmin, "tdDocumentGroupsPersonal", "GroupID BETWEEN 3609001 AND 3609002")
        End Try
    End Sub
End Class
