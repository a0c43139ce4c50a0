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
    End Class

End Namespace
