Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.XMLTools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

Imports dorrador.Sys.Publics

Imports dorrador.Sys.Tools.DynamicObject

Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSMain
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports System.Web

''' <summary>
''' Handles sign-in for a CMS site. gbRunAction dispatches login, logoff, password mailing, password
''' change and self-deactivation according to which command button arrived with the form.
''' Credentials are checked by one of three strategies chosen per site type: account plus e-mail,
''' e-mail only, or account only. They probe employees, portal user names, customers, suppliers,
''' representatives and plain addresses in turn, with contacts as a fallback in some paths. A match
''' is written into the shared oCMSInfos property bag by mbSetLoginInfo and mbSetInfo, and password
''' change, deactivation and logoff later read and clear those values. Passwords are stored
''' encrypted in tdCMSUsersPassword, keyed by id and account type (1000 for address-level accounts,
''' 1050 for contacts), and an optional encrypted cookie lets gSetCookieLogin replay a login.
''' </summary>
Public Class Login
    Implements wfICMSAddIn.ICMSAddin

    ''' <summary>
    ''' Class id of this add-in. CStr(CInt(3)) builds the state key "FormMode_3" in oCMSInfos, which
    ''' matches the form parameter name "FormSiteTypeClass3" that gbRunAction reads.
    ''' </summary>
    Private Const wfMySiteTypeClassID As Short = 3
    ''' <summary>
    ''' Sentinel returned by password lookups when tdCMSUsersPassword has no row for an account.
    ''' msGetPWD passes it back undecrypted, gsGetDBPWD replaces it with a freshly generated
    ''' password, and mbGetPWD tests for it to decide whether a password has to be created before
    ''' mailing.
    ''' </summary>
    Private Const wfEmptyPWD = "<EMPTY PWD>"
    ''' <summary>
    ''' Delimiter that joins account, password, e-mail and site type inside the login cookie before
    ''' encryption. gSetCookieLogin splits on the same marker, so any change must be made in both
    ''' places and invalidates existing cookies.
    ''' </summary>
    Private Const wfCookieSeperator = "$myInfo$"

    ''' <summary>
    ''' Login state stored under FormMode_3. With default numbering LoggedOff is 0, LoggedIn is 1
    ''' and LoginError is 2, which is why gbLogin and gbLoginWithoutMail can compare against a local
    ''' constant of 1 instead of this private enum.
    ''' </summary>
    Private Enum wfEnumSiteClassModeID
        wfSiteClassModeIDLoggedOff
        wfSiteClassModeIDLoggedIn
        wfSiteClassModeIDLoginError
    End Enum


    ''' <summary>
    ''' Kind of password mail. This class only forwards the value to SendPWDMail event handlers as
    ''' the Status property; the built-in mail text is the same for every value.
    ''' </summary>
    Public Enum wfEnumEMailStatus
        wfEMailStatusNew
        wfEMailStatusSend
        wfEMailStatusChange
    End Enum


    ''' <summary>
    ''' Runs the posted login command when bAfter is False and resets transient login state when
    ''' bAfter is True. It returns True both for handled and for rejected commands, because
    ''' user-facing failures travel through Login_Errortext. False comes from the error handler or
    ''' from a GetPWD before-event veto that exits without assigning a result.
    ''' </summary>
    Public Function gbRunAction(oCMSInfo As Object, bAfter As Boolean) As Boolean Implements wfICMSAddIn.ICMSAddin.gbRunAction
        Dim lSiteType As Integer

        Dim bChangePWD As Boolean
        Dim bLogin As Boolean
        Dim bGetPWD As Boolean
        Dim bLogoff As Boolean
        Dim bLoginWithoutMail As Boolean
        Dim oParam As ASPCMSParameter
        Dim sAccount As String = ""
        Dim sEmail As String
        Dim sMessage As String
        Dim sPWD As String = ""
        Dim sPWDOld As String
        sEmail = ""
        sPWDOld = ""
        sMessage = ""
        Dim oDynamic As New DynamicObject
        Dim bDeactivate As Boolean = False
        Dim bLoginSimple As Boolean = False
        Dim oInfo As ASPCMSInfo


        ' From here on, a runtime error jumps to Err_gbRunAction. The probes below switch to
        ' Resume Next and then to GoTo 0, and GoTo 0 switches this handler off for the rest of the
        ' method, so later errors propagate to the caller instead of producing False.
        On Error GoTo Err_gbRunAction

        oInfo = oCMSInfo


        If bAfter Then
            ' Only a LoginError state is turned back into LoggedOff here; a LoggedIn state is
            ' kept. Clearing the error and message texts as well keeps values set in the action
            ' pass from surviving into the next call of this method.
            If oInfo.oCMSInfos.lProp("FormMode_" & CStr(CInt(wfMySiteTypeClassID))) = wfEnumSiteClassModeID.wfSiteClassModeIDLoginError Then
                oInfo.oCMSInfos.Prop("FormMode_" & CStr(CInt(wfMySiteTypeClassID))) = wfEnumSiteClassModeID.wfSiteClassModeIDLoggedOff
            End If
            gbRunAction = True
            oInfo.oCMSInfos.Prop("Login_Errortext") = ""
            oInfo.oCMSInfos.Prop("Login_Messagetext") = ""
            Exit Function
        End If

        ' If this parameter is missing, the lookup or the member access on its result fails while
        ' Err_gbRunAction is still active. The method then returns False before any command is
        ' examined.
        lSiteType = glCInt(CType(oInfo.colFormParameter("FormSiteTypeClass3"), ASPCMSParameter).sFirstValue)

        Dim oLoginForm As New FastString
        'Übergabeparameterswerte
        On Error Resume Next
        ' Each button is detected by probing the parameter collection under Resume Next. When the
        ' lookup fails, the assignment is skipped and oParam keeps Nothing, which is read as
        ' "button not posted". Resetting oParam to Nothing after every probe keeps one probe's
        ' result from leaking into the next.
        oParam = oInfo.colFormParameter("cmdLogon")
        On Error GoTo 0
        If Not oParam Is Nothing Then
            bLogin = True
        Else
            bLogin = False
        End If
        oParam = Nothing

        On Error Resume Next
        oParam = oInfo.colFormParameter("cmdLogoff")
        On Error GoTo 0

        If Not oParam Is Nothing Then
            bLogoff = True
        Else
            bLogoff = False
        End If
        oParam = Nothing

        On Error Resume Next
        oParam = oInfo.colFormParameter("cmdGetPassword")
        On Error GoTo 0
        If Not oParam Is Nothing Then
            bGetPWD = True
        Else
            bGetPWD = False
        End If
        oParam = Nothing

        'Kennwortänderung
        On Error Resume Next
        oParam = oInfo.colFormParameter("cmdChangePWD")
        On Error GoTo 0
        If Not oParam Is Nothing Then
            bChangePWD = True
        Else
            bChangePWD = False
        End If
        oParam = Nothing

        ' Deactivation is detected with bItemExists instead of an error probe; the outcome has the
        ' same meaning as the probes above.
        If oInfo.colFormParameter.bItemExists("cmdSetInactive") Then
            bDeactivate = True
        End If

        ' Only one command is handled per request, in the fixed order login, logoff, get password,
        ' change password, deactivate. If none was posted, the final Else returns True without
        ' touching any state.
        If bLogin Then
            On Error Resume Next
            ' Missing fields leave the strings empty. Each login strategy then decides which of
            ' account, password and e-mail it actually needs.
            oParam = oInfo.colFormParameter("txtUser")
            On Error GoTo 0
            If Not oParam Is Nothing Then
                sAccount = oParam.sFirstValue
            End If
            oParam = Nothing

            On Error Resume Next
            oParam = oInfo.colFormParameter("txtPwd")
            On Error GoTo 0
            If Not oParam Is Nothing Then
                sPWD = oParam.sFirstValue
            End If
            oParam = Nothing

            On Error Resume Next
            oParam = oInfo.colFormParameter("txtEMail")
            On Error GoTo 0
            If Not oParam Is Nothing Then
                sEmail = oParam.sFirstValue
            End If
            oParam = Nothing


            ' mbLogin chooses the strategy from the site configuration and wraps it in the Login
            ' events. The cookie is written only when mbLogin returns True. gSetCookieInfo then
            ' fills the cookie or empties it, depending on chkLoginSaveState and on whether the
            ' password is non-empty.
            bLogin = mbLogin(oInfo, sAccount, sPWD, sEmail)
            If bLogin Then
                gSetCookieInfo(oInfo, sAccount, sPWD, sEmail)
            End If

        ElseIf bLogoff Then

            ' When mbLogoff is vetoed by a Logoff event, the request ends here with True, and the
            ' cookie and the redirect below are skipped.
            If Not mbLogoff(oInfo) Then
                gbRunAction = True
                Exit Function
            End If



            ' In this branch account, password and e-mail are still empty. The empty password
            ' forces gSetCookieInfo to blank both login cookies, so the stored login cannot be
            ' replayed.
            gSetCookieInfo(oInfo, sAccount, sPWD, sEmail)


            ' A logoff target attached to the layout that posted the form overrides the target
            ' chosen in mbLogoff. For example, layout 12 whose site type has TargetLogoff 40 sends
            ' the user to site 40; a result of 0 keeps mbLogoff's choice.
            lSiteType = glCInt(CType(oInfo.colFormParameter("FormSiteTypeClass3"), ASPCMSParameter).sFirstValue)

            If lSiteType <> 0 Then
                Dim lTarget As Integer

                lTarget = glGetDBValue(oInfo.oClientInfo, "TargetLogoff", "tdCMSLayouts inner join tdCMSLogin on tdCMSLayouts.SiteTypeID = tdCMSLogin.SiteTypeID ", "LayoutID=" & lSiteType)

                If lTarget <> 0 Then
                    oInfo.lSiteID = lTarget
                End If


            End If

        ElseIf bGetPWD Then

            On Error Resume Next
            oParam = oInfo.colFormParameter("txtUser")
            On Error GoTo 0
            If Not oParam Is Nothing Then
                sAccount = oParam.sFirstValue
            End If
            oParam = Nothing

            On Error Resume Next
            oParam = oInfo.colFormParameter("txtEMail")
            On Error GoTo 0
            If Not oParam Is Nothing Then
                sEmail = oParam.sFirstValue
            End If
            oParam = Nothing

            Dim lSimpleLogin As Integer
            Dim bSimpleLogin As Boolean
            ' SimpleLogin from tdCMSLogin controls what a password request needs. For any value
            ' other than 2 a valid e-mail must be entered. For 2 the account number is required,
            ' and an empty e-mail is filled from the records below.
            lSimpleLogin = glGetDBValue(oInfo.oClientInfo, "SimpleLogin", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID)
            bSimpleLogin = gbCBool(lSimpleLogin)
            If lSimpleLogin <> 2 Then
                If sEmail.Length = 0 Then
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie müssen Ihre E-Mail Adresse angeben.", oInfo.sLanguage)
                    gbRunAction = True
                    Exit Function
                End If
                ' gbCheckEmailAdress validates only the syntax of the address. Whether an account
                ' with that e-mail exists is decided later by mbGetPWD or mbGetPWDSimple.
                If Not gbCheckEmailAdress(sEmail) Then
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die E-Mail Adresse ist ungültig.", oInfo.sLanguage)
                    gbRunAction = True
                    Exit Function
                End If
            Else
                If sAccount = "" Then
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie müssen Ihre Nummer angeben.", oInfo.sLanguage)
                    gbRunAction = True
                    Exit Function
                End If


                If sEmail = "" Then
                    ' The lookups run in the order address, customer, supplier, representative,
                    ' employee number. Each runs only while sEmail is still empty, so the first
                    ' active, CMS-enabled record carrying the number supplies the address; a
                    ' number that is both a customer and a supplier number yields the customer's.
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses", "AddressNumber=" & gsStr2Sql(sAccount) & " and tdAddresses.InActive=0 and CMSEntry=-1")
                End If

                If sEmail = "" Then
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses  inner join tdCustomers on tdAddresses.AddressID = tdCustomers.AddressID", "CustomerNumber=" & gsStr2Sql(sAccount) & " and tdAddresses.InActive=0 and CMSEntry=-1")
                End If
                If sEmail = "" Then
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses  inner join tdSuppliers on tdAddresses.AddressID = tdSuppliers.AddressID", "SupplierNumber=" & gsStr2Sql(sAccount) & " and tdAddresses.InActive=0 and CMSEntry=-1")
                End If
                If sEmail = "" Then
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses  inner join tdRepresentatives on tdRepresentatives.AddressID = tdAddresses.AddressID", "RepresentativeNumber=" & gsStr2Sql(sAccount) & " and tdAddresses.InActive=0 and CMSEntry=-1")
                End If
                If sEmail = "" Then
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses  inner join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", "EmployeeNumber=" & gsStr2Sql(sAccount) & " and tdAddresses.InActive=0 and CMSEntry=-1")
                End If

            End If

            ' GetPWD before-handlers receive account, e-mail, the CMS info and the simple flag.
            ' They may rewrite any of them, and they may set OK to report that they already
            ' handled the request, which skips the built-in sending.
            Dim oChangePwdCol As New DynamicObject
            oChangePwdCol.Prop("Account") = sAccount
            oChangePwdCol.Prop("Email") = sEmail
            oChangePwdCol.Prop("CMSInfo") = oInfo
            oChangePwdCol.Prop("SimpleLogin") = bSimpleLogin

            ' A veto logs the handler message and leaves without assigning gbRunAction, so the
            ' method returns False and neither the success message nor a redirect is set.
            If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "GetPWD", "", oChangePwdCol, sMessage) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sMessage, "")
                oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject CMSLogin.GetPWD:" & sMessage)
                Exit Function
            End If

            ' Values are read back after the event, so a handler can, for example, switch a
            ' request to simple mode or replace the e-mail used for the mail.
            bSimpleLogin = oChangePwdCol.bProp("SimpleLogin", False)
            sAccount = oChangePwdCol.sProp("Account", "")
            sEmail = oChangePwdCol.sProp("Email", "")

            ' Without an OK from a handler, simple mode mails the password of every CMS-enabled
            ' record that has this e-mail (mbGetPWDSimple). Otherwise mbGetPWD resolves one
            ' account by its number.
            If Not oChangePwdCol.bPropExists("OK") Then
                If bSimpleLogin Then
                    bGetPWD = mbGetPWDSimple(oInfo, sEmail)
                Else
                    bGetPWD = mbGetPWD(oInfo, sAccount, sEmail)
                End If
            Else
                bGetPWD = oChangePwdCol.bProp("OK", False)
            End If

            ' A failed request still returns True. mbGetPWD writes Login_Errortext when it finds
            ' no account to mail; a failed mail send sets no text.
            If Not bGetPWD Then
                gbRunAction = True
                Exit Function
            End If

            oInfo.oCMSInfos.Prop("Login_Messagetext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Das Kennwort wurde erfolgreich verschickt.", oInfo.sLanguage)

            Dim lGroupID As Integer
            Dim lSiteID As Integer
            ' A configured target site takes precedence over a target group, and choosing one
            ' clears the other. For example, site 0 and group 7 gives group 7 with site 0, while
            ' site 15 and group 7 gives site 15 with group 0.
            lGroupID = glGetDBValue(oInfo.oClientInfo, "AskPasswordTargetGroupID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID, 0)
            lSiteID = glGetDBValue(oInfo.oClientInfo, "AskPasswordTargetSiteID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID, 0)
            If lSiteID <> 0 Then
                oInfo.lSiteID = lSiteID
                oInfo.lGroupID = 0
            ElseIf lGroupID <> 0 Then
                oInfo.lGroupID = lGroupID
                oInfo.lSiteID = 0
            End If


        ElseIf bChangePWD Then

            On Error Resume Next
            ' The field may carry more than one value. If bValuesEqual reports them unequal, the
            ' mismatch message is set and nothing is changed; otherwise sFirstValue supplies the
            ' new password. A missing field leaves sPWD empty.
            oParam = oInfo.colFormParameter("txtPwd")
            On Error GoTo 0

            If Not oParam Is Nothing Then
                If Not oParam.bValuesEqual Then
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie haben unterschiedliche Kennwörter angegeben.", oInfo.sLanguage)
                    gbRunAction = True
                    Exit Function
                End If
                sPWD = oParam.sFirstValue
            End If
            oParam = Nothing

            On Error Resume Next
            ' The old password gets the same multi-value check. Only after that is it compared
            ' with the stored value inside mbChangePWD.
            oParam = oInfo.colFormParameter("txtPwdOld")
            On Error GoTo 0
            If Not oParam Is Nothing Then
                If Not oParam.bValuesEqual Then
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie haben unterschiedliche Kennwörter angegeben.", oInfo.sLanguage)
                    gbRunAction = True
                    Exit Function
                End If
                sPWDOld = oParam.sFirstValue
            End If
            oParam = Nothing


            ' mbChangePWD checks that the user is logged in, verifies the old password, applies
            ' the password rules and the ChangePWD events, and writes its own error text. This
            ' branch only stops here on failure.
            If Not mbChangePWD(oInfo, sPWDOld, sPWD) Then
                gbRunAction = True
                Exit Function
            End If
            'PWD möglicherweise verschicken
            If gbGetDBValue(oInfo.oClientInfo, "AutoPWDMail", "tdCMSLogin", "SiteTypeID=" & gsCStr(oInfo.lCurrentSiteTypeID), False) Then
                Dim lAccountID As Integer
                Dim lAccountType As Integer
                Dim lAddressID As Integer

                lAccountID = 0
                lAccountType = 0

                lAccountType = oInfo.oCMSInfos.lProp("AccountType")
                If lAccountType = 1000 Then
                    lAccountID = oInfo.oCMSInfos.lProp("AccountID")
                Else
                    lAccountID = oInfo.oCMSInfos.lProp("AccountSubID")
                End If
                ' Contacts (type 1050) keep their own e-mail. For other types, tsEntities supplies
                ' the entity's table and key column, the address id is read from that row, and the
                ' address e-mail is used. sAccount is empty here, so the mail lists only the
                ' password.
                If lAccountType = 1050 Then
                    'Kontakt
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdContacts", "ContactID=" & gsCStr(lAccountID))
                Else
                    Dim sTable As String
                    Dim sDBIndexField As String
                    sTable = gsGetEntityTable(oInfo.oClientInfo, gsGetEntityName(oInfo.oClientInfo, lAccountType))
                    sDBIndexField = gsGetDBValue(oInfo.oClientInfo, "DBIndexField", "tsEntities", "EntityID=" & gsCStr(lAccountType), String.Empty, wfEnumDataSources.wfDataSourceData)
                    lAddressID = glGetDBValue(oInfo.oClientInfo, "AddressID", sTable, sDBIndexField & "=" & gsCStr(lAccountID))
                    sEmail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses", "AddressID=" & gsCStr(lAddressID))
                End If
                ' A failed mail stops before the change-password redirect. The password stays
                ' changed, because mbChangePWD has already committed.
                If Not mbSendPWDMail(oInfo, sAccount, sPWD, sEmail, wfEnumEMailStatus.wfEMailStatusChange) Then
                    gbRunAction = True
                    Exit Function
                End If
            End If



            ' Zielseite anpassen
            Dim lPwdGroupID As Integer
            Dim lPwdSiteID As Integer
            ' Same precedence as the other targets: ChangePasswordTargetSiteID beats
            ' ChangePasswordTargetGroupID, and zero in both keeps the current page.
            lPwdGroupID = glGetDBValue(oInfo.oClientInfo, "ChangePasswordTargetGroupID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID, 0)
            lPwdSiteID = glGetDBValue(oInfo.oClientInfo, "ChangePasswordTargetSiteID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID, 0)
            If lPwdSiteID <> 0 Then
                oInfo.lSiteID = lPwdSiteID
                oInfo.lGroupID = 0
            ElseIf lPwdGroupID <> 0 Then
                oInfo.lGroupID = lPwdGroupID
                oInfo.lSiteID = 0
            End If

        ElseIf bDeactivate Then

            Dim lAccountID As Integer
            Dim lAccountType As Integer
            Dim lAddressID As Integer

            lAccountID = 0
            lAccountType = 0

            ' The logged-in account is resolved with the same AccountID/AccountSubID rule as a
            ' password change.
            lAccountType = oInfo.oCMSInfos.lProp("AccountType")
            If lAccountType = 1000 Then
                lAccountID = oInfo.oCMSInfos.lProp("AccountID")
            Else
                lAccountID = oInfo.oCMSInfos.lProp("AccountSubID")
            End If
            ' A contact login deactivates only that contact row. Any other account type
            ' deactivates the whole address. Clearing CMSEntry removes the record from the
            ' CMSEntry=-1 filters used by gbLoginSimpleSub, the contact lookups and the password
            ' mail queries.
            If lAccountType = 1050 Then
                'Kontakt
                glDBUpdate(oInfo.oClientInfo, "tdContacts", "CMSEntry=0", "ContactID=" & lAccountID)
                glDBUpdate(oInfo.oClientInfo, "tdContacts", "NoNewsletters=-1", "ContactID=" & lAccountID)
            Else
                Dim sTable As String
                Dim sDBIndexField As String
                sTable = gsGetEntityTable(oInfo.oClientInfo, gsGetEntityName(oInfo.oClientInfo, lAccountType))
                sDBIndexField = gsGetDBValue(oInfo.oClientInfo, "DBIndexField", "tsEntities", "EntityID=" & gsCStr(lAccountType), String.Empty, wfEnumDataSources.wfDataSourceData)
                lAddressID = glGetDBValue(oInfo.oClientInfo, "AddressID", sTable, sDBIndexField & "=" & gsCStr(lAccountID))
                glDBUpdate(oInfo.oClientInfo, "tdAddresses", "CMSEntry=0", "AddressID=" & lAddressID)
                glDBUpdate(oInfo.oClientInfo, "tdAddresses", "NoNewsletters=-1", "AddressID=" & lAddressID)
            End If

            ' The session is logged off after the database change. mbLogoff's own logoff redirect
            ' is then overridden when deactivation targets are configured.
            mbLogoff(oInfo)

            Dim lGroupID As Integer
            Dim lSiteID As Integer
            ' Deactivation targets use the same site-before-group precedence as the other targets.
            lGroupID = glGetDBValue(oInfo.oClientInfo, "DeactivateTargetGroupID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID, 0)
            lSiteID = glGetDBValue(oInfo.oClientInfo, "DeactivateTargetSiteID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID, 0)
            If lSiteID <> 0 Then
                oInfo.lSiteID = lSiteID
                oInfo.lGroupID = 0
            ElseIf lGroupID <> 0 Then
                oInfo.lGroupID = lGroupID
                oInfo.lSiteID = 0
            End If

        Else
            gbRunAction = True
            Exit Function
        End If

        gbRunAction = True
        Exit Function

' Reached only from errors raised while the initial handler was still active, which means before
' the first probe's On Error GoTo 0.
Err_gbRunAction:

        gbRunAction = False
        Exit Function

    End Function

    ''' <summary>
    ''' Returns the plaintext CMS password of an account and creates one when none exists. A missing
    ''' row, detected through the sentinel default, gets a generated 10-character password, which is
    ''' encrypted and inserted. The encrypted value in hand is then decrypted exactly like a stored
    ''' one. Callers use this to guarantee that a password row exists, for example
    ''' gbSetPortalAddressEntry when called without a password.
    ''' </summary>
    Public Shared Function gsGetDBPWD(oInfo As ASPCMSInfo, lAccountID As Integer, lAccountType As Integer) As String
        Dim sResult As String
        sResult = gsGetDBValue(oInfo.oClientInfo, "Password", "tdCMSUsersPassword", "CMSAccountType = " & lAccountType & " AND " & "CMSAccount=" & lAccountID, wfEmptyPWD)


        If sResult = wfEmptyPWD Then
            sResult = gsCreatePassword(10)
            sResult = gsEncrypt(sResult, "")
            Dim sSQL As String
            ' Placeholders are replaced as plain text. Only the password goes through gsStr2Sql,
            ' because the two ids are integers.
            sSQL = "INSERT tdCMSUsersPassword(CMSAccount,CMSAccountType,Password) VALUES($1$,$2$,$3$)"
            sSQL = Replace(sSQL, "$1$", lAccountID)
            sSQL = Replace(sSQL, "$2$", lAccountType)
            sSQL = Replace(sSQL, "$3$", gsStr2Sql(sResult))
            glDBExecute(oInfo.oClientInfo, sSQL)
        End If
        sResult = gsDecrypt(sResult, "")

        Return sResult
    End Function
    ''' <summary>
    ''' Login with account number and e-mail. The account is tried as employee number, portal user
    ''' name, customer, supplier, representative and address number, in that order. A candidate
    ''' whose password does not match ends the whole attempt at once with the invalid-credentials
    ''' text instead of moving on to the next type. The ByRef arguments are not modified.
    ''' </summary>
    Public Function gbLogin(ByRef oInfo As ASPCMSInfo, ByRef sAccount As String, ByRef sEmail As String, ByRef sPWD As String) As Boolean

        Dim bResult As Boolean
        Dim lAddressID As Integer
        Dim lCustomerID As Integer
        Dim lContactID As Integer
        Dim oRst As Recordset
        Dim sPWDDB As String
        Dim sUserAccount As String
        Dim oRstUsers As Recordset

        Const wfSiteClassModeIDLoggedIn As Integer = 1
        ' Already logged in (FormMode_3 = 1): only the targets are re-applied via mbSetInfo(True),
        ' without checking the credentials again and without sending the login mail.
        If oInfo.oCMSInfos.lProp("FormMode_" & CStr(CInt(wfMySiteTypeClassID)), 0) = wfSiteClassModeIDLoggedIn Then
            mbSetInfo(oInfo, True)
            bResult = True
            Return bResult
        End If

        ' Both account and e-mail are required. Exit Function leaves bResult unassigned, so the
        ' function returns False.
        If sAccount = "" Or sEmail = "" Then
            bResult = False
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie haben nicht alle Anmeldedaten angegeben.", oInfo.sLanguage)
            Exit Function
        End If

        ' The user name from an earlier login is removed before checking. mbSetLoginInfo sets it
        ' again on success, and it stays empty for non-employees.
        oInfo.oCMSInfos.gbRemoveProperty("Login_UserName")

        'Keine Angabe Kundennummer
        '1. versuchen als User Name aufzufassen
        If oInfo.oCMSInfos.lProp("AccountID", 0) = 0 Then



            'Mitarbeiter
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,EmployeeID,Name1, Name2, EmployeeNumber,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", " InActive=0 and EMail=" & gsStr2Sql(sEmail) & " AND EmployeeNumber = " & gsStr2Sql(sAccount))
            ' The employee steps run only while no AccountID is in the session. A match needs the
            ' e-mail and the employee number on the same active CMS user. An employee linked to a
            ' system user account is checked against that user's password via gsGetUserPWD;
            ' otherwise the CMS password stored for the address with type 1000 is used.
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sUserAccount = oRst("UserAccount").sValue
                If sUserAccount <> "" Then
                    sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If
                Else
                    sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If

                End If

                ' The result of mbSetLoginInfo becomes bResult. If it fails, for example because
                ' of an exception, the later account types are still tried.
                bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("EmployeeID").lValue, oRst("EmployeeNumber").sValue, 0, "Employees", oRst("Name1").sValue, oRst("Name2").sValue, sUserAccount, sPWD)

            End If
        End If

        If Not bResult Then
            'Keine Angabe Kundennummer
            '1a. versuchen als User Name aufzufassen PORTAL
            If oInfo.oCMSInfos.lProp("AccountID", 0) = 0 Then

                ' Portal user name: every system user whose UserName equals the account and who is
                ' assigned to the current database is mapped through its initials to an employee
                ' UserAccount with the typed e-mail.
                oRstUsers = grsGetDBRecordset(oInfo.oClientInfo, "tsUsers.UserInitials", "tsUsers Inner join tsUserDatabases on tsUsers.UserInitials = tsUserDatabases.UserID", "DatabaseName=" & gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentDatabase) & " and UserName = " & gsStr2Sql(sAccount), "", "", wfEnumDataSources.wfDataSourceData)
                While Not oRstUsers.EOF


                    'Mitarbeiter
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,EmployeeID,Name1, Name2, EmployeeNumber,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", " InActive=0 and EMail=" & gsStr2Sql(sEmail) & " AND UserAccount = " & gsStr2Sql(oRstUsers("UserInitials").sValue))
                    If Not oRst.EOF Then
                        lAddressID = oRst("AddressID").lValue
                        sUserAccount = oRst("UserAccount").sValue
                        If sUserAccount <> "" Then
                            sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
                            If sPWD <> sPWDDB Then
                                bResult = False
                                oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                                Exit Function
                            End If
                        Else
                            sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                            If sPWD <> sPWDDB Then
                                bResult = False
                                oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                                Exit Function
                            End If

                        End If

                        bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("EmployeeID").lValue, oRst("EmployeeNumber").sValue, 0, "Employees", oRst("Name1").sValue, oRst("Name2").sValue, sUserAccount, sPWD)

                    End If
                    ' The loop does not stop at a match. With several matching users, each one is
                    ' checked and stored in turn, and the last one processed determines the login
                    ' state.
                    oRstUsers.MoveNext()
                End While
            End If


        End If


        ' Customers by number. The address e-mail is compared ignoring case. On a match, the
        ' address-level password (type 1000) is checked. Otherwise a CMS-enabled, active contact
        ' of that address with the typed e-mail is looked up and checked with its own contact
        ' password (type 1050).
        If Not bResult Then
            'Keine Angabe Kundennummer
            '2. Mailadresse

            'Kunde
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,CustomerID,Name1, Name2, CustomerNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdCustomers on tdCustomers.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and tdCustomers.InActive=0 and CustomerNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                If UCase(oRst("EMail").sValue) = UCase(sEmail) Then
                    lAddressID = oRst("AddressID").lValue
                    sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If
                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("CustomerID").lValue, oRst("CustomerNumber").sValue, 0, "Customers", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)

                    bResult = True


                Else

                    lAddressID = oRst("AddressID").lValue
                    lCustomerID = oRst("CustomerID").lValue
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", " tdContacts.InActive=0 and AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEmail))
                    If Not oRst.EOF Then
                        lContactID = oRst("ContactID").lValue
                        sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                        If sPWD <> sPWDDB Then
                            bResult = False
                            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                            Exit Function
                        End If
                        bResult = mbSetLoginInfo(oInfo, lAddressID, lCustomerID, oRst("ContactNumber").sValue, lContactID, "Customers", oRst("FirstName").sValue, oRst("LastName").sValue, "", sPWD)

                        bResult = True
                    Else
                        ' No contact with that e-mail: lAddressID is reset and bResult stays
                        ' False, so the supplier check follows.
                        lAddressID = 0
                    End If

                End If
            End If

        End If

        ' Suppliers use the same address-or-contact scheme. lCustomerID holds the supplier id here
        ' and is passed on as the sub-entity id.
        If Not bResult Then
            'Lieferant
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,SupplierID,Name1, Name2, SupplierNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdSuppliers on tdSuppliers.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and tdSuppliers.InActive=0 and SupplierNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                If UCase(oRst("EMail").sValue) = UCase(sEmail) Then
                    lAddressID = oRst("AddressID").lValue
                    sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If

                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("SupplierID").lValue, oRst("SupplierNumber").sValue, 0, "Suppliers", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)


                Else

                    lAddressID = oRst("AddressID").lValue
                    lCustomerID = oRst("SupplierID").lValue
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", " tdContacts.InActive=0 and AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEmail))
                    If Not oRst.EOF Then
                        lContactID = oRst("ContactID").lValue
                        sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                        If sPWD <> sPWDDB Then
                            bResult = False
                            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                            Exit Function
                        End If
                        bResult = mbSetLoginInfo(oInfo, lAddressID, lCustomerID, oRst("ContactNumber").sValue, lContactID, "Suppliers", oRst("FirstName").sValue, oRst("LastName").sValue, "", sPWD)
                    Else
                        lAddressID = 0
                    End If
                End If
            End If

        End If

        ' Representatives use the same scheme. Unlike customers and suppliers, only the address
        ' row's InActive flag is tested.
        If Not bResult Then
            'Vertreter
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,RepresentativeID,Name1, Name2, RepresentativeNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdRepresentatives on tdRepresentatives.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and RepresentativeNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                If UCase(oRst("EMail").sValue) = UCase(sEmail) Then
                    lAddressID = oRst("AddressID").lValue
                    sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If
                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("RepresentativeID").lValue, oRst("RepresentativeNumber").sValue, 0, "Representatives", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)

                Else

                    lAddressID = oRst("AddressID").lValue
                    lCustomerID = oRst("RepresentativeID").lValue
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", " tdContacts.InActive=0 and AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEmail))
                    If Not oRst.EOF Then

                        lContactID = oRst("ContactID").lValue
                        sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                        If sPWD <> sPWDDB Then
                            bResult = False
                            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                            Exit Function
                        End If
                        bResult = mbSetLoginInfo(oInfo, lAddressID, lCustomerID, oRst("ContactNumber").sValue, lContactID, "Representatives", oRst("FirstName").sValue, oRst("LastName").sValue, "", sPWD)
                    Else
                        lAddressID = 0
                    End If
                End If
            End If

        End If


        ' Plain addresses: the address id also serves as the sub-entity id, so AccountSubID equals
        ' AccountID for such a login.
        If Not bResult Then
            'Adresse
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMail,tdAddresses.AddressID,Name1, Name2, AddressNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID", " tdAddresses.InActive=0 and AddressNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                If UCase(oRst("EMail").sValue) = UCase(sEmail) Then
                    lAddressID = oRst("AddressID").lValue
                    sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If
                    bResult = mbSetLoginInfo(oInfo, lAddressID, lAddressID, oRst("AddressNumber").sValue, 0, "Addresses", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)
                Else

                    lAddressID = oRst("AddressID").lValue
                    lCustomerID = oRst("AddressID").lValue
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", " tdContacts.InActive=0 and AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEmail))
                    If Not oRst.EOF Then
                        lContactID = oRst("ContactID").lValue
                        sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                        If sPWD <> sPWDDB Then
                            bResult = False
                            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                            Exit Function
                        End If
                        ' In this contact case the last name is passed as Name1 and the first name
                        ' as Name2.
                        bResult = mbSetLoginInfo(oInfo, lAddressID, lAddressID, oRst("ContactNumber").sValue, lContactID, "Addresses", oRst("LastName").sValue, oRst("FirstName").sValue, "", sPWD)
                    Else
                        lAddressID = 0
                    End If

                End If
            End If
        End If


        ' On success, mbSetInfo(False) applies the configured status flags and targets, sends the
        ' login notification and switches the language.
        If Not bResult Then
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Diese Kennung ist nicht zugelassen.", oInfo.sLanguage)
        Else
            mbSetInfo(oInfo, False)
        End If

        Return bResult

    End Function
    ''' <summary>
    ''' E-mail-only login. Every active CMS user address with this e-mail is tried, sorted by
    ''' UserAccount descending, and the first whose password matches is kept. Employees with a user
    ''' account are checked against the system user password. If no address matches, CMS-enabled
    ''' active contacts with that e-mail are tried with their contact passwords. gbLoginSimpleSub
    ''' then classifies the winner.
    ''' </summary>
    Private Function mbLoginSimple(ByRef oInfo As ASPCMSInfo, ByRef sEmail As String, ByRef sPWD As String) As Boolean
        Dim lAddressID As Integer
        Dim lContactID As Integer
        Dim oRst As Recordset
        Dim sPWDDB As String
        Dim sUserAccount As String = ""

        oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " left join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and EMail = " & gsStr2Sql(sEmail), "", "UserAccount desc")
        While Not oRst.EOF
            lAddressID = oRst("AddressID").lValue
            sUserAccount = oRst("UserAccount").sValue
            If sUserAccount = "" Then
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
            Else
                sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
            End If
            ' Exit While keeps the matching ids. On a mismatch the ids are reset, so a loop that
            ' ends without a match leaves lAddressID at 0, which starts the contact search below.
            If sPWD = sPWDDB Then
                Exit While
            End If
            lAddressID = 0
            sUserAccount = ""
            oRst.MoveNext()
        End While

        If lAddressID = 0 Then
            'Keine Adresse, dann Kontakte
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "AddressID,ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", " tdContacts.InActive=0 and CMSEntry=-1 AND Email = " & gsStr2Sql(sEmail))
            While Not oRst.EOF
                lContactID = oRst("ContactID").lValue
                lAddressID = oRst("AddressID").lValue
                sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                ' Contacts are reset the same way, so a fruitless search reaches gbLoginSimpleSub
                ' with both ids at 0, and it then reports the not-permitted message.
                If sPWD = sPWDDB Then
                    Exit While
                Else
                    lAddressID = 0
                    lContactID = 0
                End If
                oRst.MoveNext()
            End While

        End If
        ' sUserAccount is non-empty only when an employee row with a user account matched. The
        ' contact path always passes it empty.
        Return gbLoginSimpleSub(oInfo, lAddressID, lContactID, sUserAccount, sPWD)


    End Function
    ''' <summary>
    ''' Turns an address, and optionally a contact, that the caller has already accepted into a
    ''' login. It does not check sPWD; it only passes it on to mbSetLoginInfo. The address is
    ''' classified as employee, customer, supplier, representative or plain address in that order,
    ''' each requiring an active, CMS-enabled address, and the first hit wins. gbSendPWD also calls
    ''' it to obtain Login_EntityNumber.
    ''' </summary>
    Public Function gbLoginSimpleSub(ByRef oInfo As ASPCMSInfo, lAddressID As Integer, lContactID As Integer, sUserAccount As String, sPWD As String) As Boolean
        Dim bResult As Boolean
        Dim oRst As Recordset
        Dim sFirstName As String = ""
        Dim sLastName As String = ""

        '03.11.2015
        'Da der Contact nicht nochmal abgerufen wird
        'Daher hier nochmal den Namen ziehen
        If lContactID <> 0 Then
            ' The contact's names replace the address names in the login display. A missing
            ' contact is only logged; the address login still proceeds, with empty names because
            ' the branches below fill names only when lContactID is 0.
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "AddressID,ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", " tdContacts.InActive=0 and AddressID =" & lAddressID & " and ContactID = " & lContactID)
            If Not oRst.EOF Then
                sFirstName = oRst("FirstName").sValue
                sLastName = oRst("LastName").sValue
            Else
                oInfo.oClientInfo.LogSysEvent("Ansprechpartner existiert nicht:" & lContactID & "-" & lAddressID)
            End If
        End If

        If lAddressID <> 0 Then

            ' bResult starts False, so the employee check always runs first.
            If Not bResult Then

                ' Employees need an active, CMS-enabled address but no InActive flag of their own.
                ' Customers and suppliers below also require their own row to be active.
                oRst = grsGetDBRecordset(oInfo.oClientInfo, "EmployeeID,EmployeeNumber,Name1,Name2", "tdAddresses inner join tdEmployees on tdAddresses.AddressID = tdEmployees.AddressID", "tdAddresses.InActive=0 and tdAddresses.AddressID=" & lAddressID & " and CMSEntry=-1")
                If Not oRst.EOF Then
                    If lContactID = 0 Then
                        sFirstName = oRst("Name1").sValue
                        sLastName = oRst("Name2").sValue
                    End If

                    ' Only the employee branch passes the system user account. mbSetLoginInfo uses
                    ' it to find or create a linked client session; the other types pass an empty
                    ' string.
                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("EmployeeID").lValue, oRst("EmployeeNumber").sValue, lContactID, "Employees", sFirstName, sLastName, sUserAccount, sPWD)

                End If
            End If

            If Not bResult Then

                oRst = grsGetDBRecordset(oInfo.oClientInfo, "CustomerID,CustomerNumber,Name1,Name2", "tdAddresses inner join tdCustomers on tdAddresses.AddressID = tdCustomers.AddressID", "tdAddresses.InActive=0 and tdCustomers.InActive=0 and tdAddresses.AddressID=" & lAddressID & " and CMSEntry=-1")
                If Not oRst.EOF Then
                    If lContactID = 0 Then
                        sFirstName = oRst("Name1").sValue
                        sLastName = oRst("Name2").sValue
                    End If

                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("CustomerID").lValue, oRst("CustomerNumber").sValue, lContactID, "Customers", sFirstName, sLastName, "", sPWD)


                End If
            End If

            If Not bResult Then

                oRst = grsGetDBRecordset(oInfo.oClientInfo, "SupplierID,SupplierNumber,Name1,Name2", "tdAddresses inner join tdSuppliers on tdAddresses.AddressID = tdSuppliers.AddressID", "tdAddresses.InActive=0 and tdSuppliers.InActive=0 and tdAddresses.AddressID=" & lAddressID & " and CMSEntry=-1")
                If Not oRst.EOF Then
                    If lContactID = 0 Then
                        sFirstName = oRst("Name1").sValue
                        sLastName = oRst("Name2").sValue
                    End If

                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("SupplierID").lValue, oRst("SupplierNumber").sValue, lContactID, "Suppliers", sFirstName, sLastName, "", sPWD)


                End If
            End If

            If Not bResult Then

                oRst = grsGetDBRecordset(oInfo.oClientInfo, "RepresentativeID,RepresentativeNumber,Name1,Name2", "tdAddresses inner join tdRepresentatives on tdAddresses.AddressID = tdRepresentatives.AddressID", "tdAddresses.InActive=0 and tdAddresses.AddressID=" & lAddressID & " and CMSEntry=-1")
                If Not oRst.EOF Then
                    If lContactID = 0 Then
                        sFirstName = oRst("Name1").sValue
                        sLastName = oRst("Name2").sValue
                    End If

                    bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("RepresentativeID").lValue, oRst("RepresentativeNumber").sValue, lContactID, "Representatives", sFirstName, sLastName, "", sPWD)


                End If
            End If


            If Not bResult Then

                oRst = grsGetDBRecordset(oInfo.oClientInfo, "AddressNumber,Name1,Name2", "tdAddresses", "tdAddresses.InActive=0 and tdAddresses.AddressID=" & lAddressID & " and CMSEntry=-1")
                If Not oRst.EOF Then
                    If lContactID = 0 Then
                        sFirstName = oRst("Name1").sValue
                        sLastName = oRst("Name2").sValue
                    End If

                    ' A plain address uses its own id as sub-entity id and AddressNumber as the
                    ' displayed number.
                    bResult = mbSetLoginInfo(oInfo, lAddressID, lAddressID, oRst("AddressNumber").sValue, lContactID, "Addresses", sFirstName, sLastName, "", sPWD)


                End If
            End If

        End If
        If Not bResult Then
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Diese Kennung ist nicht zugelassen.", oInfo.sLanguage)
        Else
            mbSetInfo(oInfo, False)
        End If

        Return bResult
    End Function
    ''' <summary>
    ''' Login with account number only. The order is the same as in gbLogin: employee number, portal
    ''' user name, customer, supplier, representative, address number. There is no e-mail comparison
    ''' and no contact fallback, so only address-level accounts (type 1000) can log in this way. A
    ''' password mismatch on the first record found ends the attempt.
    ''' </summary>
    Public Function gbLoginWithoutMail(ByRef oInfo As ASPCMSInfo, ByRef sAccount As String, ByRef sPWD As String) As Boolean

        Dim bResult As Boolean
        Dim lAddressID As Integer
        Dim oRst As Recordset
        Dim sPWDDB As String
        Dim sUserAccount As String
        Dim oRstUsers As Recordset

        Const wfSiteClassModeIDLoggedIn As Integer = 1
        ' Already logged in: only the targets are re-applied, as in gbLogin.
        If oInfo.oCMSInfos.lProp("FormMode_" & CStr(CInt(wfMySiteTypeClassID)), 0) = wfSiteClassModeIDLoggedIn Then
            mbSetInfo(oInfo, True)
            bResult = True
            Return bResult
        End If

        ' Only the account is required here; an empty password is compared like any other value.
        If sAccount = "" Then
            bResult = False
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie haben nicht alle Anmeldedaten angegeben.", oInfo.sLanguage)
            Exit Function
        End If

        oInfo.oCMSInfos.gbRemoveProperty("Login_UserName")

        'Keine Angabe Kundennummer
        '1. versuchen als User Name aufzufassen
        If oInfo.oCMSInfos.lProp("AccountID", 0) = 0 Then



            'Mitarbeiter
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,EmployeeID,Name1, Name2, EmployeeNumber,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and EmployeeNumber = " & gsStr2Sql(sAccount))
            ' The first active CMS employee with that number decides. The password source follows
            ' the same rule as in gbLogin.
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sUserAccount = oRst("UserAccount").sValue
                If sUserAccount <> "" Then
                    sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If
                Else
                    sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                    If sPWD <> sPWDDB Then
                        bResult = False
                        oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                        Exit Function
                    End If

                End If

                bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("EmployeeID").lValue, oRst("EmployeeNumber").sValue, 0, "Employees", oRst("Name1").sValue, oRst("Name2").sValue, sUserAccount, sPWD)

            End If
        End If

        If Not bResult Then
            'Keine Angabe Kundennummer
            '1a. versuchen als User Name aufzufassen PORTAL
            If oInfo.oCMSInfos.lProp("AccountID", 0) = 0 Then

                ' Portal user names are resolved as in gbLogin, but the employee is found by
                ' UserAccount alone. A match does not end the loop, so the last matching user
                ' determines the stored login.
                oRstUsers = grsGetDBRecordset(oInfo.oClientInfo, "tsUsers.UserInitials", "tsUsers Inner join tsUserDatabases on tsUsers.UserInitials = tsUserDatabases.UserID", "DatabaseName=" & gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentDatabase) & " and UserName = " & gsStr2Sql(sAccount), "", "", wfEnumDataSources.wfDataSourceData)
                While Not oRstUsers.EOF


                    'Mitarbeiter
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,EmployeeID,Name1, Name2, EmployeeNumber,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", " InActive=0  AND UserAccount = " & gsStr2Sql(oRstUsers("UserInitials").sValue))
                    If Not oRst.EOF Then
                        lAddressID = oRst("AddressID").lValue
                        sUserAccount = oRst("UserAccount").sValue
                        If sUserAccount <> "" Then
                            sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
                            If sPWD <> sPWDDB Then
                                bResult = False
                                oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                                Exit Function
                            End If
                        Else
                            sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                            If sPWD <> sPWDDB Then
                                bResult = False
                                oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                                Exit Function
                            End If

                        End If

                        bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("EmployeeID").lValue, oRst("EmployeeNumber").sValue, 0, "Employees", oRst("Name1").sValue, oRst("Name2").sValue, sUserAccount, sPWD)

                    End If
                    oRstUsers.MoveNext()
                End While
            End If


        End If


        ' Customer by number without an e-mail check: the address-level password of the first
        ' active customer row decides.
        If Not bResult Then
            'Kunde
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,CustomerID,Name1, Name2, CustomerNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdCustomers on tdCustomers.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and tdCustomers.InActive=0 and CustomerNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                If sPWD <> sPWDDB Then
                    bResult = False
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                    Exit Function
                End If
                bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("CustomerID").lValue, oRst("CustomerNumber").sValue, 0, "Customers", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)

                bResult = True

            End If
        End If

        ' Suppliers, checked the same way as customers.
        If Not bResult Then
            'Lieferant
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,SupplierID,Name1, Name2, SupplierNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdSuppliers on tdSuppliers.AddressID = tdAddresses.AddressID", "tdAddresses.InActive=0 and tdSuppliers.InActive=0 and SupplierNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                If sPWD <> sPWDDB Then
                    bResult = False
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                    Exit Function
                End If

                bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("SupplierID").lValue, oRst("SupplierNumber").sValue, 0, "Suppliers", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)

            End If
        End If

        ' Representatives, with only the address InActive flag tested.
        If Not bResult Then
            'Vertreter
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,RepresentativeID,Name1, Name2, RepresentativeNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdRepresentatives on tdRepresentatives.AddressID = tdAddresses.AddressID", " tdAddresses.InActive=0 and RepresentativeNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                If sPWD <> sPWDDB Then
                    bResult = False
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                    Exit Function
                End If
                bResult = mbSetLoginInfo(oInfo, lAddressID, oRst("RepresentativeID").lValue, oRst("RepresentativeNumber").sValue, 0, "Representatives", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)

            End If
        End If


        ' Plain addresses, with the address id doubling as sub-entity id.
        If Not bResult Then
            'Adresse
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMail,tdAddresses.AddressID,Name1, Name2, AddressNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID", " tdAddresses.InActive=0 and AddressNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                If sPWD <> sPWDDB Then
                    bResult = False
                    oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Die Anmeldeinformationen sind ungültig.", oInfo.sLanguage)
                    Exit Function
                End If
                bResult = mbSetLoginInfo(oInfo, lAddressID, lAddressID, oRst("AddressNumber").sValue, 0, "Addresses", oRst("Name1").sValue, oRst("Name2").sValue, "", sPWD)

            End If
        End If


        If Not bResult Then
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Diese Kennung ist nicht zugelassen.", oInfo.sLanguage)
        Else
            mbSetInfo(oInfo, False)
        End If

        Return bResult

    End Function
    ''' <summary>
    ''' Writes a successful login into oCMSInfos and the session cache. It sets account type 1000
    ''' with the sub-entity id, or type 1050 with the contact id when lContactID is non-zero. It
    ''' also sets the per-entity global id, customer and country, permission groups, FormMode_3 =
    ''' LoggedIn and the display fields. Any exception is logged and the function returns False,
    ''' leaving the properties that were already written in place.
    ''' </summary>
    Private Function mbSetLoginInfo(ByRef oInfo As ASPCMSInfo, lAddressID As Integer, lAddressSubID As Integer, sAddressSubNumber As String, lContactID As Integer, sEntity As String, sName1 As String, sName2 As String, sUserAccount As String, sPWD As String) As Boolean

        Dim lAccountID As Integer
        Dim lAddressSubType As Integer
        Dim lAccountType As Integer
        Dim lCustomerID As Integer
        Dim sEntityDesc As String = ""
        Dim sAccountPermissionGroups As String
        Dim sClientID As String
        Dim lShoppingCartID As Integer

        Try

            oInfo.oCMSInfos.Prop("Global_AddressID") = lAddressID

            ' A contact login overrides the entity with "Contacts", so the Select below takes the
            ' Contacts case. None of WebShopCustomerID, Global_SupplierID, Global_EmployeeID or
            ' Global_RepresentativeID is set, and lAddressSubType stays 0. For example, contact
            ' 901 of customer 55 gives AccountType 1050, AccountSubID 901 and AddressSubType 0.
            If lContactID = 0 Then
                lAccountType = 1000
                lAccountID = lAddressSubID
            Else
                lAccountType = 1050
                sEntity = "Contacts"
                lAccountID = lContactID
                oInfo.oCMSInfos.Prop("Global_ContactID") = lContactID
            End If


            ' Sub-type numbers stored in AddressSubType and handed to the shopping-cart login:
            ' 1100 customer, 1200 supplier, 1300 employee, 1500 representative, 1000 plain
            ' address.
            Select Case sEntity

                Case "Customers"
                    oInfo.oCMSInfos.Prop("Login_EntityDesc") = gsTranslateUserLanguage(oInfo.oClientInfo, "Kunde", oInfo.sLanguage)

                    gbSetClientValue(oInfo.oClientInfo, "WebShopCustomerID", lAddressSubID)
                    lAddressSubType = 1100

                Case "Suppliers"
                    oInfo.oCMSInfos.Prop("Login_EntityDesc") = gsTranslateUserLanguage(oInfo.oClientInfo, "Lieferant", oInfo.sLanguage)
                    lAddressSubType = 1200

                    oInfo.oCMSInfos.Prop("Global_SupplierID") = lAddressSubID

                Case "Employees"
                    oInfo.oCMSInfos.Prop("Login_EntityDesc") = gsTranslateUserLanguage(oInfo.oClientInfo, "Mitarbeiter", oInfo.sLanguage)
                    lAddressSubType = 1300
                    oInfo.oCMSInfos.Prop("Global_EmployeeID") = lAddressSubID

                Case "Representatives"
                    oInfo.oCMSInfos.Prop("Login_EntityDesc") = gsTranslateUserLanguage(oInfo.oClientInfo, "Vertreter", oInfo.sLanguage)
                    lAddressSubType = 1500
                    oInfo.oCMSInfos.Prop("Global_RepresentativeID") = lAddressSubID

                Case "Addresses"
                    oInfo.oCMSInfos.Prop("Login_EntityDesc") = gsTranslateUserLanguage(oInfo.oClientInfo, "Adresse", oInfo.sLanguage)
                    lAddressSubType = 1000
                Case "Contacts"
                    oInfo.oCMSInfos.Prop("Login_EntityDesc") = gsTranslateUserLanguage(oInfo.oClientInfo, "Ansprechpartner", oInfo.sLanguage)

            End Select
            If sEntityDesc = "Customers" Then
                Call gbSetClientValue(oInfo.oClientInfo, "WebShopCustomerID", lAddressSubID)
                oInfo.oCMSInfos.Prop("Global_CustomerID") = lAddressSubID
                oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_CustomerID", oInfo.oCMSInfos.lProp("Global_CustomerID", 0))

            Else
                ' Global_CustomerID comes from tdCustomers by address. A supplier or employee
                ' whose address is also a customer therefore gets that customer's id. The value is
                ' mirrored into the session cache under DataView/Info.
                lCustomerID = glGetDBValue(oInfo.oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & lAddressID)
                oInfo.oCMSInfos.Prop("Global_CustomerID") = lCustomerID
                oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_CustomerID", oInfo.oCMSInfos.lProp("Global_CustomerID", 0))

            End If

            ' The country is the country of the address that belongs to that customer id. It is
            ' also stored in the session cache so code outside oCMSInfos can read it.
            oInfo.oCMSInfos.Prop("Global_CountryID") = gsGetDBValue(oInfo.oClientInfo, "Country", "tdCustomers c INNER JOIN tdAddresses a ON a.AddressID=c.AddressID", "c.CustomerID=" & gsCStr(oInfo.oCMSInfos.lProp("Global_CustomerID", 0)))
            'Das aktuelle Land wird in userinfo gespeichert
            oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_CountryID", oInfo.oCMSInfos.sProp("Global_CountryID", ""))

            ' AccountID always holds the address id. AccountSubID holds the sub-entity id for type
            ' 1000 and the contact id for 1050. mbChangePWD and the deactivate branch rely on this
            ' split: passwords of type 1000 are keyed by AccountID, and those of type 1050 by
            ' AccountSubID.
            oInfo.oCMSInfos.Prop("AccountID") = lAddressID
            oInfo.oCMSInfos.Prop("AccountSubID") = lAccountID
            oInfo.oCMSInfos.Prop("AddressSubType") = lAddressSubType
            oInfo.oCMSInfos.Prop("AddressSubID") = lAddressSubID
            ' The permission groups are computed once at login from address and contact and then
            ' cached in AccountPermissionGroups for the session.
            sAccountPermissionGroups = CMSPermissions.Permission.sGetPermissionGroupsAddress(oInfo.oClientInfo, lAddressID, lContactID)
            oInfo.oCMSInfos.Prop("AccountPermissionGroups") = sAccountPermissionGroups
            oInfo.oCMSInfos.Prop("FormMode_" & CStr(CInt(wfMySiteTypeClassID))) = wfEnumSiteClassModeID.wfSiteClassModeIDLoggedIn


            oInfo.oCMSInfos.Prop("Login_Entity") = sEntity
            oInfo.oCMSInfos.Prop("Login_EntityNumber") = sAddressSubNumber
            oInfo.oCMSInfos.Prop("Login_Name1") = sName1
            oInfo.oCMSInfos.Prop("Login_Name2") = sName2
            oInfo.oCMSInfos.Prop("AccountType") = lAccountType
            oInfo.oCMSInfos.Prop("Login_UserName") = sUserAccount
            ' Looks for a system client session of the user account that is already flagged
            ' CMSUsed -1 or 2. Without one, the current session is reused when it belongs to the
            ' same user; otherwise a new system login is made with sPWD. If that yields no id, the
            ' user's session first in FirstAccess order is taken and flagged CMSUsed=2; a reused
            ' or new id is flagged -1. mbLogoff reads this flag.
            sClientID = gsGetDBValue(oInfo.oClientInfo, "ClientID", "tsClients", "(CMSUsed=-1 OR CMSUsed=2) and UserInitials=" & gsStr2Sql(sUserAccount), "", wfEnumDataSources.wfDataSourceData)
            'Update Demo user:
            If sClientID = String.Empty Then
                If oInfo.oClientInfo.oClientProperties.sCurrentUser = sUserAccount Then
                    oInfo.oCMSInfos.Prop("Login_ClientID") = oInfo.oClientInfo.sClientID
                Else
                    oInfo.oCMSInfos.Prop("Login_ClientID") = gsLoginUser(gsGetUserLoginName(oInfo.oClientInfo, sUserAccount), sPWD, oInfo.oClientInfo.oClientProperties.sCurrentDatabase, oInfo.oClientInfo.sAppName, oInfo.oClientInfo.oClientProperties.lDivisionNr, Date.Today)
                End If
                If oInfo.oCMSInfos.sProp("Login_ClientID", "").Length = 0 Then
                    Dim oRst As Recordset
                    oRst = grsGetDBRecordset(oInfo.oClientInfo, "ClientID", "tsClients", "UserInitials=" & gsStr2Sql(sUserAccount), "", "FirstAccess", wfEnumDataSources.wfDataSourceData)
                    If Not oRst.EOF Then
                        sClientID = oRst(0).sValue
                    End If
                    oRst.Close()
                    oInfo.oCMSInfos.Prop("Login_ClientID") = sClientID
                    glDBUpdate(oInfo.oClientInfo, "tsClients", "CMSUsed=2", "ClientID=" & gsStr2Sql(oInfo.oCMSInfos.sProp("Login_ClientID", "")), wfEnumDataSources.wfDataSourceData)
                Else
                    glDBUpdate(oInfo.oClientInfo, "tsClients", "CMSUsed=-1", "ClientID=" & gsStr2Sql(oInfo.oCMSInfos.sProp("Login_ClientID", "")), wfEnumDataSources.wfDataSourceData)
                End If

            Else
                oInfo.oCMSInfos.Prop("Login_ClientID") = sClientID
            End If


            ' The shopping cart gets the address, the account id and the sub-type. The cart id is
            ' read from the session cache only after this call, so a value stored by the call is
            ' picked up.
            Call CMSShoppingCart.ShoppingCartFunctions.gbSetLoginInfo(oInfo.oClientInfo, lAddressID, lAccountID, lAddressSubType)

            lShoppingCartID = oInfo.oClientInfo.oSessionCache.glGetValue("DataView", "Info", "Global_ShoppingCartID", 0)
            oInfo.oCMSInfos.Prop("Global_ShoppingCartID") = lShoppingCartID

            mbSetLoginInfo = True
        Catch ex As Exception
            oInfo.oClientInfo.LogSysEvent("Fehler bei Login: " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Applies the configured effects of a login from the tdCMSLogin row of the login site type:
    ''' status flags, redirect targets and, unless bOnlyTarget is set, the notification mail and the
    ''' language switch. oInfo.lCurrentSiteTypeID is swapped to that site type while the row is read
    ''' and is restored at the end. The function always returns True.
    ''' </summary>
    Private Function mbSetInfo(oInfo As ASPCMSInfo, bOnlyTarget As Boolean) As Boolean
        Dim lStatus As Integer
        Dim lCurrentSiteTypeID As Integer
        Dim lSiteTypeLogin As Integer
        Dim oRst As Recordset
        Dim sEMailLogin As String
        Dim sLanguage As String

        ' mlGetDefaultLoginSiteType falls back to another login configuration when the current
        ' site type has none, so a page without its own login row still applies one.
        lSiteTypeLogin = mlGetDefaultLoginSiteType(oInfo)
        lCurrentSiteTypeID = oInfo.lCurrentSiteTypeID
        oInfo.lCurrentSiteTypeID = lSiteTypeLogin

        gbStatusSetValue(oInfo, wfEnumStatusAccount.wfStatusAccountID, CStr(oInfo.oCMSInfos.lProp("AccountID", 0)))
        gbStatusSetValue(oInfo, wfEnumStatusGlobals.wfStatusCMSUsed, "-1")


        oRst = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID)
        If Not oRst.EOF Then
            sEMailLogin = oRst("EMailLogin").sValue

            ' The row names the status ids to set. B2BStatusFlag receives -1, TargetStatus
            ' receives the address id and TargetStatusSub receives the sub-entity id. mbLogoff
            ' resets the same three ids to 0.
            lStatus = oRst("B2BStatusFlag").lValue
            gbStatusSetValue(oInfo, lStatus, "-1")

            lStatus = oRst("TargetStatus").lValue
            gbStatusSetValue(oInfo, lStatus, CStr(oInfo.oCMSInfos.lProp("AccountID", 0)))
            lStatus = oRst("TargetStatusSub").lValue
            gbStatusSetValue(oInfo, lStatus, CStr(oInfo.oCMSInfos.lProp("AddressSubID", 0)))


            'Doppelanmeldung 
            If oInfo.oCMSInfos.lProp("TEMPDeepLogin", 0) = 0 Then
                If oRst("TargetLogin").lValue <> 0 Then
                    oInfo.lSiteID = oRst("TargetLogin").lValue
                    oInfo.lGroupID = 0
                ElseIf oRst("TargetLoginGroup").lValue <> 0 Then
                    oInfo.lGroupID = oRst("TargetLoginGroup").lValue
                    oInfo.lSiteID = 0
                End If
                oInfo.lCurrentGroupID = glCInt(oInfo.lGroupID)
                oInfo.lCurrentSiteID = glCInt(oInfo.lSiteID)
            End If
            If Not bOnlyTarget Then


                ' The notification goes to the configured EMailLogin address only on a full login,
                ' not when a logged-in user merely has targets re-applied.
                If sEMailLogin <> "" Then
                    mbSendEMail(oInfo, sEMailLogin)
                End If

                Dim lAddressID As Integer
                lAddressID = oInfo.oCMSInfos.lProp("AccountID", 0)
                If lAddressID <> 0 Then
                    ' The address language is adopted only when it appears in tdCMSShowLanguages
                    ' (inner join). An unsupported or empty language leaves oInfo.sLanguage
                    ' unchanged.
                    sLanguage = gsGetDBValue(oInfo.oClientInfo, "Language", "tdAddresses inner join tdCMSShowLanguages on tdAddresses.Language = tdCMSShowLanguages.ShowLanguage", "AddressID=" & lAddressID)
                    If sLanguage <> "" Then
                        oInfo.sLanguage = sLanguage
                    End If
                End If


            End If
        End If
        oInfo.lCurrentSiteTypeID = lCurrentSiteTypeID
        mbSetInfo = True
    End Function

    ''' <summary>
    ''' Chooses the login strategy from tdCMSLogin.SimpleLogin and runs it between the CMSAddin
    ''' Login before and after events. A rejected login sets FormMode_3 to LoginError and still
    ''' returns True, so the state, not this result, tells success from failure. False comes only
    ''' from an event veto, which also adds the handler message to oErrors.
    ''' </summary>
    Private Function mbLogin(oInfo As ASPCMSInfo, sAccount As String, sPWD As String, sEmail As String) As Boolean

        Dim bResult As Boolean

        Dim lStatus As wfEnumStatus
        Dim lTarget As Integer

        Dim sMsg As String
        Dim sTarget As String = ""
        Dim sEnums As String = ""
        Dim oDyn As New DynamicObject
        Dim lLoginType As Integer
        Dim bSimpleLogin As Boolean
        Dim bLoginWithoutMail As Boolean = False

        lLoginType = glGetDBValue(oInfo.oClientInfo, "SimpleLogin", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID)
        ' Standard leaves both flags False. SimpleNoCheck is handled exactly like Simple in this
        ' method.
        Select Case lLoginType
            Case wfEnumLoginType.wfLoginTypeStandard
            Case wfEnumLoginType.wfLoginTypeSimple, wfEnumLoginType.wfLoginTypeSimpleNoCheck
                bSimpleLogin = True
            Case wfEnumLoginType.wfLoginTypeWithoutMail
                bLoginWithoutMail = True
        End Select

        ' Before-handlers can rewrite account, e-mail, password and the simple flag. They can also
        ' set Result to bypass the built-in check entirely.
        oDyn.Prop("Info") = oInfo
        oDyn.Prop("SimpleLogin") = bSimpleLogin
        oDyn.Prop("Account") = sAccount
        oDyn.Prop("Email") = sEmail
        oDyn.Prop("PWD") = sPWD
        If Not dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "Login", "", oDyn, sEnums) Then
            oInfo.oClientInfo.oErrors.bAdd(0, sEnums, "")
            oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject CMSLogin.Login:" & sEnums)
            Exit Function
        End If
        ' Values are read back so handler changes take effect. The without-mail mode is decided by
        ' the configuration only and cannot be switched through the event object.
        sAccount = oDyn.sProp("Account")
        sEmail = oDyn.sProp("Email")
        sPWD = oDyn.sProp("PWD")
        bSimpleLogin = oDyn.bProp("SimpleLogin", False)

        If oDyn.bPropExists("Result") Then
            bResult = oDyn.bProp("Result")
        Else
            If bSimpleLogin Then
                bResult = mbLoginSimple(oInfo, sEmail, sPWD)
            Else
                If bLoginWithoutMail Then
                    bResult = gbLoginWithoutMail(oInfo, sAccount, sPWD)
                Else
                    bResult = gbLogin(oInfo, sAccount, sEmail, sPWD)
                End If

            End If
        End If
        ' After-handlers see the final Result. Because the object is passed on, they could change
        ' it, but the value is not read back.
        oDyn.Prop("Result") = bResult

        If Not dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "Login", "", oDyn, sEnums) Then
            oInfo.oClientInfo.oErrors.bAdd(0, sEnums, "")
            oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject CMSLogin.Login:" & sEnums)
            Exit Function
        End If

        If Not bResult Then 'nicht verarbeitet aus Simple-login
            ' The login error state is what makes gbRunAction's after-pass reset to LoggedOff and
            ' what keeps the cookie from carrying a logged-in state.
            oInfo.oCMSInfos.Prop("FormMode_" & CStr(CInt(wfMySiteTypeClassID))) = wfEnumSiteClassModeID.wfSiteClassModeIDLoginError
            mbLogin = True
            Exit Function
        End If

        Dim lLoginTarget As Integer


        If lLoginTarget <> 0 Then

            Dim lSiteID As Integer

            lSiteID = glGetDBValue(oInfo.oClientInfo, "TargetLogin", "tdCMSLayouts inner join tdCMSLogin on tdCMSLayouts.SiteTypeID = tdCMSLogin.SiteTypeID ", "LayoutID=" & lLoginTarget)
            If lSiteID <> 0 Then
                oInfo.lSiteID = lSiteID
            End If
        End If


        mbLogin = bResult

    End Function
    ''' <summary>
    ''' Logs the current session out. After the Logoff before-event it releases a linked system
    ''' client session, removes the account and Login_ properties and their session-cache copies,
    ''' and resets statuses and FormMode_3. It then applies the logoff target and cache clearing
    ''' configured for the current site type. It returns False only when an event vetoes.
    ''' </summary>
    Private Function mbLogoff(oInfo As ASPCMSInfo) As Boolean

        Dim bResult As Boolean
        Dim lStatus As wfEnumStatus
        Dim oRst As Recordset
        Dim sMsg As String = ""
        Dim lLoginSaveState As Integer
        Dim bClearCache As Boolean

        If Not dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "Logoff", "", oInfo, sMsg) Then
            oInfo.oClientInfo.oErrors.bAdd(0, sMsg, "")
            oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject CMSLogin.Logoff:" & sMsg)
            Exit Function
        End If


        ' When Login_ClientID differs from this request's client, state Used is reset to 0 and
        ' state UsedLogin logs that client off. When it is the request's own client, only
        ' UsedLogin is reset to 0 and the session itself stays.
        If oInfo.oCMSInfos.sProp("Login_ClientID", "") <> "" Then

            lLoginSaveState = glGetDBValue(oInfo.oClientInfo, "CMSUsed", "tsClients", "ClientID=" & gsStr2Sql(oInfo.oCMSInfos.sProp("Login_ClientID", "")), 0, wfEnumDataSources.wfDataSourceData)
            If oInfo.oClientInfo.sClientID <> oInfo.oCMSInfos.sProp("Login_ClientID", "") Then
                Select Case lLoginSaveState
                    Case wfEnumLoginSaveState.wfLoginSaveStateUsed
                        glDBUpdate(oInfo.oClientInfo, "tsClients", "CMSUsed=0", "ClientID=" & gsStr2Sql(oInfo.oCMSInfos.sProp("Login_ClientID", "")), wfEnumDataSources.wfDataSourceData)
                    Case wfEnumLoginSaveState.wfLoginSaveStateUsedLogin
                        ClientLogin.gbLogoff(oInfo.oCMSInfos.sProp("Login_ClientID", ""), oInfo.oClientInfo.sAppName)
                End Select
            Else
                Select Case lLoginSaveState
                    Case wfEnumLoginSaveState.wfLoginSaveStateUsedLogin
                        glDBUpdate(oInfo.oClientInfo, "tsClients", "CMSUsed=0", "ClientID=" & gsStr2Sql(oInfo.oCMSInfos.sProp("Login_ClientID", "")), wfEnumDataSources.wfDataSourceData)
                End Select

            End If
        End If

        ' These keys mirror the ones written by mbSetLoginInfo. Global_ContactID, Global_AddressID
        ' and the entity-specific Global_ ids are not removed here.
        oInfo.oCMSInfos.gbRemoveProperty("AccountID")
        oInfo.oCMSInfos.gbRemoveProperty("AccountSubID")
        oInfo.oCMSInfos.gbRemoveProperty("AccountType")
        oInfo.oCMSInfos.gbRemoveProperty("AddressSubType")
        oInfo.oCMSInfos.gbRemoveProperty("AddressSubID")
        oInfo.oCMSInfos.gbRemoveProperty("AccountPermissionGroups")

        oInfo.oCMSInfos.gbRemoveProperty("Login_Entity")
        oInfo.oCMSInfos.gbRemoveProperty("Login_EntityDesc")
        oInfo.oCMSInfos.gbRemoveProperty("Login_EntityNumber")
        oInfo.oCMSInfos.gbRemoveProperty("Login_Name1")
        oInfo.oCMSInfos.gbRemoveProperty("Login_Name2")
        oInfo.oCMSInfos.gbRemoveProperty("Login_ClientID")
        oInfo.oCMSInfos.gbRemoveProperty("Login_UserName")
        oInfo.oCMSInfos.gbRemoveProperty("Global_CustomerID")
        ' The session-cache copies must be cleared together with the properties, otherwise
        ' DataView code would still see the previous customer, country and cart.
        oInfo.oClientInfo.oSessionCache.gbClearValue("DataView", "Info", "Global_CustomerID")
        oInfo.oCMSInfos.gbRemoveProperty("Global_CountryID")
        oInfo.oClientInfo.oSessionCache.gbClearValue("DataView", "Info", "Global_CountryID")

        oInfo.oCMSInfos.gbRemoveProperty("Global_ShoppingCartID")
        oInfo.oClientInfo.oSessionCache.gbClearValue("DataView", "Info", "Global_ShoppingCartID")

        gbStatusSetValue(oInfo, wfEnumStatusGlobals.wfStatusCMSUsed, "0")
        gbStatusSetValue(oInfo, wfEnumStatusAccount.wfStatusAccountID, "")


        ' Removes the web shop customer binding that mbSetLoginInfo sets for customer logins.
        gbClearClientValue(oInfo.oClientInfo, "WebShopCustomerID")

        oInfo.oCMSInfos.Prop("FormMode_" & CStr(CInt(wfMySiteTypeClassID))) = wfEnumSiteClassModeID.wfSiteClassModeIDLoggedOff

        ' Unlike mbSetInfo, this uses the current site type directly, without the default
        ' fallback.
        oRst = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID)
        If Not oRst.EOF Then

            lStatus = oRst("B2BStatusFlag").lValue
            gbStatusSetValue(oInfo, lStatus, "0")
            lStatus = oRst("TargetStatus").lValue
            gbStatusSetValue(oInfo, lStatus, CStr(0))
            lStatus = oRst("TargetStatusSub").lValue
            gbStatusSetValue(oInfo, lStatus, CStr(0))


            'Logoff
            If oRst("TargetLogoff").lValue <> 0 Or oRst("TargetLogoffGroup").lValue <> 0 Then
                oInfo.lSiteID = oRst("TargetLogoff").lValue
                oInfo.lGroupID = oRst("TargetLogoffGroup").lValue
                If oInfo.lGroupID = 0 And oInfo.lSiteID <> 0 Then
                    oInfo.lGroupID = glGetDBValue(oInfo.oClientInfo, "MainSiteGroupID", "tdCMSSites", "SiteID=" & oInfo.lSiteID)
                End If

                oInfo.lCurrentSiteID = oInfo.lSiteID
                oInfo.lCurrentGroupID = glCInt(oInfo.lGroupID)
            End If
            'Cache löschen

            bClearCache = oRst("ClearCache").bValue
            ' ClearCache drops the cached CMS configuration from the client values and flags oInfo
            ' to reload it.
            If bClearCache Then
                gbClearClientValue(oInfo.oClientInfo, "CMSConfig")
                oInfo.bReloadConfig = True
            End If


        End If
        If Not dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "Logoff", "", oInfo, sMsg) Then
            oInfo.oClientInfo.oErrors.bAdd(0, sMsg, "")
            oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject CMSLogin.Logoff:" & sMsg)
            Exit Function
        End If


        mbLogoff = True
    End Function

    ''' <summary>
    ''' Password mail for e-mail-only sites. Every active, CMS-enabled address with that e-mail gets
    ''' its own mail and a log entry. The password comes from the system user for employees with an
    ''' account, otherwise from gsGetDBPWD, which creates one if missing. Contacts are searched only
    ''' when no address row was found. The function always returns True, so gbRunAction shows the
    ''' success message even when nothing matched.
    ''' </summary>
    Private Function mbGetPWDSimple(ByRef oInfo As ASPCMSInfo, ByRef sEmail As String) As Boolean
        Dim lAddressID As Integer
        Dim lContactID As Integer
        Dim oRst As Recordset
        Dim sPWDDB As String
        Dim sUserAccount As String = ""
        Dim sRemoteHost As String = ""

        oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " left join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", "tdAddresses.InActive=0 and EMail = " & gsStr2Sql(sEmail) & " AND CMSEntry=-1")
        While Not oRst.EOF
            lAddressID = oRst("AddressID").lValue
            sUserAccount = oRst("UserAccount").sValue
            If sUserAccount = "" Then
                sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
            Else
                sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
            End If
            ' Every matching row is mailed separately, and the send result is not evaluated.
            mbSendPWDMail(oInfo, "", sPWDDB, sEmail, wfEnumEMailStatus.wfEMailStatusSend)


            ' REMOTE_ADDR is optional. Without a request, or on any error, the host stays empty
            ' and is logged that way.
            Try
                sRemoteHost = oInfo.oRequest.ServerVariables("REMOTE_ADDR")
            Catch ex As Exception

            End Try
            gbLogSendPwd(oInfo.oClientInfo, sUserAccount, oInfo.oClientInfo.oClientProperties.sCurrentDatabase, lAddressID, 0, 4, sEmail, sRemoteHost)
            oRst.MoveNext()
        End While

        If lAddressID = 0 Then
            'Keine Adresse, dann Kontakte
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "AddressID,ContactID,EMail,FirstName,LastName,ContactNumber", "tdContacts", "tdContacts.InActive=0 and CMSEntry=-1 AND Email = " & gsStr2Sql(sEmail))
            While Not oRst.EOF
                lContactID = oRst("ContactID").lValue
                lAddressID = oRst("AddressID").lValue
                sPWDDB = gsGetDBPWD(oInfo, lContactID, 1050)
                mbSendPWDMail(oInfo, "", sPWDDB, sEmail, wfEnumEMailStatus.wfEMailStatusSend)
                Try
                    sRemoteHost = oInfo.oRequest.ServerVariables("REMOTE_ADDR")
                Catch ex As Exception

                End Try
                gbLogSendPwd(oInfo.oClientInfo, sUserAccount, oInfo.oClientInfo.oClientProperties.sCurrentDatabase, lAddressID, lContactID, 4, sEmail, sRemoteHost)

                oRst.MoveNext()
            End While

        End If

        Return True
    End Function

    ''' <summary>
    ''' Password mail for an account number. Customer, supplier, representative, employee and
    ''' address numbers are tried in that order until one branch sets bResult. A password is
    ''' generated where none is stored. The mail goes to the e-mail of the chosen record, and the
    ''' request is logged together with the remote address.
    ''' </summary>
    Private Function mbGetPWD(ByRef oInfo As ASPCMSInfo, ByRef sAccount As String, sEMailInput As String) As Boolean
        Dim bResult As Boolean
        Dim lAddressID As Integer
        Dim lContactID As Integer
        Dim oRst As Recordset
        Dim sPWDDB As String = ""
        Dim sEMail As String = ""
        Dim sMsg As String = ""
        Dim sUserAccount As String = ""
        Dim sUserName As String = ""
        Dim oMailClient As New dorrador.Sys.Email.EmailClient
        Dim sRemoteHost As String = ""

        ' A missing number stops the request with the "enter your customer number" text and
        ' returns False.
        If sAccount = "" Then
            bResult = False
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Bitte geben Sie Ihre Kundennummer an.", oInfo.sLanguage)
            Exit Function
        End If

        'Kunde
        oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,CustomerID,Name1, Name2, CustomerNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdCustomers on tdCustomers.AddressID = tdAddresses.AddressID", " CustomerNumber = " & gsStr2Sql(sAccount))
        If Not oRst.EOF Then
            lAddressID = oRst("AddressID").lValue
            sUserName = oRst("Name1").sValue
            sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
            sEMail = oRst("eMail").sValue
        End If
        ' Address level: with an address e-mail, no stored password yet, and a typed e-mail that
        ' is empty or equal ignoring case, a password is created for the address. Any other found
        ' address looks for a CMS-enabled contact with the typed e-mail. A contact with an e-mail
        ' gets its password, created if missing; without such a contact, the address password read
        ' above is used.
        If sEMail <> "" And sPWDDB = wfEmptyPWD And (sEMailInput = "" Or UCase(sEMail) = UCase(sEMailInput)) Then
            'Nur wenn eindeutig
            sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
            bResult = True
        ElseIf lAddressID <> 0 Then
            'Keine Adresse, dann Kontakte
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName", "tdContacts", " AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEMailInput))
            If Not oRst.EOF Then
                sUserName = oRst("FirstName").sValue & " " & oRst("LastName").sValue
                lContactID = oRst("ContactID").lValue
                sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                sEMail = oRst("eMail").sValue
                'Nur wenn eindeutig
                If sEMail <> "" Then
                    If sPWDDB = wfEmptyPWD Then
                        sPWDDB = gsGetDBPWD(oInfo, lContactID, 1050)
                    End If
                    bResult = True
                End If
            Else
                If sPWDDB = "" Then
                    sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                End If
                bResult = True
            End If
        End If

        If Not bResult Then

            'Lieferant
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,SupplierID,Name1, Name2, SupplierNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdSuppliers on tdSuppliers.AddressID = tdAddresses.AddressID", " SupplierNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sUserName = oRst("Name1").sValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                sEMail = oRst("eMail").sValue
            End If
            ' Suppliers use the customer scheme, except that this first test does not compare the
            ' typed e-mail.
            If sEMail <> "" And sPWDDB = wfEmptyPWD Then
                sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                bResult = True
            ElseIf lAddressID <> 0 Then
                'Keine Adresse, dann Kontakte
                oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName", "tdContacts", " AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEMailInput))
                If Not oRst.EOF Then
                    sUserName = oRst("FirstName").sValue & " " & oRst("LastName").sValue
                    lContactID = oRst("ContactID").lValue
                    sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                    sEMail = oRst("eMail").sValue
                    'Nur wenn eindeutig
                    If sEMail <> "" Then
                        If sPWDDB = wfEmptyPWD Then
                            sPWDDB = gsGetDBPWD(oInfo, lContactID, 1050)
                        End If
                        bResult = True
                    End If
                Else
                    If sPWDDB = "" Then
                        sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                    End If
                    bResult = True
                End If
            End If
        End If

        If Not bResult Then

            'Vertreter
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,RepresentativeID,Name1, Name2, RepresentativeNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdRepresentatives on tdRepresentatives.AddressID = tdAddresses.AddressID", " RepresentativeNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sUserName = oRst("Name1").sValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                sEMail = oRst("eMail").sValue
            End If
            ' Representatives use the same scheme as suppliers.
            If sEMail <> "" And sPWDDB = wfEmptyPWD Then
                sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                bResult = True
            ElseIf lAddressID <> 0 Then
                'Keine Adresse, dann Kontakte
                oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName", "tdContacts", " AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEMailInput))
                If Not oRst.EOF Then
                    sUserName = oRst("FirstName").sValue & " " & oRst("LastName").sValue
                    lContactID = oRst("ContactID").lValue
                    sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                    sEMail = oRst("eMail").sValue
                    'Nur wenn eindeutig
                    If sEMail <> "" Then
                        If sPWDDB = wfEmptyPWD Then
                            sPWDDB = gsGetDBPWD(oInfo, lContactID, 1050)
                        End If
                        bResult = True
                    End If
                Else
                    If sPWDDB = "" Then
                        sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                    End If
                    bResult = True
                End If
            End If
        End If

        If Not bResult Then
            'Mitarbeiter
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,EmployeeID,Name1, Name2, EmployeeNumber,UserAccount", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID" & " inner join tdEmployees on tdEmployees.AddressID = tdAddresses.AddressID", " EmployeeNumber = " & gsStr2Sql(sAccount))
            ' Employee numbers: an employee with a system user account gets that user's password
            ' and the address e-mail. An employee without one gets the CMS password, created if
            ' missing, and sEMail is not assigned in that case. bResult is set as soon as the
            ' number matches.
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sUserAccount = gsCStr(oRst("UserAccount"))
                sUserName = sUserAccount

                If sUserAccount <> "" Then
                    sPWDDB = gsGetUserPWD(oInfo.oClientInfo, oInfo.oClientInfo.sAppName, sUserAccount)
                    sEMail = gsCStr(oRst("eMail"))
                Else
                    sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                End If

                bResult = True
            End If
        End If

        If Not bResult Then

            'Adresse
            oRst = grsGetDBRecordset(oInfo.oClientInfo, "EMAil,tdAddresses.AddressID,AddressID,Name1, Name2, AddressNumber", "tdCMSUsers " & " inner join tdAddresses on tdCMSUsers.CMSAccount = tdAddresses.AddressID", " AddressNumber = " & gsStr2Sql(sAccount))
            If Not oRst.EOF Then
                lAddressID = oRst("AddressID").lValue
                sUserName = oRst("Name1").sValue
                sPWDDB = msGetPWD(oInfo, lAddressID, 1000)
                sEMail = oRst("eMail").sValue
            End If
            ' Plain addresses use the customer scheme, including the typed e-mail comparison.
            If sEMail <> "" And sPWDDB = wfEmptyPWD And (sEMailInput = "" Or UCase(sEMail) = UCase(sEMailInput)) Then
                'Nur wenn eindeutig
                sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                bResult = True
            ElseIf lAddressID <> 0 Then
                'Keine Adresse, dann Kontakte
                oRst = grsGetDBRecordset(oInfo.oClientInfo, "ContactID,EMail,FirstName,LastName", "tdContacts", " AddressID = " & lAddressID & " AND CMSEntry=-1 AND Email = " & gsStr2Sql(sEMailInput))
                If Not oRst.EOF Then
                    sUserName = oRst("FirstName").sValue & " " & oRst("LastName").sValue
                    lContactID = oRst("ContactID").lValue
                    sPWDDB = msGetPWD(oInfo, lContactID, 1050)
                    sEMail = oRst("eMail").sValue
                    'Nur wenn eindeutig
                    If sEMail <> "" Then
                        If sPWDDB = wfEmptyPWD Then
                            sPWDDB = gsGetDBPWD(oInfo, lContactID, 1050)
                        End If
                        bResult = True
                    End If
                Else
                    If sPWDDB = "" Then
                        sPWDDB = gsGetDBPWD(oInfo, lAddressID, 1000)
                    End If
                    bResult = True
                End If
            End If
        End If


        ' The request succeeds only if the mail succeeds. The log entry is written whatever
        ' mbSendPWDMail returned.
        If Not bResult Then
            mbGetPWD = False
            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Es ist keine EMail Adresse hinterlegt, um Ihnen das Kennwort zuzusenden.", oInfo.sLanguage)
        Else

            mbGetPWD = mbSendPWDMail(oInfo, sAccount, sPWDDB, sEMail, wfEnumEMailStatus.wfEMailStatusSend)

            Try
                sRemoteHost = oInfo.oRequest.ServerVariables("REMOTE_ADDR")
            Catch ex As Exception

            End Try
            gbLogSendPwd(oInfo.oClientInfo, sUserAccount, oInfo.oClientInfo.oClientProperties.sCurrentDatabase, lAddressID, lContactID, 4, sEMail, sRemoteHost)

        End If

    End Function


    ''' <summary>
    ''' Builds and sends a password mail. The default body is an HTML table with the account number
    ''' (omitted when sAccount is empty) and the password. SendPWDMail before-handlers receive every
    ''' value and can deliver the mail themselves by setting Return True. Otherwise the mail is
    ''' stored through gbSaveMail.
    ''' </summary>
    Private Function mbSendPWDMail(oInfo As ASPCMSInfo, sAccount As String, sDBPWD As String, sEmail As String, wfEMailStatus As wfEnumEMailStatus) As Boolean
        Dim lMySiteID As Integer
        Dim lSiteGroup As Integer
        Dim oMySite As ASPCMSInfo
        Dim sMailBody As String
        Dim oCMSClass As ASPCMSMain
        Dim oMailClient As New dorrador.Sys.Email.EmailClient
        Dim oParameters As DynamicObject
        Dim sMsg As String

        sMailBody = ""

        ' These two CMS properties choose a CMS page or group whose rendered content becomes the
        ' mail body. Both at 0 means the built-in table is sent as plain text.
        lMySiteID = glGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName='PWDMailSiteID'", 0)

        lSiteGroup = glGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName='PWDMailSiteGroupID'", 0)

        sMailBody = sMailBody & "<TABLE>"

        If sAccount <> "" Then

            sMailBody = sMailBody & "<TR>"
            sMailBody = sMailBody & "<TD>"
            sMailBody = sMailBody & gsTranslateUserLanguage(oInfo.oClientInfo, "Nummer:", oInfo.sLanguage)
            sMailBody = sMailBody & "</TD>"
            sMailBody = sMailBody & "<TD>"
            sMailBody = sMailBody & sAccount & vbCrLf()
            sMailBody = sMailBody & "</TD>"
            sMailBody = sMailBody & "</TR>"
        End If

        sMailBody = sMailBody & "<TR>"
        sMailBody = sMailBody & "<TD>"
        sMailBody = sMailBody & gsTranslateUserLanguage(oInfo.oClientInfo, "Kennwort:", oInfo.sLanguage)
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "<TD>"
        sMailBody = sMailBody & sDBPWD & vbCrLf()
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "</TR>"


        sMailBody = sMailBody & "</TABLE>"

        oParameters = New dorrador.Sys.Tools.DynamicObject
        oParameters.Prop("SiteID") = lMySiteID
        oParameters.Prop("SiteGroupID") = lSiteGroup
        oParameters.Prop("EMail") = sEmail
        oParameters.Prop("Account") = sAccount
        oParameters.Prop("DBPWD") = sDBPWD
        oParameters.Prop("Status") = wfEMailStatus
        oParameters.Prop("MailBody") = sMailBody
        oParameters.Prop("Return") = False
        oParameters.Prop("CMSInfo") = oInfo

        sMsg = String.Empty

        ' A veto adds the message to oErrors and returns False without sending anything.
        If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddInLogin", "SendPWDMail", String.Empty, oParameters, sMsg) Then
            oInfo.oClientInfo.oErrors.bAdd(sMsg)
            oInfo.oClientInfo.LogSysEvent("Fehler in CMSAddInLogin - SendPWDMail: " & sMsg)
            Return False
        End If

        ' Return defaults to False, so the built-in sending runs unless a handler explicitly
        ' claims the mail.
        mbSendPWDMail = oParameters.bProp("Return", False)
        oParameters.gbClear()
        If Not mbSendPWDMail Then

            Dim lLettersID As Integer
            Dim lMailID As Integer
            Dim sToEMail As String

            lLettersID = 0
            lMailID = 0

            ' The address passed to gbSaveMail next to the user's e-mail is the PasswordEMail
            ' property of CMS 1. When that is empty, the EMail_Support setting is used.
            sToEMail = gsGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName=" & gsStr2Sql("PasswordEMail"), "")
            If String.IsNullOrEmpty(sToEMail) Then
                sToEMail = gsGetSetting(oInfo.oClientInfo, "EMail_Support", "")
            End If
            mbSendPWDMail = True

            If lMySiteID = 0 And lSiteGroup = 0 Then
                ' The HTML table is converted to plain text and saved as a plain-text mail. A
                ' failed save returns False.
                mbSendPWDMail = dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oInfo.oClientInfo, lLettersID, lMailID, sToEMail, sEmail, String.Empty, String.Empty, gsTranslateUserLanguage(oInfo.oClientInfo, "Kennwortanforderung", oInfo.sLanguage), gsConvert2Plain(sMailBody), wfEnumMailTextTypes.wfMailTextTypePlain, True)
                If Not mbSendPWDMail Then
                    Return False
                End If
            Else

                'CMS Call (erstmal nur bei Test Gültig):
                oCMSClass = New ASPCMSMain
                ' Rendering uses a separate ASPCMSInfo that carries only the client, the request
                ' and the SSL flag.
                oMySite = New ASPCMSInfo

                oMySite.oClientInfo = oInfo.oClientInfo
                oMySite.oRequest = oInfo.oRequest
                oMySite.bSSL = oInfo.bSSL

                sMailBody = oCMSClass.gsGetCMSDirekt(oMySite, lMySiteID, lSiteGroup, True)

                ' The placeholders $Login_PWDMailUser$, $Login_PWDMailPWD$ and
                ' $Login_PWDMailEMail$ are replaced after rendering. With an empty account, its
                ' placeholder is replaced by nothing.
                sMailBody = Replace(sMailBody, "$Login_PWDMailUser$", sAccount)
                sMailBody = Replace(sMailBody, "$Login_PWDMailPWD$", sDBPWD)
                sMailBody = Replace(sMailBody, "$Login_PWDMailEMail$", sEmail)

                mbSendPWDMail = dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oInfo.oClientInfo, lLettersID, lMailID, sToEMail, sEmail, String.Empty, String.Empty, gsTranslateUserLanguage(oInfo.oClientInfo, "Kennwortanforderung", oInfo.sLanguage), sMailBody, wfEnumMailTextTypes.wfMailTextTypeHTML, True)
                If Not mbSendPWDMail Then
                    Return False
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads a stored password without creating one. It returns wfEmptyPWD when tdCMSUsersPassword
    ''' has no row for the id/type pair, otherwise the decrypted value. The login paths use this so
    ''' that checking credentials inserts no rows; gsGetDBPWD is the creating counterpart.
    ''' </summary>
    Private Shared Function msGetPWD(oInfo As ASPCMSInfo, lAccountID As Integer, lAccountType As Integer) As String
        Dim sResult As String
        sResult = gsGetDBValue(oInfo.oClientInfo, "Password", "tdCMSUsersPassword", "CMSAccount=" & lAccountID & " AND " & "CMSAccountType= " & lAccountType, wfEmptyPWD)

        If sResult <> wfEmptyPWD Then
            sResult = gsDecrypt(sResult, "")
        End If
        Return sResult
    End Function
    ''' <summary>
    ''' Replaces the stored password of an account. When UsePasswordSecurity is set for CMS 1, the
    ''' rules are checked first and failures go to oErrors. The old row is then deleted and a new
    ''' one inserted, so this works whether or not a row existed.
    ''' </summary>
    Public Function gbSetPWD(oClientinfo As dorrador.Sys.Data.ClientInfo, lAccountType As Integer, lAccountID As Integer, sPWD As String) As Boolean
        Dim oAspCMS As New ASPCMSInfo
        Dim sPWDEnc As String
        Dim sSQL As String
        Dim sMessage As String

        sPWDEnc = gsEncrypt(sPWD, "")

        'Check Password Security

        If glGetDBValue(oClientinfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("UsePasswordSecurity") & " AND CMSID=1") = True Then

            sMessage = String.Empty
            If Not gbCheckPasswordSecurity(oClientinfo, sPWD, sMessage) Then
                oClientinfo.oErrors.bAdd(sMessage)
                Return False
            End If

        End If

        ' Delete then insert keeps exactly one password row per account id and type.
        Call glDBDelete(oClientinfo, "tdCMSUsersPassword", "CMSAccount=" & lAccountID & " AND " & "CMSAccountType=" & lAccountType)

        sSQL = "Insert into tdCMSUsersPassword(CMSAccount,CMSAccountType,Password) Values($1$,$2$,$3$)"
        sSQL = Replace(sSQL, "$1$", lAccountID)
        sSQL = Replace(sSQL, "$2$", lAccountType)
        sSQL = Replace(sSQL, "$3$", gsStr2Sql(sPWDEnc))
        Call glDBExecute(oClientinfo, sSQL)
        Return True
    End Function
    ''' <summary>
    ''' Convenience overload that mails with status Send. It resolves to the ClientInfo overload
    ''' below, which builds the ASPCMSInfo.
    ''' </summary>
    Public Function gbSendPWD(oClientinfo As dorrador.Sys.Data.ClientInfo, lAccountType As Integer, lAccountID As Integer) As Boolean
        Return gbSendPWD(oClientinfo, lAccountType, lAccountID, wfEnumEMailStatus.wfEMailStatusSend)
    End Function
    ''' <summary>
    ''' Mails an account's password, generating one if missing, to the address e-mail for type 1000
    ''' and to the contact e-mail otherwise. gbLoginSimpleSub is run on oInfo first to fill
    ''' Login_EntityNumber, the number printed in the mail. It writes login properties into oInfo;
    ''' the ClientInfo overloads pass a freshly built object.
    ''' </summary>
    Public Function gbSendPWD(oInfo As ASPCMSInfo, lAccountType As Integer, lAccountID As Integer, wfEMailStatus As wfEnumEMailStatus) As Boolean
        Dim sPWD As String
        Dim lAddressID As Integer
        Dim sEMail As String
        Dim sAccount As String
        sPWD = gsGetDBPWD(oInfo, lAccountID, lAccountType)


        ' For type 1000 the account id is the address id. For contacts the address is looked up
        ' from tdContacts so the classification can find the owning entity.
        If lAccountType = 1000 Then
            gbLoginSimpleSub(oInfo, lAccountID, 0, "", sPWD)
            sEMail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses", "AddressID=" & lAccountID)
        Else
            lAddressID = glGetDBValue(oInfo.oClientInfo, "AddressID", "tdContacts", "ContactID=" & lAccountID)
            gbLoginSimpleSub(oInfo, lAddressID, lAccountID, "", sPWD)
            sEMail = gsGetDBValue(oInfo.oClientInfo, "EMail", "tdContacts", "ContactID=" & lAccountID)
        End If
        sAccount = oInfo.oCMSInfos.sProp("Login_EntityNumber", "")

        Return mbSendPWDMail(oInfo, sAccount, sPWD, sEMail, wfEMailStatus)

    End Function
    ''' <summary>
    ''' Builds a minimal ASPCMSInfo around the client, with no request and bNoFormTag set. Callers
    ''' such as gbSetPortalAddressEntry can then mail passwords outside a page request.
    ''' </summary>
    Public Function gbSendPWD(oClientinfo As dorrador.Sys.Data.ClientInfo, lAccountType As Integer, lAccountID As Integer, wfEMailStatus As wfEnumEMailStatus) As Boolean
        'Info Objekt bauen
        Dim oInfo As New ASPCMSInfo
        oInfo.oClientInfo = oClientinfo
        oInfo.bNoFormTag = True
        Return gbSendPWD(oInfo, lAccountType, lAccountID, wfEMailStatus)
    End Function
    ''' <summary>
    ''' Changes the logged-in account's password inside a transaction. Type 1000 is keyed by
    ''' AccountID, any other type by AccountSubID, and 0 means nobody is logged in. The old password
    ''' must equal msGetPWD's result. ChangePWD handlers may replace PWDNew or veto by writing
    ''' Login_Errortext, and the after-event can also veto; both roll back. The success text is also
    ''' put into Login_Errortext.
    ''' </summary>
    Private Shared Function mbChangePWD(ByRef oInfo As ASPCMSInfo, sPWDOld As String, sPWDNew As String) As Boolean
        Dim lAccountID As Integer
        Dim lAccountType As Integer
        Dim oDyn As New dorrador.Sys.Tools.DynamicObject
        Dim sPWDDB As String
        Dim sMsg As String = ""
        Dim sEmail As String = String.Empty

        Try

            lAccountType = oInfo.oCMSInfos.lProp("AccountType")
            If lAccountType = 1000 Then
                lAccountID = oInfo.oCMSInfos.lProp("AccountID")
            Else
                lAccountID = oInfo.oCMSInfos.lProp("AccountSubID")
            End If


            If lAccountID = 0 Then
                oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Sie sind nicht angemeldet.", oInfo.sLanguage)
                Return False
            End If

            ' When no row exists, msGetPWD returns the sentinel, so the typed old password is
            ' compared against that string.
            sPWDDB = msGetPWD(oInfo, lAccountID, lAccountType)
            If sPWDDB <> sPWDOld Then
                oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Das bisherige Kennwort wurde nicht korrekt eingegeben.", oInfo.sLanguage)
                Return False
            End If

            ' The language is stored under CMS/Param/Language, the key that
            ' gbCheckPasswordSecurity reads, before the CMS password rules are checked.
            If dorrador.Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & dorrador.Sys.Data.DataTools.gsStr2Sql("UsePasswordSecurity") & " AND CMSID=" & oInfo.sCMSID, 0) = True Then
                oInfo.oClientInfo.oSessionCache.gbSetValue("CMS", "Param", "Language", oInfo.sLanguage)
                'Check Password Security
                If Not gbCheckCMSPasswordSecurity(oInfo, sPWDNew, sMsg) Then
                    oInfo.oCMSInfos.Prop("Login_Errortext") = sMsg
                    Return False
                End If

            End If

            sEmail = dorrador.Sys.Data.DataMethods.gsGetDBValue(oInfo.oClientInfo, "EMail", "tdAddresses", "AddressID=" & lAccountID)

            ' The transaction starts only after the read-only checks, so early returns above need
            ' no rollback.
            oInfo.oClientInfo.oDataConn.gbBeginTrans(oInfo.oClientInfo)

            oDyn.Prop("Info") = oInfo
            oDyn.Prop("PWDNew") = sPWDNew
            oDyn.Prop("PWDOld") = sPWDOld
            oDyn.Prop("PWDDB") = sPWDDB
            oDyn.Prop("EMail") = sEmail
            If Not dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "ChangePWD", "", oDyn, sMsg) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sMsg, "")
                oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject CMSLogin.ChangePWD:" & sMsg)
                oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
                Exit Function
            End If
            sPWDNew = oDyn.sProp("PWDNew", "")
            ' Handlers report a rejection by filling Login_Errortext instead of failing the event.
            ' Any text present here rolls back and returns False.
            If oInfo.oCMSInfos.sProp("Login_Errortext", "") <> "" Then
                'Anscheinend genutzt um zu chekken
                oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
                Return False
            End If


            sPWDDB = gsEncrypt(sPWDNew, "")
            ' Only an existing password row is updated. For an account without a stored password,
            ' no row changes.
            Call glDBUpdate(oInfo.oClientInfo, "tdCMSUsersPassword", "Password=" & gsStr2Sql(sPWDDB), "CMSAccount=" & lAccountID & " AND " & "CMSAccountType= " & lAccountType)

            ' An after-event veto still rolls back the update, and its message is shown as the
            ' error text.
            If Not dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ChangePWD", "", oDyn, sMsg) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sMsg, "")
                oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject CMSLogin.ChangePWD:" & sMsg)
                oInfo.oCMSInfos.Prop("Login_Errortext") = sMsg
                oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
                Return False
            End If

            oInfo.oCMSInfos.Prop("Login_Errortext") = gsTranslateUserLanguage(oInfo.oClientInfo, "Das Kennwort wurde erfolgreich geändert.", oInfo.sLanguage)
            mbChangePWD = True

            oInfo.oClientInfo.oDataConn.gbCommitTrans(oInfo.oClientInfo)
        Catch ex As Exception
            ' Any exception, from the events or from the update, rolls back and returns False
            ' without setting an error text.
            oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        End Try
    End Function

    ''' <summary>
    ''' Sends the login notification: a table with entity description, number and names, saved
    ''' through gbSaveMail with the EMail_Support setting and the EMailLogin address. The subject
    ''' carries the number and names, for example "… (10045 : Name1 Name2)". The function returns
    ''' True whatever gbSaveMail reports.
    ''' </summary>
    Private Shared Function mbSendEMail(oInfo As ASPCMSInfo, sEMailLogin As String) As Boolean
        Dim lMailID As Integer
        Dim lLettersID As Integer
        Dim oMailClient As New dorrador.Sys.Email.EmailClient
        Dim sMailBody As String = String.Empty


        sMailBody = sMailBody & "<TABLE>"
        sMailBody = sMailBody & "<TR>"
        sMailBody = sMailBody & "<TD colspan=2>"
        sMailBody = sMailBody & gsTranslateUserLanguage(oInfo.oClientInfo, "Folgender Benutzer hat sich im CMS angemeldet", oInfo.sLanguage)
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "</TR>"
        sMailBody = sMailBody & "<TR>"
        sMailBody = sMailBody & "<TD>"
        sMailBody = sMailBody & gsTranslateUserLanguage(oInfo.oClientInfo, oInfo.oCMSInfos.sProp("Login_EntityDesc", ""), oInfo.sLanguage)
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "<TD>"
        sMailBody = sMailBody & oInfo.oCMSInfos.sProp("Login_EntityNumber", "") & vbCrLf()
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "</TR>"
        sMailBody = sMailBody & "<TR>"
        sMailBody = sMailBody & "<TD>"
        sMailBody = sMailBody & gsTranslateUserLanguage(oInfo.oClientInfo, "Name", oInfo.sLanguage)
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "<TD>"
        sMailBody = sMailBody & oInfo.oCMSInfos.sProp("Login_Name1", "") & " " & oInfo.oCMSInfos.sProp("Login_Name2", "") & vbCrLf()
        sMailBody = sMailBody & "</TD>"
        sMailBody = sMailBody & "</TR>"

        sMailBody = sMailBody & "</TABLE>"

        lLettersID = 0
        lMailID = 0
        dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oInfo.oClientInfo, lLettersID, lMailID, gsGetSetting(oInfo.oClientInfo, "EMail_Support", ""), sEMailLogin, String.Empty, String.Empty, gsTranslateUserLanguage(oInfo.oClientInfo, "Anmeldung an das CMS", oInfo.sLanguage) & " (" & oInfo.oCMSInfos.sProp("Login_EntityNumber", "") & " : " & oInfo.oCMSInfos.sProp("Login_Name1", "") & " " & oInfo.oCMSInfos.sProp("Login_Name2", "") & ")", sMailBody, 0, True)

        Return True

    End Function

    ''' <summary>
    ''' Login site type: the current one if it has a tdCMSLogin row, otherwise the SiteTypeID that
    ''' an unfiltered lookup of tdCMSLogin returns.
    ''' </summary>
    Private Function mlGetDefaultLoginSiteType(oInfo As ASPCMSInfo) As Integer
        Dim lSiteTypeLogin As Integer
        lSiteTypeLogin = glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLogin", "SiteTypeID=" & oInfo.lCurrentSiteTypeID)
        If lSiteTypeLogin = 0 Then
            lSiteTypeLogin = glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLogin", "")
        End If
        Return lSiteTypeLogin
    End Function


    ''' <summary>
    ''' Replays a login from the cookie, but only when PageCallID is at most 1. The cookie name
    ''' includes the current database. The decrypted value splits into account, password, e-mail and
    ''' site type. An empty account and e-mail mean logged off, and no cookie means SaveState "0".
    ''' Errors, such as a failed decrypt or fewer than four parts, are swallowed.
    ''' </summary>
    Public Sub gSetCookieLogin(oInfo As ASPCMSInfo)
        Try
            If oInfo.oCMSInfos.lProp("PageCallID", 0) > 1 Then
                'Prüfe nur beim Seitenaufruf
                Exit Sub
            End If


            Dim oCookie As HttpCookie
            oCookie = oInfo.oRequest.Cookies("wfPortal_" & oInfo.oClientInfo.oClientProperties.sCurrentDatabase)
            If Not oCookie Is Nothing Then
                Dim sString As String
                Dim sPWD As String
                Dim sEmail As String
                Dim sAccount As String
                Dim lSiteType As Integer

                sString = gsDecrypt(oCookie.Value, "")
                Dim sSplit() As String
                ' For example, "4711$myInfo$pw$myInfo$$myInfo$5" splits into account 4711,
                ' password pw, an empty e-mail and site type 5.
                sSplit = Split(sString, wfCookieSeperator)
                sAccount = sSplit(0)
                sPWD = sSplit(1)
                sEmail = sSplit(2)
                lSiteType = glCInt(sSplit(3))


                If sAccount <> "" Or sEmail <> "" Then
                    ' mbLogin reads SimpleLogin and the targets from the site type saved in the
                    ' cookie. Afterwards the site type is set to 0, not restored to its earlier
                    ' value.
                    oInfo.lCurrentSiteTypeID = lSiteType
                    If mbLogin(oInfo, sAccount, sPWD, sEmail) Then
                        ' mbLogin also returns True for a rejected login, so SaveState is "-1" in
                        ' that case too, while FormMode_3 shows LoginError.
                        oInfo.oCMSInfos.Prop("Login_SaveState") = "-1"
                    End If
                    oInfo.lCurrentSiteTypeID = 0
                Else
                    oInfo.oCMSInfos.Prop("FormMode_" & CStr(CInt(wfMySiteTypeClassID))) = wfEnumSiteClassModeID.wfSiteClassModeIDLoggedOff
                End If
            Else
                oInfo.oCMSInfos.Prop("Login_SaveState") = "0"
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Persistence is decided by the presence of chkLoginSaveState: a lookup that throws is taken
    ''' to mean the box was not posted.
    ''' </summary>
    Public Sub gSetCookieInfo(oInfo As ASPCMSInfo, sAccount As String, sPWD As String, sEMail As String)
        Dim bSetCookie As Boolean

        Try
            Dim oParam As ASPCMSParameter
            oParam = oInfo.colFormParameter("chkLoginSaveState")
            bSetCookie = True
        Catch ex As Exception
            bSetCookie = False

        End Try
        gSetCookieInfo(oInfo, sAccount, sPWD, sEMail, bSetCookie)
    End Sub

    ''' <summary>
    ''' Writes or clears the login cookie wfPortal_&lt;database&gt; and the companion
    ''' wfPortal_DB_&lt;app&gt;, which holds the database name. An empty password always clears
    ''' both; this is how logoff wipes a stored login. Login_SaveState mirrors the choice as "-1" or
    ''' "0". Exceptions are swallowed, so cookie problems never break the login itself.
    ''' </summary>
    Public Sub gSetCookieInfo(oInfo As ASPCMSInfo, sAccount As String, sPWD As String, sEMail As String, bSetCookie As Boolean)
        Try
            Dim oCookie As HttpCookie
            Dim oCookieDB As HttpCookie

            oCookie = oInfo.oResponse.Cookies("wfPortal_" & oInfo.oClientInfo.oClientProperties.sCurrentDatabase)

            If oCookie Is Nothing Then
                oCookie = New HttpCookie("wfPortal_" & oInfo.oClientInfo.oClientProperties.sCurrentDatabase)
                oInfo.oResponse.Cookies.Add(oCookie)
            End If

            oCookieDB = oInfo.oResponse.Cookies("wfPortal_DB_" & oInfo.oClientInfo.sAppName)

            If oCookieDB Is Nothing Then
                oCookieDB = New HttpCookie("wfPortal_DB_" & oInfo.oClientInfo.sAppName)
                oInfo.oResponse.Cookies.Add(oCookie)
            End If

            If sPWD = "" Then
                bSetCookie = False
            End If
            If bSetCookie Then
                Dim sString As String
                ' The site type is stored with the credentials so that gSetCookieLogin can replay
                ' the login under the same configuration.
                sString = sAccount & wfCookieSeperator & sPWD & wfCookieSeperator & sEMail & wfCookieSeperator & oInfo.lCurrentSiteTypeID
                sString = gsEncrypt(sString, "")
                oCookie.Value = sString
                oCookie.HttpOnly = True
                ' "m" in DateAdd means months, so the cookies expire two months from today, for
                ' example a value set on the 10th of one month lasts until the 10th two months
                ' later.
                oCookie.Expires = DateAdd("m", 2, Date.Today)
                oInfo.oCMSInfos.Prop("Login_SaveState") = "-1"

                oCookieDB.Value = oInfo.oClientInfo.oClientProperties.sCurrentDatabase
                oCookieDB.HttpOnly = True
                oCookieDB.Expires = DateAdd("m", 2, Date.Today)
            Else
                ' Emptied values replace the cookie content in the response; the expiry is left
                ' unchanged.
                oCookie.Value = ""
                oCookieDB.Value = ""
                oInfo.oCMSInfos.Prop("Login_SaveState") = "0"
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Checks a new password against the CMS general properties: first the minimum length
    ''' CMSSecurity_PasswordLength (0 disables it), then the required character classes. Digits 0-9
    ''' and letters a-z and A-Z are recognised, and anything else, such as '!' or a space, counts as
    ''' special. Messages use oInfo.sLanguage.
    ''' </summary>
    Public Shared Function gbCheckCMSPasswordSecurity(oInfo As ASPCMSInfo, sPassword As String, ByRef sMsg As String) As Boolean
        Dim lLength As Integer
        Dim bUseNumbers As Boolean
        Dim bUseAlpha As Boolean
        Dim bUseSpecialChars As Boolean
        Dim sChar As String
        Dim lPos As Integer
        Dim bNumberOK As Boolean
        Dim bAlphaOK As Boolean
        Dim bSpecialOK As Boolean

        lLength = glGetGeneralProperty(oInfo.oClientInfo, "CMSSecurity_PasswordLength")
        If lLength Then
            If Len(sPassword) < lLength Then
                sMsg = gsTranslateUserLanguage(oInfo.oClientInfo, "Das Kennwort muss mindestens $1 Zeichen lang sein", oInfo.sLanguage)
                ' The configured length is inserted for $1 in the translated message, for example
                ' 8 in "at least 8 characters".
                sMsg = Replace(sMsg, "$1", lLength)
                Return False
            End If
        End If


        lLength = Len(sPassword)
        bUseNumbers = gbGetGeneralProperty(oInfo.oClientInfo, "CMSSecurity_UseNumbers")
        bUseAlpha = gbGetGeneralProperty(oInfo.oClientInfo, "CMSSecurity_UseAlpha")
        bUseSpecialChars = gbGetGeneralProperty(oInfo.oClientInfo, "CMSSecurity_UseSpecialChars")

        ' When no class is required, the characters are not examined at all; the length check
        ' alone decides.
        If Not bUseNumbers And Not bUseAlpha And Not bUseSpecialChars Then
            Return True
        End If

        ' Every character is classified once, so a single occurrence of a class is enough. For
        ' example, "abcdefg1" sets digit and letter but not special.
        For lPos = 1 To lLength

            sChar = Mid(sPassword, lPos, 1)
            If sChar >= "0" And sChar <= "9" Then
                bNumberOK = True
            ElseIf sChar >= "a" And sChar <= "z" Then
                bAlphaOK = True
            ElseIf sChar >= "A" And sChar <= "Z" Then
                bAlphaOK = True
            Else
                bSpecialOK = True
            End If

        Next

        ' Only the first missing class is reported, in the order digit, letter, special. With all
        ' three required, "abcdefgh" reports only the missing digit.
        If bUseNumbers And Not bNumberOK Then
            sMsg = gsTranslateUserLanguage(oInfo.oClientInfo, "Das Kennwort muss mindestens eine Zahl enthalten", oInfo.sLanguage)

            Return False
        ElseIf bUseAlpha And Not bAlphaOK Then
            sMsg = gsTranslateUserLanguage(oInfo.oClientInfo, "Das Kennwort muss mindestens einen Buchstaben enthalten", oInfo.sLanguage)
            Return False
        ElseIf bUseSpecialChars And Not bSpecialOK Then
            sMsg = gsTranslateUserLanguage(oInfo.oClientInfo, "Das Kennwort muss mindestens ein Sonderzeichen enthalten", oInfo.sLanguage)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Same rules for callers that have only a ClientInfo, such as gbSetPWD. The message language
    ''' comes from the session key CMS/Param/Language that mbChangePWD sets, else the client's
    ''' current language, and the text is translated with gsTranslate.
    ''' </summary>
    Public Shared Function gbCheckPasswordSecurity(oClientInfo As dorrador.Sys.Data.ClientInfo, sPassword As String, ByRef sMsg As String) As Boolean
        Dim lLength As Integer
        Dim bUseNumbers As Boolean
        Dim bUseAlpha As Boolean
        Dim bUseSpecialChars As Boolean
        Dim sChar As String
        Dim lPos As Integer
        Dim bNumberOK As Boolean
        Dim bAlphaOK As Boolean
        Dim bSpecialOK As Boolean
        Dim sLanguage As String

        sLanguage = oClientInfo.oSessionCache.gsGetValue("CMS", "Param", "Language", oClientInfo.oClientProperties.sCurrentLanguage)


        lLength = glGetGeneralProperty(oClientInfo, "CMSSecurity_PasswordLength")
        If lLength Then
            If Len(sPassword) < lLength Then
                sMsg = gsTranslate(oClientInfo, "Das Kennwort muss mindestens $1 Zeichen lang sein", sLanguage)
                sMsg = Replace(sMsg, "$1", lLength)
                Return False
            End If
        End If


        lLength = Len(sPassword)
        bUseNumbers = gbGetGeneralProperty(oClientInfo, "CMSSecurity_UseNumbers")
        bUseAlpha = gbGetGeneralProperty(oClientInfo, "CMSSecurity_UseAlpha")
        bUseSpecialChars = gbGetGeneralProperty(oClientInfo, "CMSSecurity_UseSpecialChars")

        If Not bUseNumbers And Not bUseAlpha And Not bUseSpecialChars Then
            Return True
        End If

        For lPos = 1 To lLength

            sChar = Mid(sPassword, lPos, 1)
            If sChar >= "0" And sChar <= "9" Then
                bNumberOK = True
            ElseIf sChar >= "a" And sChar <= "z" Then
                bAlphaOK = True
            ElseIf sChar >= "A" And sChar <= "Z" Then
                bAlphaOK = True
            Else
                bSpecialOK = True
            End If

        Next

        If bUseNumbers And Not bNumberOK Then
            sMsg = gsTranslate(oClientInfo, "Das Kennwort muss mindestens eine Zahl enthalten", sLanguage)

            Return False
        ElseIf bUseAlpha And Not bAlphaOK Then
            sMsg = gsTranslate(oClientInfo, "Das Kennwort muss mindestens einen Buchstaben enthalten", sLanguage)
            Return False
        ElseIf bUseSpecialChars And Not bSpecialOK Then
            sMsg = gsTranslate(oClientInfo, "Das Kennwort muss mindestens ein Sonderzeichen enthalten", sLanguage)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Overload with catalog 0, which makes the call use the DefaultUserCatalog property.
    ''' </summary>
    Public Shared Function gbSetPortalAddressEntry(oClientInfo As dorrador.Sys.Data.ClientInfo, lAddressID As Integer, sPassword As String, bSendPassword As Boolean) As Boolean
        Return gbSetPortalAddressEntry(oClientInfo, lAddressID, sPassword, bSendPassword, 0)
    End Function
    ''' <summary>
    ''' Enables an address as a portal account. It sets CMSEntry=-1 on exactly one address row,
    ''' inserts the tdCMSUsers row (type 1000) and the catalog membership only when they are
    ''' missing, stores the given password or makes sure one exists, and optionally mails it. It
    ''' returns False at the first failing step without undoing the earlier ones.
    ''' </summary>
    Public Shared Function gbSetPortalAddressEntry(oClientInfo As dorrador.Sys.Data.ClientInfo, lAddressID As Integer, sPassword As String, bSendPassword As Boolean, lUserCatalog As Integer) As Boolean

        If lUserCatalog = 0 Then
            lUserCatalog = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & dorrador.Sys.Data.DataTools.gsStr2Sql("DefaultUserCatalog"), 0)
        End If

        ' Without a catalog, neither passed nor configured, nothing is changed.
        If lUserCatalog = 0 Then
            Return False
        End If

        ' The update count must be exactly 1; any other count, for example for an unknown address
        ' id, returns False.
        If dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "CMSEntry=-1", "AddressID=" & lAddressID) <> 1 Then
            Return False
        End If

        Dim sSQl As String = String.Empty
        ' The existence checks make repeated calls for the same address insert no duplicate rows.
        If Not dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "*", "tdCMSUsers", "CMSAccount=" & gsCStr(lAddressID) & " AND CMSAccountType=1000") Then
            sSQl = "INSERT tdCMSUsers(CMSAccount,CMSAccountType) VALUES($01,$02)"
            sSQl = Replace(sSQl, "$01", lAddressID)
            sSQl = Replace(sSQl, "$02", 1000)
            If dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQl) <> 1 Then
                Return False
            End If
        End If
        If Not dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "*", "tdCMSUserCatalogMembers", "CatalogID=" & gsCStr(lUserCatalog) & " AND AccountID=" & gsCStr(lAddressID) & " AND AccountType=1000") Then
            sSQl = "INSERT tdCMSUserCatalogMembers(CatalogID,AccountID,AccountType) VALUES($01,$02,$03)"
            sSQl = Replace(sSQl, "$01", lUserCatalog)
            sSQl = Replace(sSQl, "$02", lAddressID)
            sSQl = Replace(sSQl, "$03", 1000)
            If dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQl) <> 1 Then
                Return False
            End If
        End If


        Dim oLogin As Login
        oLogin = New Login
        ' An empty password keeps any stored password and generates one only when none exists. The
        ' plaintext returned by gsGetDBPWD is not used further.
        If sPassword.Length > 0 Then
            oLogin.gbSetPWD(oClientInfo, 1000, lAddressID, sPassword)
        Else
            Dim oInfo As New ASPCMSInfo
            oInfo.oClientInfo = oClientInfo
            sPassword = Login.gsGetDBPWD(oInfo, lAddressID, 1000)
        End If
        ' Mailing goes through the ClientInfo overload, which builds its own ASPCMSInfo, so this
        ' also works outside a page request.
        If bSendPassword Then
            If Not oLogin.gbSendPWD(oClientInfo, 1000, lAddressID) Then
                Return False
            End If
        End If
        Return True


    End Function
    Public Shared Function gbSetPortalContactEntry(oClientInfo As dorrador.Sys.Data.ClientInfo, lContactID As Integer, sPassword As String, bSendPassword As Boolean) As Boolean
        Return gbSetPortalContactEntry(oClientInfo, lContactID, sPassword, bSendPassword, 0)
    End Function
    ''' <summary>
    ''' Contact version of gbSetPortalAddressEntry: the same steps on tdContacts, tdCMSUsers and
    ''' catalog membership with account type 1050, keyed by the contact id.
    ''' </summary>
    Public Shared Function gbSetPortalContactEntry(oClientInfo As dorrador.Sys.Data.ClientInfo, lContactID As Integer, sPassword As String, bSendPassword As Boolean, lUserCatalog As Integer) As Boolean

        If lUserCatalog = 0 Then
            lUserCatalog = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & dorrador.Sys.Data.DataTools.gsStr2Sql("DefaultUserCatalog"), 0)
        End If

        If lUserCatalog = 0 Then
            Return False
        End If

        ' A count other than exactly one updated contact row returns False.
        If dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdContacts", "CMSEntry=-1", "ContactID=" & lContactID) <> 1 Then
            Return False
        End If

        Dim sSQl As String = String.Empty

        If Not dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "*", "tdCMSUsers", "CMSAccount=" & gsCStr(lContactID) & " AND CMSAccountType=1050") Then
            sSQl = "INSERT tdCMSUsers(CMSAccount,CMSAccountType) VALUES($01,$02)"
            sSQl = Replace(sSQl, "$01", lContactID)
            sSQl = Replace(sSQl, "$02", 1050)
            If dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQl) <> 1 Then
                Return False
            End If
        End If
        If Not dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "*", "tdCMSUserCatalogMembers", "CatalogID=" & gsCStr(lUserCatalog) & " AND AccountID=" & gsCStr(lContactID) & " AND AccountType=1050") Then
            sSQl = "INSERT tdCMSUserCatalogMembers(CatalogID,AccountID,AccountType) VALUES($01,$02,$03)"
            sSQl = Replace(sSQl, "$01", lUserCatalog)
            sSQl = Replace(sSQl, "$02", lContactID)
            sSQl = Replace(sSQl, "$03", 1050)
            If dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQl) <> 1 Then
                Return False
            End If
        End If

        Dim oLogin As Login
        oLogin = New Login
        ' As for addresses, an empty password only ensures that a contact password row exists
        ' before the optional mail.
        If sPassword.Length > 0 Then
            oLogin.gbSetPWD(oClientInfo, 1050, lContactID, sPassword)
        Else
            Dim oInfo As New ASPCMSInfo
            oInfo.oClientInfo = oClientInfo
            sPassword = Login.gsGetDBPWD(oInfo, lContactID, 1050)
        End If
        If bSendPassword Then
            If Not oLogin.gbSendPWD(oClientInfo, 1050, lContactID) Then
                Return False
            End If
        End If
        Return True
    End Function

End Class
