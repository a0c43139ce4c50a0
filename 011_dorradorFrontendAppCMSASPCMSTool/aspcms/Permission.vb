Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

Namespace Global.dorrador.BusinessTasks.CMS.CMSPermissions

    ''' <summary>
    ''' Rights of web visitors on CMS objects (tdCMSUserRights: ObjectType, ObjectID,
    ''' PermissionGroup, Rights as a bit mask). An object without rows is open to everyone.
    ''' </summary>
    Public Class Permission
        Public Enum wfEmumCMSRights
            wfCMSReadRight = 1
            wfCMSRightRead = 1
            wfRightRead = 1
            View = 1
            wfInsert = 2
        End Enum

        Public Shared Function gbCheck(ByVal oInfo As ASPCMSInfo, ByVal lID As Integer, ByVal lObjectType As Integer, ByVal nRight As wfEmumCMSRights) As Boolean
            Dim oParams As New QueryParams("ID", lID)
            oParams.AddParam("Type", lObjectType)
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "PermissionGroup,Rights", "tdCMSUserRights", "ObjectID=@ID AND ObjectType=@Type", oParams)
            If rs.EOF Then Return True
            Dim sGroups As String = "," & oInfo.oCMSInfos.sProp("AccountPermissionGroups", "") & ","
            Do While Not rs.EOF
                If sGroups.Contains("," & rs("PermissionGroup").sValue & ",") AndAlso (rs("Rights").lValue And nRight) = nRight Then Return True
                rs.MoveNext()
            Loop
            Return False
        End Function

        ''' <summary>The permission groups of a visitor's contact (tdContacts.PermissionGroups); an address without a contact has none.</summary>
        Public Shared Function sGetPermissionGroupsAddress(ByVal oClientInfo As ClientInfo, ByVal lAddressID As Integer, ByVal lContactID As Integer) As String
            If lContactID = 0 Then Return ""
            Return DataMethods.gsGetDBValuePQ(oClientInfo, "PermissionGroups", "tdContacts", "ContactID=@ID", New QueryParams("ID", lContactID))
        End Function
    End Class

End Namespace
