Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.FrontendApp.ASPMailTools

' 064 dorrador.FrontendApp.ASPMailTools: read and delete permission on a mail folder (entity
' 9800) or on the folder of a mail, for a user without administrator rights.
Public Class MailFolderPermissionTests

    ''' <summary>
    ''' Unlike the other test files, this uses session …0009. The approvals inserted below go to
    ''' user EMP, and the folders belong to ADM or to nobody.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000009"

    ''' <summary>
    ''' Removes the folder row and every approval on entity 9800 for this folder before inserting it
    ''' again. A rerun therefore starts without an approval left by an earlier run, since the tests
    ''' leave their rows in place. An empty sOwner gives a folder with no owner.
    ''' </summary>
    Private Shared Sub mFolder(oClientInfo As ClientInfo, lFolderID As Integer, sOwner As String)
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=" & lFolderID)
        DataMethods2.glDBDelete(oClientInfo, "tsSecItemApprovals", "EntityID=9800 AND ItemID=" & lFolderID)
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,Owner) VALUES (" & lFolderID & ",'Inbox','" & sOwner & "')")
    End Sub

    <Fact>
    Public Sub MailOfAnotherUsersFolderNeedsAnApproval()
        Dim oClientInfo = goSession(sClientID)
        mFolder(oClientInfo, 9801, "ADM")
        ' Clears the mail row first so the insert with the fixed ID 98011 cannot collide with a
        ' row from an earlier run.
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "MailID=98011")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailInfos(MailID,FolderID) VALUES (98011,9801)")

        ' Folder 0 is passed, so the check has to reach folder 9801 through the mail's FolderID,
        ' and its owner ADM is not this user.
        Assert.NotEqual("OK", MailFolderPermission.gsCheckFolderPermission(oClientInfo, 0, 98011))
        ' Approval with permission 3 for EMP on folder 9801. The third test shows that 3 allows
        ' reading but not deleting.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecItemApprovals(ItemID,EntityID,UserName,UserType,Permission) VALUES (9801,9800,'EMP',0,3)")
        Assert.Equal("OK", MailFolderPermission.gsCheckFolderPermission(oClientInfo, 0, 98011))
    End Sub

    <Fact>
    Public Sub FolderWithoutOwnerMayBeReadButNotDeleted()
        Dim oClientInfo = goSession(sClientID)
        mFolder(oClientInfo, 9802, "")

        ' A folder with an empty owner is readable without any approval.
        Assert.Equal("OK", MailFolderPermission.gsCheckFolderPermission(oClientInfo, 9802, 0))
        Assert.NotEqual("OK", MailFolderPermission.gsCheckDeletePermission(oClientInfo, 9802, 0))
    End Sub

    <Fact>
    Public Sub ReadApprovalOnAnotherUsersFolderDoesNotAllowTheDelete()
        Dim oClientInfo = goSession(sClientID)
        mFolder(oClientInfo, 9803, "ADM")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecItemApprovals(ItemID,EntityID,UserName,UserType,Permission) VALUES (9803,9800,'EMP',0,3)")

        Assert.Equal("OK", MailFolderPermission.gsCheckFolderPermission(oClientInfo, 9803, 0))
        Assert.NotEqual("OK", MailFolderPermission.gsCheckDeletePermission(oClientInfo, 9803, 0))
        ' Lowering the approval's Permission from 3 to 1 is what turns the refused delete into OK.
        DataMethods2.glDBUpdate(oClientInfo, "tsSecItemApprovals", "Permission=1", "EntityID=9800 AND ItemID=9803")
        Assert.Equal("OK", MailFolderPermission.gsCheckDeletePermission(oClientInfo, 9803, 0))
    End Sub

End Class
