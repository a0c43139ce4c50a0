Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.CMS.CMSTools

    ''' <summary>Image groups (tdCMSImageGroups): one size shared by the images of a group.</summary>
    Public Class ImageGroups
        ''' <summary>The height and width attributes of an image of the group.</summary>
        Public Shared Function sGetHTML(ByVal oClientInfo As ClientInfo, ByVal lImageGroupID As Integer) As String
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "Height,Width", "tdCMSImageGroups", "ImageGroupID=@ID", New QueryParams("ID", lImageGroupID))
            If rs.EOF Then Return ""
            Return If(rs("Height").sValue = "", "", " height=""" & rs("Height").sValue & """") & If(rs("Width").sValue = "", "", " width=""" & rs("Width").sValue & """")
        End Function

        ''' <summary>
        ''' A product's image in the size of an image group (a product list's list mode): an img tag
        ''' whose source is the document's link and whose alt text is the product's description;
        ''' empty for a document that is not there.
        ''' </summary>
        Public Shared Function sGetHTML(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lDocumentID As Integer, ByVal lImageGroupID As Integer) As String
            Dim sSource As String = dorrador.Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, False, lDocumentID)
            If sSource = "" Then Return ""
            Return "<img src=""" & System.Web.HttpUtility.HtmlAttributeEncode(sSource) & """ alt=""" & System.Web.HttpUtility.HtmlAttributeEncode(dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "Products", lProductID)) & """" & sGetHTML(oClientInfo, lImageGroupID) & " />"
        End Function
    End Class

    ''' <summary>
    ''' Records of the CMS changed in this database (tdCMSChangeLog: EntityName, RecordID and
    ''' HasChanged), which a transfer import keeps: a listed record keeps its changed fields, one
    ''' with HasChanged set is left as it is.
    ''' </summary>
    Public Class ChangeLog
        Public Shared Function gbGetItemValues(ByVal oClientInfo As ClientInfo, ByVal lRecordID As Integer, ByVal sEntityName As String, ByRef bChanged As Boolean, ByRef bHasChanged As Boolean) As Boolean
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "HasChanged", "tdCMSChangeLog", "EntityName=@Entity AND RecordID=@ID", moParams(lRecordID, sEntityName))
            bChanged = Not rs.EOF
            bHasChanged = bChanged AndAlso rs("HasChanged").lValue <> 0
            Return True
        End Function

        ''' <summary>Sets the record's HasChanged flag, or with bRemove takes the record off the list.</summary>
        Public Shared Function gbSetHasChanged(ByVal oClientInfo As ClientInfo, ByVal lRecordID As Integer, ByVal sEntityName As String, ByVal bHasChanged As Boolean, ByVal bRemove As Boolean) As Boolean
            Dim oParams As QueryParams = moParams(lRecordID, sEntityName)
            If bRemove Then
                DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdCMSChangeLog WHERE EntityName=@Entity AND RecordID=@ID", oParams)
            Else
                oParams.AddParam("HasChanged", If(bHasChanged, -1, 0))
                DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdCMSChangeLog SET HasChanged=@HasChanged WHERE EntityName=@Entity AND RecordID=@ID", oParams)
            End If
            Return True
        End Function

        Private Shared Function moParams(ByVal lRecordID As Integer, ByVal sEntityName As String) As QueryParams
            Dim oParams As New QueryParams("ID", lRecordID)
            oParams.AddParam("Entity", sEntityName)
            Return oParams
        End Function
    End Class

End Namespace
