''' <summary>
''' Sets up the mobile site area of the CMS from a transfer template and manages default read and
''' change rights on its site groups. gbImportFirst looks up the named template, makes sure a target
''' site group exists, runs CMSTransfer.ImportSiteGroup into it and records the result in
''' tdCMSTransferTemplates. For the template named "MBM" it also copies start-site and login IDs
''' from the exported XML into tdCMSGeneralProperties. The two permission methods work under the
''' TargetSiteGroupID stored for "MBM", so they change nothing until that import has recorded a
''' target group. Failures add translated messages to oclientinfo.oErrors and return False.
''' </summary>
Public Class MBMFunctions
    Public Shared Function gbImportFirst(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal sTransferTemplateName As String) As Boolean
        Dim bSetSiteLogin As Boolean
        Dim sErrMessage As String = ""

        ' The source template row is read from tsCMSTransferTemplates, while the stored IDs below
        ' come from tdCMSTransferTemplates. osgrec stays open and supplies the description,
        ' template names and VersionID used in later steps.
        Dim osgrec As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tsCMSTransferTemplates", "TransferTemplateName=" & Sys.Data.DataTools.gsStr2Sql(sTransferTemplateName), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' If no source template has this name, nothing is created or imported.
        If osgrec.EOF = True Then
            sErrMessage = Sys.Main.Dictionary.gsTranslate(oclientinfo, "Diese Version unterstützt den Mobile Business Manager nicht.")
            oclientinfo.oErrors.bAdd(sErrMessage)
            Return False
        End If
        ' Both values come from the local tdCMSTransferTemplates row for this name. A 0 here means
        ' that row or its target group is not set yet, and the branches below create them.
        Dim lTransferTemplateID As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TransferTemplateID", "tdCMSTransferTemplates", "TransferTemplateName=" & Sys.Data.DataTools.gsStr2Sql(sTransferTemplateName))
        Dim lSiteGroupID As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TargetSiteGroupID", "tdCMSTransferTemplates", "TransferTemplateName=" & Sys.Data.DataTools.gsStr2Sql(sTransferTemplateName))
        ' Without a target group one is created first, because the import needs a real SiteGroupID
        ' to import into.
        If lSiteGroupID = 0 Then
            ' The new ID is taken before the INSERT and is reused for the tree insert, the import
            ' and the TargetSiteGroupID stored at the end.
            lSiteGroupID = Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdCMSSiteGroups")
            Dim sSql As String = "INSERT tdCMSSiteGroups(SiteGroupID,SiteGroupDesc) VALUES($1$,$2$)"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lSiteGroupID)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", Sys.Data.DataTools.gsStr2Sql(osgrec.Item("TransferTemplateDesc").sValue))
            If Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql) = 0 Then
                sErrMessage = Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die benötigte Seitengruppe konnte nicht angelegt werden.")
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return False
            End If
            ' The new group is placed in the group tree under parent "0". If that fails, the row
            ' from the INSERT above stays in place, and both the tree error text and the
            ' translated message are added to oErrors.
            If BusinessTasks.Base.General.GroupTreesT.gbInsertGroupTree(oclientinfo, "CMSSiteGroups", "0", lSiteGroupID, 3, sErrMessage) = False Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                sErrMessage = Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die benötigte Seitengruppe konnte nicht in die Hierarch eingefügt werden.")
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return False
            End If

        End If
        Dim oimpl As New CMSTransfer.ImportSiteGroup
        ' The import runs into lSiteGroupID using the TemplateName and TemplateBaseName of the
        ' source row. oimpl is kept afterwards because its gsGetMappingID is used below to map
        ' exported IDs.
        If oimpl.bExecute(oclientinfo, lSiteGroupID, osgrec.Item("TemplateName").sValue, osgrec.Item("TemplateBaseName").sValue) = False Then
            sErrMessage = Sys.Main.Dictionary.gsTranslate(oclientinfo, "Der Mobile Business Manager konnte nicht importiert werden.")
            oclientinfo.oErrors.bAdd(sErrMessage)
            Return False
        End If
        ' The INSERT writes only the key, the name and zero defaults, because the update that
        ' follows fills in every other field for both new and existing rows.
        If lTransferTemplateID = 0 Then
            Dim sSql As String = "INSERT tdCMSTransferTemplates(TransferTemplateID,TransferTemplateName,VersionID,UseAutoImport) VALUES($1$," & Sys.Data.DataTools.gsStr2Sql(sTransferTemplateName) & ",0,0)"
            ' The SQL text is built before the ID is fetched, and the $1$ placeholder is only
            ' replaced once the ID is known.
            lTransferTemplateID = Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdCMSTransferTemplates")
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", CStr(lTransferTemplateID))
            Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
        End If
        ' The local row is stamped with the imported VersionID, both template names, the current
        ' time and the target group. Running this step on every import keeps the row in line with
        ' the latest import.
        Sys.Data.DataMethods2.glDBUpdate(oclientinfo, "tdCMSTransferTemplates", "VersionID=" & osgrec.Item("VersionID").lValue & ",TemplateBaseName=" & Sys.Data.DataTools.gsStr2Sql(osgrec.Item("TemplateBaseName").sValue) & ",TemplateName=" & Sys.Data.DataTools.gsStr2Sql(osgrec.Item("TemplateName").sValue) & ",ImportDate=" & Sys.Data.DataTools.gsDate2Sql(Date.Now) & ",TargetSiteGroupID=" & lSiteGroupID, "TransferTemplateName=" & Sys.Data.DataTools.gsStr2Sql(sTransferTemplateName))
        ' Only the "MBM" template carries mobile start and login settings, so every other name is
        ' done at this point.
        If sTransferTemplateName = "MBM" Then
            Dim sSql As String
            Dim loxml As New Sys.Xml.XmlDocument

            ' The settings come from the export.xml shipped under the application path, not from
            ' the database.
            loxml.Load(oclientinfo.sAppPath & "\Template\CMS\System\SiteGroups\MBM\export.xml")
            ' Each of the four settings follows the same pattern: delete the existing property
            ' row, then insert a new one only if the node holds a non-zero number. A node with "0"
            ' therefore clears the property, and a missing node leaves it unchanged.
            Dim loxmlNode As Sys.Xml.XmlNode = loxml.selectSingleNode("//CMSMainInfo/CMSGeneral/MobileStartSiteID")
            If Not loxmlNode Is Nothing Then
                Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSGeneralProperties", "CMSID=1 and PropertyName='MobileStartSiteID'")
                If Sys.Tools.DataTypeFunctions.glCInt(loxmlNode.Text) <> 0 Then
                    ' The ID from the export file is passed through the importer's mapping for
                    ' tdCMSSites before it is stored, and then converted with glCInt.
                    Dim lSiteID As String = oimpl.gsGetMappingID(oclientinfo, "tdCMSSites", "SiteID", loxmlNode.Text, True)
                    sSql = "INSERT tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'MobileStartSiteID',$1$)"
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", Sys.Tools.DataTypeFunctions.glCInt(lSiteID))
                    Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
                    bSetSiteLogin = True
                End If
            End If
            ' This block sets bSetSiteLogin back to False. Example: MobileStartSiteID=5 and
            ' MobileStartSiteGroupID=7, with neither login node non-zero, ends with False and the
            ' error below.
            loxmlNode = loxml.selectSingleNode("//CMSMainInfo/CMSGeneral/MobileStartSiteGroupID")
            If Not loxmlNode Is Nothing Then
                Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSGeneralProperties", "CMSID=1 and PropertyName='MobileStartSiteGroupID'")
                If Sys.Tools.DataTypeFunctions.glCInt(loxmlNode.Text) <> 0 Then
                    Dim lSiteID As String = oimpl.gsGetMappingID(oclientinfo, "tdCMSSiteGroups", "SiteGroupID", loxmlNode.Text, True)
                    sSql = "INSERT tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'MobileStartSiteGroupID',$1$)"
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", Sys.Tools.DataTypeFunctions.glCInt(lSiteID))
                    Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
                    bSetSiteLogin = False
                End If
            End If
            ' The two login settings run last, so a non-zero value in either one sets
            ' bSetSiteLogin to True again, whatever the start-site blocks decided.
            loxmlNode = loxml.selectSingleNode("//CMSMainInfo/CMSGeneral/MBMSiteLogin")
            If Not loxmlNode Is Nothing Then
                Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSGeneralProperties", "CMSID=1 and PropertyName='MBMSiteLogin'")
                If Sys.Tools.DataTypeFunctions.glCInt(loxmlNode.Text) <> 0 Then
                    Dim lSiteID As String = oimpl.gsGetMappingID(oclientinfo, "tdCMSSites", "SiteID", loxmlNode.Text, True)
                    sSql = "INSERT tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'MBMSiteLogin',$1$)"
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", Sys.Tools.DataTypeFunctions.glCInt(lSiteID))
                    Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
                    bSetSiteLogin = True
                End If
            End If
            loxmlNode = loxml.selectSingleNode("//CMSMainInfo/CMSGeneral/MBMSiteGroupLogin")
            If Not loxmlNode Is Nothing Then
                Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSGeneralProperties", "CMSID=1 and PropertyName='MBMSiteGroupLogin'")
                If Sys.Tools.DataTypeFunctions.glCInt(loxmlNode.Text) <> 0 Then
                    Dim lSiteID As String = oimpl.gsGetMappingID(oclientinfo, "tdCMSSiteGroups", "SiteID", loxmlNode.Text, True)
                    sSql = "INSERT tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'MBMSiteGroupLogin',$1$)"
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", Sys.Tools.DataTypeFunctions.glCInt(lSiteID))
                    Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
                    bSetSiteLogin = True
                End If
            End If
            ' The import and all property writes above are already committed when this error is
            ' returned.
            If bSetSiteLogin = False Then
                sErrMessage = Sys.Main.Dictionary.gsTranslate(oclientinfo, "Es wurde keine mobile Startseite gefunden.")
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return False
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Deletes the rights rows of both the default and the turnover permission group on every site
    ''' group below the MBM target group. It always returns True, including when there is no target
    ''' group or tree.
    ''' </summary>
    Public Shared Function gbClearDefaultPermissionGroup(ByVal oclientinfo As Sys.Data.ClientInfo) As Boolean
        Dim lPermissionGroup As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName='MBMTurnoverPermissionGroup'")
        Dim lDefaultPermissionGroup As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName='MBMDefaultPermissionGroup'")
        Dim lSiteGroupID As Integer
        lSiteGroupID = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TargetSiteGroupID", "tdCMSTransferTemplates", "TransferTemplateName='MBM'")
        If lSiteGroupID = 0 Then Return True
        Dim sParentGroupTree As String
        sParentGroupTree = Sys.Data.DataMethods.gsGetDBValue(oclientinfo, "SitegroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lSiteGroupID)
        If sParentGroupTree = "" Then Return True

        ' In the LIKE pattern each "_" matches exactly one character, so only descendants are
        ' returned, never the parent itself. Example: tree "0001" matches "00010002" and
        ' "000100020005" but not "0001".
        Dim osgrec As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "SiteGroupID", "tdCMSSiteGroups", "SitegroupTree like '" & sParentGroupTree & "____%'")
        While osgrec.EOF = False
            ' Each row is matched on GroupID, RecordEntityID 5200 and the site group's ID, the
            ' same key gbSetDefaultPermissionGroup uses when it inserts.
            Dim sSql As String = "GroupID = $1$ and RecordEntityID = $2$ and RecordID= $3$"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lDefaultPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSUserRights", sSql)
            sSql = "GroupID = $1$ and RecordEntityID = $2$ and RecordID= $3$"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSUserRights", sSql)
            osgrec.MoveNext()
        End While
        Return True
    End Function

    ''' <summary>
    ''' Gives the default permission group read and change rights (-1) on every MBM site group
    ''' except the users login group, and gives the turnover group those rights on the guests group
    ''' and its descendants. Existing rows are deleted before each insert, so running it again does
    ''' not duplicate rights.
    ''' </summary>
    Public Shared Function gbSetDefaultPermissionGroup(ByVal oclientinfo As Sys.Data.ClientInfo) As Boolean
        Dim lPermissionGroup As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName='MBMDefaultPermissionGroup'")
        Dim lTurnoverPermissionGroup As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName='MBMTurnoverPermissionGroup'")
        ' With no default group configured nothing is changed. A missing turnover group falls back
        ' to the default group, so the later branches use one group for everything.
        If lPermissionGroup = 0 Then Return True
        If lTurnoverPermissionGroup = 0 Then lTurnoverPermissionGroup = lPermissionGroup
        Dim lSiteGroupID As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TargetSiteGroupID", "tdCMSTransferTemplates", "TransferTemplateName='MBM'")
        If lSiteGroupID = 0 Then Return True
        Dim sParentGroupTree As String = Sys.Data.DataMethods.gsGetDBValue(oclientinfo, "SitegroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lSiteGroupID)
        If sParentGroupTree = "" Then Return True
        Dim lUsersID As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName='MBMSiteGroupLogin'")
        ' If no MBMSiteGroupLogin is stored, the local ID mapped from the System template's site
        ' group with OrigID '73' is used and saved as that property.
        If lUsersID = 0 Then
            lUsersID = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TransferID", "tdCMSTransferMapping", "TemplateName='System' AND Tablename='tdCMSSiteGroups' and OrigID='73'")
            Dim sSql As String = "INSERT tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'MBMSiteGroupLogin'," & lUsersID & ")"
            Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
        End If
        ' The guests group is resolved the same way, from the System template mapping with OrigID
        ' '72'.
        Dim lGuestsID As Integer = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TransferID", "tdCMSTransferMapping", "TemplateName='System' AND Tablename='tdCMSSiteGroups' and OrigID='72'")
        Dim osgrec As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "SiteGroupID", "tdCMSSiteGroups", "SitegroupTree like '" & sParentGroupTree & "____%'")
        While osgrec.EOF = False
            Dim sSql As String = "GroupID = $1$ and RecordEntityID = $2$ and RecordID= $3$"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSUserRights", sSql)
            sSql = "GroupID = $1$ and RecordEntityID = $2$ and RecordID= $3$"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lTurnoverPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSUserRights", sSql)

            ' Both groups' rows are removed first, so each descendant ends with one rights row at
            ' most. The users group keeps none, the guests group gets the turnover group and every
            ' other group gets the default group. If lUsersID equals lGuestsID, the first Case
            ' wins and no rights are granted.
            Select Case osgrec.Item("SiteGroupID").lValue
                Case lUsersID ' no user rights for the normaluser
                Case lGuestsID
                    sSql = "INSERT tdCMSUserRights(GroupID,RecordEntityID,RecordID,PermRead,PermChange) VALUES($1$,$2$,$3$,-1,-1)"
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lTurnoverPermissionGroup)
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
                    Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
                    ' CheckRights=-1 is set on each group that receives a rights row.
                    Sys.Data.DataMethods2.glDBUpdate(oclientinfo, "tdCMSSiteGroups", "CheckRights=-1", "SiteGroupID=" & osgrec.Item("SiteGroupID").lValue)
                Case Else ' rights to the default permission group
                    sSql = "INSERT tdCMSUserRights(GroupID,RecordEntityID,RecordID,PermRead,PermChange) VALUES($1$,$2$,$3$,-1,-1)"
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lPermissionGroup)
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
                    sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
                    Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
                    Sys.Data.DataMethods2.glDBUpdate(oclientinfo, "tdCMSSiteGroups", "CheckRights=-1", "SiteGroupID=" & osgrec.Item("SiteGroupID").lValue)
            End Select
            osgrec.MoveNext()
        End While

        ' When the two groups are the same, the loop above already gave the guests subtree the
        ' right group.
        If lPermissionGroup = lTurnoverPermissionGroup Then Return True
        sParentGroupTree = Sys.Data.DataMethods.gsGetDBValue(oclientinfo, "SitegroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lGuestsID)
        If sParentGroupTree = "" Then Return True
        lGuestsID = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "TransferID", "tdCMSTransferMapping", "TemplateName='System' AND Tablename='tdCMSSiteGroups' and OrigID='72'")

        ' The descendants of the guests group first lose any default-group rights granted in the
        ' first loop and then get turnover-group rights, so this pass has to run after it.
        osgrec = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "SiteGroupID", "tdCMSSiteGroups", "SitegroupTree like '" & sParentGroupTree & "____%'")
        While osgrec.EOF = False
            Dim sSql As String = "GroupID = $1$ and RecordEntityID = $2$ and RecordID= $3$"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSUserRights", sSql)
            sSql = "GroupID = $1$ and RecordEntityID = $2$ and RecordID= $3$"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lTurnoverPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdCMSUserRights", sSql)
            sSql = "INSERT tdCMSUserRights(GroupID,RecordEntityID,RecordID,PermRead,PermChange) VALUES($1$,$2$,$3$,-1,-1)"
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$1$", lTurnoverPermissionGroup)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$2$", 5200)
            sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", osgrec.Item("SiteGroupID").lValue)
            Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSql)
            Sys.Data.DataMethods2.glDBUpdate(oclientinfo, "tdCMSSiteGroups", "CheckRights=-1", "SiteGroupID=" & osgrec.Item("SiteGroupID").lValue)
            osgrec.MoveNext()
        End While
        Return True
    End Function

End Class
