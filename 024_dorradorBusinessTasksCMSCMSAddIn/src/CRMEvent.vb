Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin
Imports dorrador.BusinessTasks.Base.MailTools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys

''' <summary>
''' Handles the form buttons "cmdAddCRMEvent" and "cmdRemoveCRMEvent" by adding or removing the
''' visitor's address, the visitor's own contact and any ticked contacts of that address as
''' participants of a CRM event. It reads its settings from the tdCMSSiteTypeCRMEvents row for the
''' page's site type, and after adding a participant it can send a confirmation mail.
''' </summary>
Public Class CRMEvent
    Implements ICMSAddin

    ' Diese Funktion wird (zweimal) ausgeführt, wenn der Benutzer eine Aktion durchführt 
    ' bAfter: aktueller Status: true=Datenänderungen durchgeführt; false:Vorbereitung Daten

    Private Const wfMySiteTypeClassID As Short = 32

    ''' <summary>
    ''' Returns True on the second call (bAfter = True) straight away, so all the work happens in
    ''' the preparation pass. A False result comes only from a failed insert of a participant and
    ''' stops processing at that point.
    ''' </summary>
    Public Function gbRunAction(ByVal oCMSInfo As Object, ByVal bAfter As Boolean) As Boolean Implements ICMSAddin.gbRunAction

        Dim bCreate As Boolean
        Dim bRemove As Boolean
        Dim bInheritStatusFromShop As Boolean = True
        Dim lCreateStatusID As Integer = 0
        Dim lAddressID As Integer = 0
        Dim lAccountSubID As Integer = 0
        Dim sText As String
        Dim lLayoutID As Integer = 0
        Dim lSiteTypeID As Integer = 0
        Dim lTargetSiteGroupID As Integer = 0
        Dim lTargetSiteID As Integer = 0
        Dim lEventID As Integer = 0

        If bAfter Then Return True

        Dim oInfo As ASPCMSInfo = CType(oCMSInfo, ASPCMSInfo)

        If oInfo.colFormParameter.bItemExists("cmdAddCRMEvent") Then bCreate = True
        If oInfo.colFormParameter.bItemExists("cmdRemoveCRMEvent") Then bRemove = True

        ' Requests that pressed neither button are left alone.
        If (bCreate = False And bRemove = False) Then
            Return True
        End If

        lCreateStatusID = 0
        bInheritStatusFromShop = True

        lAccountSubID = 0
        lAddressID = 0
        lSiteTypeID = -1

        ' The layout ID comes from the form field named after the site type class constant, so
        ' with the value 32 the field is "FormSiteTypeClass32". That layout's SiteTypeID then
        ' selects the configuration row.
        lLayoutID = DataTypeFunctions.glCInt(CType(oInfo.colFormParameter("FormSiteTypeClass" & CStr(wfMySiteTypeClassID)), ASPCMSParameter).sFirstValue)
        lSiteTypeID = DataMethods.glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & DataTypeFunctions.gsCStr(lLayoutID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)

        Dim rsMain As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeCRMEvents", "SiteTypeID=" & lSiteTypeID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' If no configuration row exists, the visitor's own account is used
        ' (bInheritStatusFromShop stays True) and no redirect target is set.
        If Not rsMain.EOF Then
            lCreateStatusID = rsMain("AddressStatusID").lValue
            bInheritStatusFromShop = rsMain("UseCurrentAccount").bValue
            lTargetSiteGroupID = rsMain("TargetSiteGroupID").lValue
            lTargetSiteID = rsMain("TargetSiteID").lValue
        End If

        rsMain.Close()

        If bInheritStatusFromShop = True Then
            ' Status aus aktuellem Account übernehmen
            Dim lAccountType As Integer = 0
            lAccountType = oInfo.oCMSInfos.lProp("AccountType", 0)

            ' With account type 1000 the AccountID is used directly as the address. For any other
            ' type the AccountSubID is taken as a contact, and that contact's AddressID becomes
            ' the address.
            If lAccountType = 1000 Then
                lAddressID = oInfo.oCMSInfos.lProp("AccountID", 0)
            Else

                lAccountSubID = oInfo.oCMSInfos.lProp("AccountSubID", 0)
                lAddressID = DataMethods.glGetDBValue(oInfo.oClientInfo, "AddressID", "tdContacts", "ContactID=" & lAccountSubID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData)

            End If
        Else
            ' With a fixed status configured, the address is resolved from that status instead. If
            ' the status is 0, lAddressID stays 0 and no address-level participant is handled.
            If lCreateStatusID <> 0 Then
                ' Andersherum: Es wird ein bestimmter StatusID vorgeschrieben
                ' Root-Address herausfinden
                lAddressID = ASPCMSFunctions.glStatusGetValue(oInfo, lCreateStatusID)
            End If
        End If

        ' Nur Ansprechpartner der eigenen Adresse des Besuchers
        Dim lAccountAddressID As Integer = lAddressID

        ' EventID übernehmen
        If oInfo.colFormParameter.bItemExists("txtEventID") Then lEventID = DataTypeFunctions.glCInt(CType(oInfo.colFormParameter("txtEventID"), ASPCMSParameter).sFirstValue)

        ' Without a positive event ID nothing is changed, and the redirect below is skipped as
        ' well.
        If lEventID > 0 Then

            sText = String.Empty

            ' Sponsor - eintragen
            If bCreate Then

                ' An address is registered with contact ID 0, which marks the row as the address
                ' itself rather than a person.
                If lAddressID <> 0 Then '  ' Kein Contact angehängt

                    If gbAddCRMEventParticipant(oInfo, lSiteTypeID, lAddressID, 0, lEventID) = False Then
                        Return False
                    End If

                End If

                If lAccountSubID <> 0 Then
                    ' Sponsor-Person hinzufügen
                    If gbAddCRMEventParticipant(oInfo, lSiteTypeID, lAddressID, lAccountSubID, lEventID) = False Then
                        Return False
                    End If

                End If

                ' Ggf. auch Ansprechpartner hinzufügen
                For Each parameter As ASPCMSParameter In oInfo.colFormParameter
                    ' Form keys of the form "chkContact<ContactID>" select extra contacts.
                    ' "chkContact" has 10 characters, so Mid from position 11 gives the ID; for
                    ' example "chkContact42" gives 42.
                    If StringFunctions.Left(parameter.sKey, StringFunctions.Len("chkContact")) = "chkContact" Then
                        lAccountSubID = DataTypeFunctions.glCInt(StringFunctions.Mid(parameter.sKey, 11))
                        ' lAddressID is overwritten here, and the query is bound to the fixed
                        ' lAccountAddressID. A contact that does not belong to the visitor's
                        ' address therefore yields 0 and is skipped.
                        lAddressID = DataMethods.glGetDBValuePQ(oInfo.oClientInfo, "AddressID", "tdContacts", "ContactID=" & lAccountSubID & " AND AddressID=@AddressID", New QueryParams("AddressID", lAccountAddressID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)

                        If lAccountSubID <> 0 And lAddressID <> 0 Then
                            If gbAddCRMEventParticipant(oInfo, lSiteTypeID, lAddressID, lAccountSubID, lEventID) = False Then
                                Return False
                            End If
                        End If

                    End If
                Next

            End If


            ' Uses the same address, own contact and ticked-contact rules as the create branch,
            ' but deletes the matching rows.
            If bRemove Then
                ' Sponsor-Adresse ggf entfernen
                If lAddressID <> 0 Then
                    '  ' Kein Contact angehängt

                    If gbRemoveCRMEventParticipant(oInfo, lSiteTypeID, lAddressID, 0, lEventID) = False Then
                        Return False
                    End If
                End If

                If lAccountSubID <> 0 Then
                    ' Sponsor-Person entfernen
                    If gbRemoveCRMEventParticipant(oInfo, lSiteTypeID, lAddressID, lAccountSubID, lEventID) = False Then
                        Return False
                    End If
                End If

                ' Ggf. auch Ansprechpartner entfernen
                For Each parameter As ASPCMSParameter In oInfo.colFormParameter
                    If StringFunctions.Left(parameter.sKey, StringFunctions.Len("chkContact")) = "chkContact" Then
                        lAccountSubID = DataTypeFunctions.glCInt(StringFunctions.Mid(parameter.sKey, 11))
                        lAddressID = DataMethods.glGetDBValuePQ(oInfo.oClientInfo, "AddressID", "tdContacts", "ContactID=" & lAccountSubID & " AND AddressID=@AddressID", New QueryParams("AddressID", lAccountAddressID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)

                        If lAccountSubID <> 0 And lAddressID <> 0 Then
                            If gbRemoveCRMEventParticipant(oInfo, lSiteTypeID, lAddressID, lAccountSubID, lEventID) = False Then
                                Return False
                            End If
                        End If

                    End If
                Next

            End If

            ' A configured target site or group redirects the request. Both the site and the
            ' current site are set, and a target of 0 is copied as is when only the other one is
            ' non-zero.
            If lTargetSiteID <> 0 Or lTargetSiteGroupID <> 0 Then
                oInfo.lSiteID = lTargetSiteID
                oInfo.lGroupID = lTargetSiteGroupID
                oInfo.lCurrentSiteID = oInfo.lSiteID
                oInfo.lCurrentGroupID = oInfo.lGroupID
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds one participant row keyed by event, address and contact, then optionally sends a mail.
    ''' An existing identical row returns True at once, so a repeated click neither duplicates the
    ''' row nor sends the mail again.
    ''' </summary>
    Private Shared Function gbAddCRMEventParticipant(ByVal oInfo As ASPCMSInfo, ByVal lSiteTypeID As Integer, ByVal lAddressID As Integer, lContactID As Integer, ByVal lEventID As Integer) As Boolean

        Dim sFilter As String = "CRMEventID=$01 AND CRMAddressID=$02 AND CRMContactID=$03"

        sFilter = StringFunctions.Replace(sFilter, "$01", lEventID, True)
        sFilter = StringFunctions.Replace(sFilter, "$02", lAddressID, True)
        sFilter = StringFunctions.Replace(sFilter, "$03", lContactID, True)

        If DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdCRMEventParticipants", sFilter, PublicEnums.wfEnumDataSources.wfDataSourceData) Then Return True


        Try

            Dim sSQL As String
            sSQL = "INSERT tdCRMEventParticipants(CRMEventID,CRMAddressID,CRMContactID) VALUES($01,$02,$03)"

            sSQL = StringFunctions.Replace(sSQL, "$01", lEventID, True)
            sSQL = StringFunctions.Replace(sSQL, "$02", lAddressID, True)
            sSQL = StringFunctions.Replace(sSQL, "$03", lContactID, True)

            ' The insert runs before any mail handling, so a failed mail never undoes the
            ' registration.
            DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)


            Dim sCCAddresses As String
            Dim sMailContent As String
            Dim sSubjectText As String
            Dim lMailSiteID As Integer
            Dim lMailSiteGroupID As Integer
            ' * Die Empfängeradresse und der Subject-Text sollten eigentlich auch Templates sein

            sCCAddresses = String.Empty
            sMailContent = String.Empty
            sSubjectText = String.Empty
            lMailSiteID = 0
            lMailSiteGroupID = 0

            ' The mail settings come from the same per-site-type configuration row that
            ' gbRunAction reads.
            Dim rsMain As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeCRMEvents", "SiteTypeID=" & lSiteTypeID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

            If Not rsMain.EOF Then
                sCCAddresses = rsMain.Fields("MailTargetCC").sValue

                sMailContent = rsMain.Fields("MailSource").sValue
                sSubjectText = rsMain.Fields("MailSubject").sValue

                lMailSiteID = rsMain.Fields("MailSiteID").lValue
                lMailSiteGroupID = rsMain.Fields("MailSiteGroupID").lValue

            End If

            rsMain.Close()

            ' A mail is sent only when a mail site or mail site group is configured. That page is
            ' rendered as the mail body.
            If lMailSiteID <> 0 Or lMailSiteGroupID <> 0 Then

                Dim sTargetEMail As String = String.Empty

                ' Save aktuellen Kontext
                Dim lSaveSiteID As Integer = 0
                Dim lSaveGroupID As Integer = 0

                ' The current site and group are saved here and restored after the mail is built,
                ' so rendering the mail page leaves the visitor's page context unchanged.
                lSaveSiteID = oInfo.lSiteID
                lSaveGroupID = oInfo.lGroupID

                If lContactID <> 0 Then
                    sTargetEMail = DataMethods.gsGetDBValue(oInfo.oClientInfo, "EMail", "tdContacts", "ContactID=" & lContactID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
                End If

                ' The contact's e-mail is preferred. The address e-mail is the fallback, which
                ' also covers address-level rows with contact ID 0.
                If String.IsNullOrEmpty(sTargetEMail) Then
                    sTargetEMail = DataMethods.gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses", "AddressID=" & lAddressID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
                End If

                ' Verarbeitung Betreff
                sSubjectText = ASPCMSFunctions.gsTranslatePortal(oInfo, sSubjectText, lSiteTypeID, ASPCMSInfo.wfEnumTranslationCategory.wfiLayout_Email)

                ' Each column of the event row can be used as a placeholder in the translated
                ' subject. For example, "$CRMEventCity$" is replaced by the event's city.
                Dim rs As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "CRMEventName,CRMEventCity,CRMEventDate,CRMEventManager,CRMEventDateTo", "tdCRMEvents", "CRMEventID=" & lEventID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
                Dim oField As Sys.Data.Field

                If Not rs.EOF Then
                    For Each oField In rs.Fields
                        sSubjectText = StringFunctions.Replace(sSubjectText, "$" & oField.Name & "$", oField.sValue, False)
                    Next
                End If

                rs.Close()

                ' Exceptions from building or sending the mail are logged and swallowed, so the
                ' participant still counts as added and True is returned. If both e-mail lookups
                ' are empty, no mail is sent.
                Try
                    If Not String.IsNullOrEmpty(sTargetEMail) Then
                        mbSendMail(oInfo, sMailContent, sTargetEMail, sCCAddresses, sSubjectText, lMailSiteID, lMailSiteGroupID)
                    End If
                Catch ex As Exception
                    oInfo.oClientInfo.LogSysEvent("Fehler beim Erzeugen / Verschicken des Mails")
                End Try

                oInfo.lSiteID = lSaveSiteID
                oInfo.lGroupID = lSaveGroupID
                oInfo.lCurrentSiteID = oInfo.lSiteID
                oInfo.lCurrentGroupID = oInfo.lGroupID


            End If

            Return True

        Catch ex As Exception
            ' Any other exception, including a failed insert, is logged and turned into False,
            ' which makes gbRunAction stop.
            oInfo.oClientInfo.LogSysEvent(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every row matching event, address and contact. It always reports success, including
    ''' when no row matched.
    ''' </summary>
    Private Shared Function gbRemoveCRMEventParticipant(ByVal oInfo As ASPCMSInfo, ByVal lSiteTypeID As Integer, ByVal lAddressID As Integer, lContactID As Integer, ByVal lEventID As Integer) As Boolean

        Dim sFilter As String = "CRMEventID=$01 AND CRMAddressID=$02 AND CRMContactID=$03"

        sFilter = StringFunctions.Replace(sFilter, "$01", lEventID, True)
        sFilter = StringFunctions.Replace(sFilter, "$02", lAddressID, True)
        sFilter = StringFunctions.Replace(sFilter, "$03", lContactID, True)

        DataMethods2.glDBDelete(oInfo.oClientInfo, "tdCRMEventParticipants", sFilter)

        Return True

    End Function

    ' MailVersand
    Private Shared Function mbSendMail(ByVal oInfo As ASPCMSInfo, ByVal sShopOwner As String, ByVal sTo As String, ByVal sCC As String, ByVal sSubjectText As String, ByVal lMailSiteID As Integer, ByVal lMailSiteGroupID As Integer) As Boolean

        ' These two IDs are passed to gbSaveMail uninitialised, that is with the value 0.
        Dim lRenderMailIDOwner As Integer
        Dim lNotificationMailIDOwner As Integer

        Dim oCMS As New ASPCMSMain

        ' The form tag is suppressed only while the mail page is rendered and is switched back on
        ' afterwards.
        oInfo.bNoFormTag = True

        Dim sMailContent As String

        ' The body is the page rendered for the configured mail site or group. The sShopOwner
        ' argument, which receives the configured MailSource text, goes to gbSaveMail unchanged.
        sMailContent = oCMS.gsGetCMSDirekt(oInfo, lMailSiteID, lMailSiteGroupID, True)
        oInfo.bNoFormTag = False

        ' Returns False when the mail cannot be saved. gbAddCRMEventParticipant ignores this
        ' result and reacts only to exceptions.
        If Not MailTools.gbSaveMail(oInfo.oClientInfo, lNotificationMailIDOwner, lRenderMailIDOwner, sShopOwner, sTo, sCC, "", sSubjectText, sMailContent, 0, True) Then
            Return False
        End If

        Return True

    End Function

End Class
