' Event handlers that provision CMS workplace pages from transfer templates whose base name is
' System_Workplace. Workplace.OnAfter makes sure a System_Workplace site group exists, inserting
' it into the tree under parent key 0 when new. For each template that has a target site group, it
' creates or updates the matching tdWorkplacePages entry and attaches the target group under
' System_Workplace. It then assigns the WorkplaceMyWorkplace page to users derived from the sites
' of the Arbeitsplatz group, while WorkplaceUpdate.OnAfter refreshes the one page named by
' sParams. Both run their writes in a single transaction on the client's connection, roll back and
' set bError on any thrown failure, and close their recordsets in Finally.
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.BusinessTasks
Imports dorrador.BusinessTasks.Base.General
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

''' <summary>
''' Handler whose OnAfter does the full provisioning run over all System_Workplace templates; its
''' OnBefore and OnInfo members are empty.
''' </summary>
Public Class Workplace

    Implements ISysEvents

    ''' <summary>
    ''' Every step runs inside one transaction, and each failure path throws so that the Catch block
    ''' rolls back all writes made so far, including a newly created site group. sPublisher,
    ''' sEventName and sParams are not read. bError is only ever set to True, so on success the
    ''' caller's value is left as it was.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter

        Dim rs As Recordset = Nothing
        Dim rsTransferTemplates As Recordset = Nothing
        Dim sTransferTemplateDesc As String = String.Empty
        Dim sSiteDesc As String = String.Empty
        Dim iSiteID As Integer
        Dim iPageID As Integer
        Dim iSiteGroupID As Integer
        Dim sSQL As String

        Try
            ' Begun before the first lookup so that the group creation below and all later page
            ' and user writes commit or roll back together.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            'Hole die SiteGroupID
            iSiteGroupID = DataMethods.glGetDBValue(oClientInfo, _
                                    "SiteGroupID", "tdCMSSiteGroups", _
                                    "SiteGroupDesc=" & DataTools.gsStr2Sql("System_Workplace"), 0, wfEnumDataSources.wfDataSourceData)

            ' glGetDBValue returns the default 0 when no group has this description, and that 0 is
            ' the signal to create the group.
            If iSiteGroupID = 0 Then
                'Seitengruppe anlegen
                iSiteGroupID = RecordID.glGetNextRecordID(oClientInfo, "tdCMSSiteGroups")
                ' The new ID comes from the record ID generator, not from the database, and is put
                ' into the statement by placeholder replacement.
                sSQL = "INSERT tdCMSSiteGroups(SiteGroupID,SiteGroupDesc) VALUES($1$,$2$)"
                sSQL = StringFunctions.Replace(sSQL, "$1$", iSiteGroupID, True)
                sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql("System_Workplace"), True)

                ' A return of 0 is taken to mean no row was written; the warning is logged here
                ' because the bare Exception thrown next carries no useful message.
                If DataMethods2.glDBExecute(oClientInfo, sSQL) = 0 Then
                    BasicFunctions.LogSysEvent("Die benötigte Seitengruppe konnte nicht angelegt werden.", "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
                    Throw New Exception
                End If

                'Seitengruppe in die Hierarchie einfügen
                If GroupTreesT.gbInsertGroupTree(oClientInfo, _
                                "CMSSiteGroups", _
                                "0", CStr(iSiteGroupID), _
                                3, sMsg) = False Then

                    ' sMsg is filled by the tree call, copied into the log and then cleared so the
                    ' failure text is not handed back to the caller through the ByRef parameter.
                    BasicFunctions.LogSysEvent("Die benötigte Seitengruppe konnte nicht in die Hierarchie eingefügt werden." & sMsg, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
                    sMsg = String.Empty
                    Throw New Exception
                End If
            End If

            'Hole die Arbeitsplatzvorlagen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, _
                "TransferTemplateName,TargetSiteGroupID,TransferTemplateName", _
                "tdCMSTransferTemplates", _
                "TargetSiteGroupID > 0 AND TemplateBaseName=" & DataTools.gsStr2Sql("System_Workplace"), _
                "", _
                "", _
                wfEnumDataSources.wfDataSourceData)

            ' Only templates with a positive TargetSiteGroupID are visited, so every iteration has
            ' a group to attach under System_Workplace.
            While Not rs.EOF

                ' Each template needs a row in tsWorkplaceTransferTemplates that supplies
                ' Changeable, PageIndex, Edition, ShowType and ChangeType; a missing row aborts
                ' the whole run rather than skipping the template.
                rsTransferTemplates = DataMethods.grsGetDBRecordset(oClientInfo, _
                            "*", _
                            "tsWorkplaceTransferTemplates", _
                            "TransferTemplateName=" & DataTools.gsStr2Sql(rs.Fields("TransferTemplateName").sValue), _
                            String.Empty, _
                            String.Empty, _
                            wfEnumDataSources.wfDataSourceData)

                If rsTransferTemplates.EOF Then
                    BasicFunctions.LogSysEvent("Fehlende Konfiguration in tsWorkplaceTransferTemplates!", "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
                    Throw New Exception
                End If

                ' The description falls back to an empty string when tsCMSTransferTemplates has no
                ' entry for the name.
                sTransferTemplateDesc = DataMethods.gsGetDBValue(oClientInfo, "TransferTemplateDesc", "tsCMSTransferTemplates" _
                                , "TransferTemplateName=" & DataTools.gsStr2Sql(rs.Fields("TransferTemplateName").sValue), String.Empty, wfEnumDataSources.wfDataSourceData)

                ' The page name equals the template name. A new page gets all its properties plus
                ' an access row for user group AL001, while an existing page is passed only its
                ' name and target site group.
                If Not DataMethods.gbDBExists(oClientInfo, "PageName", "tdWorkplacePages", "PageName=" & DataTools.gsStr2Sql(rs.Fields("TransferTemplateName").sValue), wfEnumDataSources.wfDataSourceData) Then

                    'Arbeitsplatz in tdWorkplacePages anlegen
                    If AspWorkplace.gbAddWorkplacePage(oClientInfo, _
                                                    rs.Fields("TransferTemplateName").sValue, _
                                                    sTransferTemplateDesc, _
                                                    rs.Fields("TargetSiteGroupID").lValue, _
                                                    rsTransferTemplates.Fields("Changeable").bValue, _
                                                    rsTransferTemplates.Fields("PageIndex").lValue, _
                                                    rsTransferTemplates.Fields("Edition").sValue) = False Then

                        Throw New Exception
                    End If

                    'Arbeitsplatz in tdWorkplacePageUserGroups anlegen
                    If AspWorkplace.gbAddWorkplacePageUserGroup(oClientInfo, "AL001", _
                                                    rs.Fields("TransferTemplateName").sValue, _
                                                    rsTransferTemplates.Fields("ShowType").lValue, _
                                                    rsTransferTemplates.Fields("ChangeType").lValue) = False Then
                        Throw New Exception
                    End If

                    rsTransferTemplates.Close()

                Else
                    'nur update
                    If AspWorkplace.gbUpdateWorkplacePage(oClientInfo, _
                                                   rs.Fields("TransferTemplateName").sValue, _
                                                   rs.Fields("TargetSiteGroupID").lValue) = False Then

                        Throw New Exception
                    End If

                    rsTransferTemplates.Close()
                End If

                'ins Hierarchie eintragen 
                If GroupTreesT.gbInsertGroupTree(oClientInfo, _
                                 "CMSSiteGroups", _
                                 DataTypeFunctions.gsCStr(iSiteGroupID), rs.Fields("TargetSiteGroupID").sValue, _
                                 3, sMsg) = False Then

                    ' Each target group is attached under the System_Workplace group found or
                    ' created above, with the same log-then-clear handling of sMsg.
                    BasicFunctions.LogSysEvent("Die benötigte Seitengruppe konnte nicht in die Hierarchie eingefügt werden." & sMsg, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
                    sMsg = String.Empty
                    Throw New Exception
                End If

                rs.MoveNext()
            End While

            rs.Close()
            If rsTransferTemplates IsNot Nothing Then rsTransferTemplates.Close()

            'Standart Arbeitsplätze den Usern zuordnen
            iPageID = DataMethods.glGetDBValue(oClientInfo, "TargetSiteGroupID", "tdCMSTransferTemplates", _
                         "TransferTemplateName=" & DataTools.gsStr2Sql("WorkplaceMyWorkplace"), 0, wfEnumDataSources.wfDataSourceData)

            ' iSiteGroupID is reused here for a different group, the one described as Arbeitsplatz
            ' that has no SiteGroupTree value. iPageID holds the TargetSiteGroupID of the
            ' WorkplaceMyWorkplace template and serves only as a guard below, since the page is
            ' later referenced by name.
            iSiteGroupID = DataMethods.glGetDBValue(oClientInfo, "SiteGroupID", "tdCMSSiteGroups", _
                                                    "SiteGroupDesc=" & DataTools.gsStr2Sql("Arbeitsplatz") _
                                                    & " AND SiteGroupTree IS NULL", 0, wfEnumDataSources.wfDataSourceData)

            ' If either lookup yields 0, the user assignment is skipped and the transaction still
            ' commits.
            If iPageID > 0 And iSiteGroupID > 0 Then

                ' Reads every site that belongs to the Arbeitsplatz group, together with its
                ' description.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdCMSSites.SiteID,tdCMSSites.SiteDesc", "tdCMSSiteGroupSites INNER JOIN " & _
                                                   "tdCMSSites ON tdCMSSites.SiteID=tdCMSSiteGroupSites.SiteID", "tdCMSSiteGroupSites.SiteGroupID=" & iSiteGroupID, _
                                                   "", "", wfEnumDataSources.wfDataSourceData)

                While Not rs.EOF

                    ' The user name is derived from SiteDesc. When it holds a colon, the second
                    ' colon-separated segment is cut to its first five characters, so
                    ' "Site:ABCDE01" gives "ABCDE"; without a colon the description is used whole.
                    sSiteDesc = rs.Fields("SiteDesc").sValue
                    If StringFunctions.InStr(-1, sSiteDesc, ":", True) > 0 Then

                        sSiteDesc = StringFunctions.Split(sSiteDesc, ":")(1)
                        sSiteDesc = StringFunctions.Left(sSiteDesc, 5)
                    End If

                    ' The existence check keeps repeated runs from adding a second row for a user
                    ' who already holds WorkplaceMyWorkplace. A new row links the user to the page
                    ' and to the site's SiteID.
                    If Not DataMethods.gbDBExists(oClientInfo, "CMSSiteID", "tdWorkplacePageUsers", "UserName=" & DataTools.gsStr2Sql(sSiteDesc) & _
                                                  " AND PageName=" & DataTools.gsStr2Sql("WorkplaceMyWorkplace"), wfEnumDataSources.wfDataSourceData) Then

                        'Arbeitsplatz dem User zuordnen
                        If AspWorkplace.gbAddWorkplacePageUser(oClientInfo, _
                                                                 sSiteDesc, "WorkplaceMyWorkplace", rs.Fields("SiteID").lValue, _
                                                                         1, 2) = False Then
                            Throw New Exception
                        End If

                    End If

                    rs.MoveNext()
                End While

                rs.Close()
            End If

            ' Reached only when no step threw.
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Catch ex As Exception

            ' Every thrown failure in the Try block lands here: the transaction is rolled back,
            ' the exception text is logged and bError tells the publisher that the event failed.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            BasicFunctions.LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
            bError = True

        Finally

            ' Closes whichever recordsets are still set, on both the success path and the failure
            ' path.
            If rs IsNot Nothing Then
                rs.Close()
                rs = Nothing
            End If

            If rsTransferTemplates IsNot Nothing Then
                rsTransferTemplates.Close()
                rsTransferTemplates = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is done before the event, so bCancel and sMsg stay as the caller passed them.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
    End Sub

    ''' <summary>
    ''' Info events are ignored.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo
    End Sub

End Class

''' <summary>
''' Handler that refreshes a single workplace page from its template instead of walking all
''' templates; it calls no insert, tree or user-assignment method, only the page update.
''' </summary>
Public Class WorkplaceUpdate

    Implements ISysEvents

    ''' <summary>
    ''' sParams carries the template name, which must also have base name System_Workplace; unlike
    ''' Workplace there is no TargetSiteGroupID filter. An unknown name commits an empty transaction
    ''' without setting bError.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter

        Dim rs As Recordset = Nothing
        Dim rsTransferTemplates As Recordset = Nothing
        Dim sTransferTemplateDesc As String = String.Empty

        Try
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            'Hole die Arbeitsplatzvorlage
            rs = DataMethods.grsGetDBRecordset(oClientInfo, _
                "TransferTemplateName,TargetSiteGroupID,TransferTemplateName", _
                "tdCMSTransferTemplates", _
                "TransferTemplateName=" & DataTools.gsStr2Sql(sParams) & " AND TemplateBaseName=" & DataTools.gsStr2Sql("System_Workplace"), _
                "", _
                "", _
                wfEnumDataSources.wfDataSourceData)

            If Not rs.EOF Then

                ' As in Workplace, a template without its tsWorkplaceTransferTemplates row is
                ' treated as an error and rolls back.
                rsTransferTemplates = DataMethods.grsGetDBRecordset(oClientInfo, _
                            "*", _
                            "tsWorkplaceTransferTemplates", _
                            "TransferTemplateName=" & DataTools.gsStr2Sql(rs.Fields("TransferTemplateName").sValue), _
                            String.Empty, _
                            String.Empty, _
                            wfEnumDataSources.wfDataSourceData)

                If rsTransferTemplates.EOF Then
                    BasicFunctions.LogSysEvent("Fehlende Konfiguration in tsWorkplaceTransferTemplates!", "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
                    Throw New Exception
                End If

                sTransferTemplateDesc = DataMethods.gsGetDBValue(oClientInfo, "TransferTemplateDesc", "tsCMSTransferTemplates" _
                                , "TransferTemplateName=" & DataTools.gsStr2Sql(rs.Fields("TransferTemplateName").sValue), String.Empty, wfEnumDataSources.wfDataSourceData)

                ' Only an existing page is updated, here with the full set of properties, unlike
                ' the name-and-group update in Workplace; when no page exists yet, nothing is
                ' written and the call still succeeds.
                If DataMethods.gbDBExists(oClientInfo, "PageName", "tdWorkplacePages", "PageName=" & DataTools.gsStr2Sql(rs.Fields("TransferTemplateName").sValue), wfEnumDataSources.wfDataSourceData) Then
                    'nur update
                    If AspWorkplace.gbUpdateWorkplacePage(oClientInfo, _
                                                   rs.Fields("TransferTemplateName").sValue, _
                                                   sTransferTemplateDesc, _
                                                   rs.Fields("TargetSiteGroupID").lValue, _
                                                   rsTransferTemplates.Fields("Changeable").bValue, _
                                                   rsTransferTemplates.Fields("PageIndex").lValue, _
                                                   rsTransferTemplates.Fields("Edition").sValue) = False Then

                        Throw New Exception
                    End If

                End If

            End If

            ' Commits even when the template or the page was not found.
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Catch ex As Exception

            ' Same rollback, logging and bError handling as in Workplace.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            BasicFunctions.LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
            bError = True

        Finally

            ' Releases both recordsets whatever the outcome.
            If rs IsNot Nothing Then
                rs.Close()
                rs = Nothing
            End If

            If rsTransferTemplates IsNot Nothing Then
                rsTransferTemplates.Close()
                rsTransferTemplates = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Empty, as in Workplace.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
    End Sub

    ''' <summary>
    ''' Info events are ignored here too.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo
    End Sub

End Class
