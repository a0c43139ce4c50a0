Imports dorrador.Sys.Data
Imports dorrador.FrontendSystem.AspTools

''' <summary>Mail folders (tdMailFolders) as tree nodes; Owner "*" marks the public folders.</summary>
Public Class MailEditor
    ''' <summary>Adds the folders of sOwner under sParentFolderID ("-1": the top folders) and their subfolders.</summary>
    Public Shared Function gbSetSubNodes(ByVal oClientInfo As ClientInfo, ByVal sParentKey As String, ByVal oNodes As AspTreeViewNodes, ByVal sParentFolderID As String, ByVal sOwner As String, ByVal sUserInitials As String) As Boolean
        Dim oParams As New QueryParams("Parent", If(sParentFolderID = "-1", 0, glCInt(sParentFolderID)))
        oParams.AddParam("Owner", sOwner)
        Dim rs As Recordset = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "MailFolderID,MailFolderName", "tdMailFolders", "ParentFolderID=@Parent AND Owner=@Owner AND InActive=0", oParams, "", "MailFolderName")
        Do While Not rs.EOF
            Dim oNode As AspTreeViewNode = oNodes.Add(rs("MailFolderID").sValue, rs("MailFolderName").sValue, True)
            gbSetSubNodes(oClientInfo, oNode.sID, oNode.Nodes, rs("MailFolderID").sValue, sOwner, sUserInitials)
            rs.MoveNext()
        Loop
        Return True
    End Function
End Class
