Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

''' <summary>
''' Registers a prospect from a CMS portal form, keeping its state in oInfo.oCMSInfos under
''' "CreateProspect_" keys. gbRunAction copies configured fields into status values and, on the save
''' or use-double button, runs mbCreateProspect; its after phase clears the state through
''' mbResetCache. mbCreateProspect validates the post against the site type's configuration, checks
''' for duplicates, then writes address, prospect, customer, contact and login rows between a before
''' and an after event. gbInitSiteType reloads or clears the state when the address status changes,
''' and "FormMode_" plus the class id tells the page whether the form is fresh, saved or awaiting a
''' duplicate decision.
''' </summary>
Public Class CreateProspects
    Implements dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin
    Implements dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddinInit

    ''' <summary>
    ''' Suffix shared by the keys this add-in exchanges with the page: the posted layout parameter
    ''' is "FormSiteTypeClass4" and the mode property is "FormMode_4". Changing it renames both at
    ''' once, so the page must use the same number.
    ''' </summary>
    Const wfMySiteTypeClassID As Short = 4

    ''' <summary>
    ''' Matches the numeric AttributeType stored in tdAttributes. mbUpdateAttributeFields casts that
    ''' number to this enum and acts only on wfAttributeTypesTextLong and
    ''' wfAttributeTypesTextLongEdit, whose values it writes a second time through gbUpdateMemo;
    ''' every other type is written by the plain UPDATE only.
    ''' </summary>
    Public Enum wfEnumAttributeTypes
        wfAttributeTypesText = 0
        wfAttributeTypesDescimal = 1
        wfAttributeTypesNumber = 2
        wfAttributeTypesDate = 3
        wfAttributeTypesBoolean = 4
        wfAttributeTypesList = 5
        wfAttributeTypesWebAddress = 6
        wfAttributeTypesTextLong = 7
        wfAttributeTypesTextLongEdit = 8
    End Enum
    ''' <summary>
    ''' Values stored in the "FormMode_" property. mbResetCache sets NotCreated and a completed save
    ''' sets Created. A duplicate hit sets wfSiteClassModeDouble, as does a failed validation while
    ''' an "AddressDouble" id is pending, so the page keeps offering the existing address.
    ''' </summary>
    Private Enum wfEnumSiteClassModeID
        wfSiteClassModeIDNotCreated = 0
        wfSiteClassModeIDCreated = 1
        wfSiteClassModeDouble = 2
    End Enum

#Region "Job Controlling"
    ''' <summary>
    ''' Runs twice per request: with bAfter False before the page action and with bAfter True
    ''' afterwards. The result goes back to the CMS. The On Error handler turns any unhandled error
    ''' in this method into False; errors inside mbCreateProspect are handled there.
    ''' </summary>
    Public Function gbRunAction(ByVal oCMSInfo As Object, ByVal bAfter As Boolean) As Boolean Implements dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin.gbRunAction
        On Error GoTo L0

        Dim oCF As Sys.Tools.FastString
        Dim oInfo As ASPCMSInfo

        ' If the caller passes something other than ASPCMSInfo, the cast fails, control jumps to
        ' L0 and the method returns False.
        oInfo = CType(oCMSInfo, ASPCMSInfo)
        oCF = New Sys.Tools.FastString

        ' Status fields are processed on every before-call, even when no button was posted, so the
        ' configured status values follow the form on plain page loads too.
        If bAfter = False Then
            ' *** Read Status field values ***
            Call mbProcessStatusFields(oInfo)

            ' *** Save Prospect Form ***
            If oInfo.colFormParameter.bItemExists("cmdSaveProspect") = True Then
                ' Both buttons run the same routine. mbCreateProspect detects cmdUseDouble itself
                ' and then loads the existing duplicate address instead of stopping at the
                ' duplicate prompt.
                Return Me.mbCreateProspect(oInfo)

            ElseIf oInfo.colFormParameter.bItemExists("cmdUseDouble") = True Then
                Return Me.mbCreateProspect(oInfo)
            End If

            ' No save button was posted, so there is nothing to do; reporting success lets the
            ' page render normally.
            Return True
        Else
            ' After the page action, all "CreateProspect_" values, attribute values and checkbox
            ' flags are removed and the mode returns to NotCreated.
            Return Me.mbResetCache(oInfo)
        End If

' Target of On Error GoTo; reaching it through an error is the only way this method returns False
' by itself.
L0:
        Return False

    End Function

#Region "Create Prospects Format"
    ''' <summary>
    ''' Returns True when the request is handled. That includes every validation, duplicate or
    ''' cancel outcome, where the message is left in "CreateProspect_ErrorText" and nothing is
    ''' saved. Returns False when the before event fails, the notification mail cannot be queued, or
    ''' an exception is caught. Order matters: every check runs before the first database write. The
    ''' writes then go address, prospect, customer, status values, contact, campaign, newsletters,
    ''' mail, task, lead and portal login, followed by the after event.
    ''' </summary>
    Private Function mbCreateProspect(ByRef oInfo As ASPCMSInfo) As Boolean
        Dim lSiteTypeID As Integer
        Dim lReactionStatusID As Integer
        Dim sConfigs() As String
        Dim sConfigValues() As String
        Dim sConfigMustFields() As String
        Dim sConfigSizes() As String = Nothing
        Dim sConfigErrors() As String = Nothing
        Dim sConfigFormats() As String = Nothing
        Dim sConfig As String = ""
        Dim sConfigFields As String = ""
        Dim sConfigNames As String = ""
        Dim sMandatoryFields As String = ""
        Dim sMainFields As String = ""
        Dim sFieldSizes As String = String.Empty
        Dim sValidInputFields As String = String.Empty
        Dim sFieldErrors As String = String.Empty
        Dim sFieldFormats As String = String.Empty
        Dim iFields As Integer

        Dim sCreateProspect_Name1 As String = ""
        Dim sCreateProspect_Name2 As String = ""
        Dim sCreateProspect_Phone As String = ""
        Dim sCreateProspect_EMail As String = ""
        Dim sCreateProspect_Street As String = ""
        Dim sCreateProspect_Street2 As String = String.Empty
        Dim sCreateProspect_PostalCode As String = ""
        Dim sCreateProspect_City As String = ""
        Dim sCreateProspect_HomePage As String = ""
        Dim sCreateProspect_FirstName As String = ""
        Dim sCreateProspect_LastName As String = ""
        Dim sCreateProspect_Memo As String = ""
        Dim bCreateProspect_Newsletter As Boolean
        Dim bCreateProspect_NoNewsletter As Boolean
        Dim lCreateProspect_InputUserCatalog As Integer
        Dim sCreateProspect_Country As String = ""
        Dim sCreateProspect_FaxNr As String = ""
        Dim sCreateProspect_EUVATNumber As String = String.Empty
        Dim sCreateProspect_AddrTitle As String = String.Empty
        Dim sCreateProspect_AddrIndustrySector As String = String.Empty
        Dim lCreateProspect_UserNewsletterFormat As Integer = 0
        Dim sCreateProspect_UserPointed As String = String.Empty
        Dim sCreateProspect_MarketingAttribute As String = ""
        Dim sCreateProspect_Password As String = String.Empty
        Dim sCreateProspect_ProspectSalutation As String = ""
        Dim sContactSalutation As String = ""
        Dim sPosition As String = ""
        Dim sDepartment As String = ""
        Dim sContactGroup As String = ""
        Dim sContactEMail As String = ""
        Dim sContactPhoneNr As String = ""
        Dim sContactFaxNr As String = ""
        Dim sPositionText As String = ""
        Dim sMobile As String = ""
        Dim sFormOfAddress As String = ""
        Dim sCreateProspect_ContactName As String = ""
        Dim lCreateProspect_ContactType As Integer
        Dim lCreateProspect_ContactTopic As Integer
        Dim sCreateProspect_ContactDesc As String = ""
        Dim lCreateProspect_ContactResult As Integer
        Dim sCreateProspect_ContactText As String = ""
        Dim sCreateProspect_ContactMemo As String = ""
        Dim sCreateProspect_ErrorText As String = ""
        Dim sCreateProspect_ProspectGroup As String = ""
        Dim lCreateProspect_Representative As Integer
        Dim sCreateProspect_AccountNumber As String = ""
        Dim sCreateProspect_CustomerGroup As String = String.Empty
        Dim lCreateProspect_AddressID As Integer = 0
        Dim lCreateProspect_UserHostingID As Integer

        Dim bCreateSalesContact As Boolean
        Dim lAddressStatusID As Integer
        ' Stays 0 unless the configuration names a status that may already hold an address id; a
        ' nonzero id switches the save from insert to update.
        Dim lInitAddressStatusID As Integer = 0
        Dim lProspectStatusID As Integer
        Dim lCustomerStatusID As Integer
        Dim sAllErrors As String = ""
        Dim sActionText As String = ""
        Dim sContactText As String = ""
        Dim sContactDesc As String = ""
        Dim sTaskUser As String = ""
        Dim sTaskText As String = ""
        Dim bActionInfo As Boolean
        Dim bActionCallback As Boolean
        Dim bActionGetDate As Boolean
        Dim lTargetSiteID As Integer
        Dim lTargetSiteGroupID As Integer
        Dim lCampaignID As Integer
        Dim lLoginMode As Integer
        Dim bSendInvitationPDW As Boolean
        ' Configuration flag CreateProspect. When False, no tdProspects row is written and
        ' lProspectID keeps whatever an existing address already had.
        Dim oCreateProspects As Boolean = False
        Dim lMailSequenceID As Integer
        Dim sLeadDescription As String = ""
        Dim lLeadSource As Integer
        Dim lLeadID As Integer
        Dim sLeadNumber As String = ""
        ' True when the user confirmed "use double". It makes the duplicate branch load the found
        ' address instead of asking again, and it is handed to both events as "UseDouble".
        Dim bProcessingError As Boolean = False
        Dim sConfirmationMail As String
        Dim sMailSubject As String
        Dim lUserCatalogID As Integer
        Dim bSetCookie As Boolean

        ' Closed in the Finally block, so every return path, including the early validation
        ' returns, releases it.
        Dim oSiteConfig As Sys.Data.Recordset = Nothing
        Dim sFieldParameter As ASPCMSParameter = Nothing
        Dim sParameterValue As String
        Dim oDynValue As Sys.Tools.DynamicObjectProperty
        Dim dynActions As New Sys.Tools.DynamicObject
        Dim oDynHosting As New Sys.Tools.DynamicObject
        Dim oDynCompare1 As Sys.Tools.DynamicObject
        Dim oEventCollection As Sys.Tools.Collection
        Dim sSQL As String = String.Empty
        Dim oPropertyRS As Sys.Data.Recordset
        Dim oRS As Sys.Data.Recordset
        Dim oLogin As New CMSAddInLogin.Login
        Dim oEMail As Sys.Email.EmailClient
        Dim oXml As New Sys.Xml.XmlDocument
        Dim sText As String
        Dim sReferenceText As String = ""
        Dim sMailText As String
        Dim sMemoText As String
        Dim sBody As String
        Dim sSubject As String
        Dim sAddressNumber As String = String.Empty
        Dim sProspectNumber As String = String.Empty
        Dim sCustomerNumber As String = ""
        ' These stay 0 unless the update path or the duplicate path finds existing rows; a nonzero
        ' value makes the later steps skip creating that record.
        Dim lProspectID As Integer = 0
        Dim lCustomerID As Integer = 0
        Dim lContactID As Integer = 0
        Dim lSalesContactID As Integer
        Dim sMarketingGroup As String
        Dim lDataBaseID As Integer
        Dim lMailID As Integer
        Dim sLoginAccount As String
        Dim sPassword As String
        Dim sUserTitle As String = ""
        Dim sProfession As String = ""

        Try
            oEMail = New Sys.Email.EmailClient

            ' *** Get SiteTypeID ***
            Try
                ' The form posts the layout id under this name. Item throws when the parameter is
                ' missing; the throw is swallowed, so sFieldParameter stays Nothing and the id
                ' stays 0.
                sFieldParameter = CType(oInfo.colFormParameter.Item("FormSiteTypeClass" & wfMySiteTypeClassID), ASPCMSParameter)
            Catch ex As Exception

            End Try
            If Not sFieldParameter Is Nothing Then
                ' Despite its name, lReactionStatusID holds the posted LayoutID and is used only
                ' to look up the site type.
                lReactionStatusID = glCInt(sFieldParameter.sFirstValue)
            End If
            ' Cleared so that the later per-parameter Try blocks never see this parameter when
            ' their own lookup fails.
            sFieldParameter = Nothing

            ' *** Get Site Configuration ***
            lSiteTypeID = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & lReactionStatusID, 0, wfEnumDataSources.wfDataSourceData)

            ' The site type comes from tdCMSLayouts for the posted layout, or 0 when the layout is
            ' unknown. Its row in tdCMSSiteTypeCreateProspects drives the rest of the save. With
            ' no row, EOF leaves every configuration variable at its default.
            oSiteConfig = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeCreateProspects", "SiteTypeID=" & lSiteTypeID, "", "", wfEnumDataSources.wfDataSourceData)


            ' *** Get Infobox Values ***

            Try
                ' A browser posts a checkbox only when it is ticked, normally with the value "on".
                ' A missing parameter throws, and the Catch maps that to an empty value, meaning
                ' unticked.
                sFieldParameter = CType(oInfo.colFormParameter.Item("chkActionInfo"), ASPCMSParameter)
                sParameterValue = sFieldParameter.sFirstValue
            Catch ex As Exception
                sParameterValue = ""
            End Try

            ' Info Callback
            bActionInfo = sParameterValue = "on"

            ' *** Chk Callback ***
            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("chkActionCallback"), ASPCMSParameter)
                sParameterValue = sFieldParameter.sFirstValue
            Catch ex As Exception
                sParameterValue = ""
            End Try

            ' Same pattern as the info checkbox: only "on" counts as ticked.
            bActionCallback = sParameterValue = "on"

            ' *** Chk GetDate ***

            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("chkActionGetDate"), ASPCMSParameter)
                sParameterValue = sFieldParameter.sFirstValue
            Catch ex As Exception
                sParameterValue = ""
            End Try

            ' The three flags are copied into CMS info later, and they decide which configured
            ' texts form the follow-up task.
            bActionGetDate = sParameterValue = "on"

            ' *** Double Use Check ***
            If oInfo.colFormParameter.bItemExists("cmdUseDouble") Then
                ' cmdUseDouble is the answer to an earlier duplicate prompt; the flag is read only
                ' in the duplicate branch and in the event parameters.
                bProcessingError = True
            End If

            ' Everything below reads columns of the configuration row. When the site type has no
            ' row, the field lists, mandatory list and all ids keep their empty or zero defaults.
            If Not oSiteConfig.EOF Then

                ' *** Read all paramters ***
                sConfigFields = oSiteConfig.Item("FieldInfo").sValue

                ' FieldNames and MandetoryFields are semicolon lists aligned by position with
                ' FieldInfo; FieldInfo may instead hold an XML document, which is handled below.
                sConfigNames = oSiteConfig.Item("FieldNames").sValue
                sMandatoryFields = oSiteConfig.Item("MandetoryFields").sValue
                ' ErrText is the heading placed in front of the collected field errors.
                sCreateProspect_ErrorText = oSiteConfig.Item("ErrText").sValue

                ' The three texts belong to the three checkboxes; each is added to the task
                ' description when its box is ticked.
                sActionText = oSiteConfig.Item("ActionInfo").sValue
                sContactText = oSiteConfig.Item("ActionCallback").sValue
                sContactDesc = oSiteConfig.Item("ActionGetDate").sValue

                ' Default user for the follow-up task; a posted cboTaskUser can replace it.
                sTaskUser = oSiteConfig.Item("TaskUser").sValue

                ' Status ids that receive the address, prospect and customer ids after saving. A
                ' customer status of 0 also turns off customer creation.
                lAddressStatusID = oSiteConfig.Item("AddressStatusID").lValue
                lProspectStatusID = oSiteConfig.Item("ProspectStatusID").lValue
                lCustomerStatusID = oSiteConfig.Item("CustomerStatusID").lValue


                ' Where the user is sent after a successful save or an event cancel. Both ids are
                ' applied when either one is nonzero.
                lTargetSiteID = oSiteConfig.Fields("TargetSiteID").lValue
                lTargetSiteGroupID = oSiteConfig.Fields("TargetSiteGroupID").lValue

                ' Enables creating a tdSalesContacts entry with the contact type, topic and result
                ' read below.
                bCreateSalesContact = oSiteConfig.Fields("CreateSalesContact").bValue

                sCreateProspect_ContactDesc = oSiteConfig.Fields("ContactDesc").sValue
                lCreateProspect_ContactType = oSiteConfig.Fields("ContactType").lValue
                lCreateProspect_ContactTopic = oSiteConfig.Fields("ContactTopic").lValue
                lCreateProspect_ContactResult = oSiteConfig.Fields("ContactResult").lValue

                sCreateProspect_ProspectGroup = oSiteConfig.Fields("ProspectGroup").sValue
                lCreateProspect_Representative = oSiteConfig.Fields("Representative").lValue
                ' The CRMEventID column serves as the campaign id for tdCRMEventParticipants and
                ' as CRMEvent on the sales contact.
                lCampaignID = oSiteConfig.Fields("CRMEventID").lValue

                lLoginMode = oSiteConfig.Fields("LoginMode").lValue
                ' CreatorName is stored in the AccountNumber variable. When filled, it becomes the
                ' task creator and the sales contact user; otherwise the current user is used.
                sCreateProspect_AccountNumber = oSiteConfig.Fields("CreatorName").sValue
                ' When set, a password mail is sent after a portal login has been set up.
                bSendInvitationPDW = oSiteConfig.Fields("AutoPDWMail").bValue

                oCreateProspects = oSiteConfig.Fields("CreateProspect").bValue

                sCreateProspect_CustomerGroup = oSiteConfig.Fields("AddressGroup").sValue

                ' A status that may carry an already known address id into this form; the check
                ' right after this block uses it.
                lInitAddressStatusID = oSiteConfig.Fields("InitAddressStatusID").lValue
                lMailSequenceID = oSiteConfig.Fields("MailSequenceID").lValue

                ' A lead is written only when both the description and a nonzero source are
                ' configured.
                sLeadDescription = oSiteConfig.Fields("LeadDesc").sValue
                lLeadSource = oSiteConfig.Fields("LeadSource").lValue
                sCreateProspect_MarketingAttribute = oSiteConfig.Fields("MarketingAttribute").sValue


            End If

            ' A nonzero status value means an address was chosen earlier, for example by a
            ' previous save. The save then updates that address and skips the duplicate check.
            If lInitAddressStatusID > 0 Then lCreateProspect_AddressID = ASPCMSFunctions.glStatusGetValue(oInfo, lInitAddressStatusID)

            ' *** Assign Configuration to Arrays ***

            If Not sConfigFields = "" Then
                ' When FieldInfo holds XML, its Fields, FieldNames and MandetoryFields nodes
                ' replace the column values. A missing node makes .text throw, and the method ends
                ' in the outer Catch with False.
                oXml.loadXML(sConfigFields)
                sMainFields = oXml.selectSingleNode("//*/Fields").text
                sConfigNames = oXml.selectSingleNode("//*/FieldNames").text
                sMandatoryFields = oXml.selectSingleNode("//*/MandetoryFields").text
                If Not sConfigNames = "" Then
                    ' The parsed lists go to SaveFieldInfo together with the still-empty size,
                    ' error and format strings, and only when field names were found.
                    Call FunctionsCreateProspects.SaveFieldInfo(oInfo.oClientInfo, lSiteTypeID, sMainFields, sMandatoryFields, sConfigNames, sFieldSizes, sValidInputFields, sFieldErrors, sFieldFormats)
                End If
            End If

            ' sFieldInfo receives all the lists for this site type; the arrays split right after
            ' it come from the variables as they stand once this call returns.
            Call FunctionsCreateProspects.sFieldInfo(oInfo.oClientInfo, lSiteTypeID, sConfigNames, sMandatoryFields, sConfigFields, sFieldSizes, sValidInputFields, sFieldErrors, sFieldFormats, True)

            ' All six lists are index-aligned: position i in each describes the same field. With
            ' FieldNames "txtCity;txtEMail" and MandetoryFields "-1;0", only txtCity is mandatory.
            ' Splitting an empty string yields one empty element, so without configuration the
            ' loop runs once with an empty name that matches nothing.
            sConfigs = Split(sConfigNames, ";")
            sConfigValues = Split(sConfigFields, ";")
            sConfigMustFields = Split(sMandatoryFields, ";")
            sConfigSizes = Split(sFieldSizes, ";")
            sConfigErrors = Split(sFieldErrors, ";")
            sConfigFormats = Split(sFieldFormats, ";")

            ' *** Check all fields according the Parameter ***

            For iFields = 0 To sConfigs.Length - 1

                ' *** Get the Values from Form ***
                sFieldParameter = Nothing

                ' For ordinary fields the configured name is the form parameter name itself, e.g.
                ' "txtCity".
                sConfig = sConfigs(iFields)


                ' Attribute fields named "Attr_X" are not posted under their own name. They arrive
                ' as "txtAttr_X", "cboAttr_X" or "chkAttr_X", depending on the control the page
                ' renders.
                If Not Left(sConfig, 5) = "Attr_" Then
                    Try
                        sFieldParameter = CType(oInfo.colFormParameter.Item(sConfig), ASPCMSParameter)
                        sParameterValue = sFieldParameter.sFirstValue
                    Catch ex As Exception
                        sParameterValue = ""
                    End Try
                Else
                    ' Starts empty so that a missing attribute control counts as not filled.
                    sParameterValue = ""

                    Try
                        ' The three lookups run in order and each successful one overwrites the
                        ' value. When several controls exist, the checkbox wins over the combo
                        ' box, which wins over the text box.
                        sFieldParameter = CType(oInfo.colFormParameter.Item("txt" & sConfig), ASPCMSParameter)
                        sParameterValue = sFieldParameter.sFirstValue
                    Catch ex As Exception
                    End Try

                    Try
                        sFieldParameter = CType(oInfo.colFormParameter.Item("cbo" & sConfig), ASPCMSParameter)
                        sParameterValue = sFieldParameter.sFirstValue
                    Catch ex As Exception
                    End Try

                    Try
                        sFieldParameter = CType(oInfo.colFormParameter.Item("chk" & sConfig), ASPCMSParameter)
                        sParameterValue = sFieldParameter.sFirstValue
                        ' A ticked attribute checkbox is stored as "-1", the same value this code
                        ' uses for True flags elsewhere.
                        If sParameterValue = "on" Then
                            sParameterValue = "-1"
                        End If

                    Catch ex As Exception
                    End Try
                End If


                ' *** Check if Value is filled or error message ***
                If sParameterValue = "" Then
                    ' *** Value is empty - chk if Mandet field ***
                    Try
                        ' Mandatory fields are marked "-1". When the mandatory list is shorter
                        ' than the name list, the index access throws and the field is silently
                        ' treated as optional.
                        If sConfigMustFields(iFields) = "-1" Then
                            ' Error items are joined with a comma and an HTML non-breaking space
                            ' because the text is rendered in the page, e.g. "Name,&nbsp;City".
                            If Not sAllErrors = "" Then
                                sAllErrors = sAllErrors & ",&nbsp;"
                            End If
                            ' The missing-field message is the field's FieldInfo label, translated
                            ' in a category built from the site type and the field name, e.g.
                            ' "12:txtCity".
                            sText = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sConfigValues(iFields), oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, lSiteTypeID & ":" & sConfigs(iFields)))
                            sAllErrors = sAllErrors & sText
                        End If
                    Catch ex As Exception
                    End Try
                Else

                    Try
                        ' Minimum-length check for mandatory fields: with size "5", the value
                        ' "123" has length 3 and adds the configured error text. Both operands of
                        ' And are evaluated, so a missing size entry throws and ends the checks
                        ' for this field.
                        If sConfigMustFields(iFields) = "-1" And sParameterValue.Length < glCInt(sConfigSizes(iFields)) Then
                            If Not sAllErrors = "" Then
                                sAllErrors = sAllErrors & ",&nbsp;"
                            End If
                            sText = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sConfigErrors(iFields), oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, lSiteTypeID & ":" & sConfigs(iFields)))
                            sAllErrors = sAllErrors & sText
                        End If

                        ' The format rule runs only while no error has been collected. Once one
                        ' field fails, later fields skip their format check. The length test
                        ' guards against a format list shorter than the field list.
                        If String.IsNullOrEmpty(sAllErrors) AndAlso sConfigFormats.Length - 1 >= iFields AndAlso Not String.IsNullOrEmpty(sConfigFormats(iFields)) Then
                            If Not gbCheckFormat(sConfigFormats(iFields), sParameterValue) Then
                                If Not String.IsNullOrEmpty(sAllErrors) Then
                                    sAllErrors = sAllErrors & ",&nbsp;"
                                End If
                                ' A format failure reports the field label, the same text as a
                                ' missing mandatory value.
                                sText = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sConfigValues(iFields), oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, lSiteTypeID & ":" & sConfigs(iFields)))
                                sAllErrors = sAllErrors & sText
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                End If

                ' *** Save Value ***
                Select Case sConfig
                    ' Only the names below are copied into locals; any other non-attribute name is
                    ' validated but not stored.
                    Case "txtProspectName1"
                        sCreateProspect_Name1 = sParameterValue
                    Case "txtProspectName2"
                        sCreateProspect_Name2 = sParameterValue

                    Case "txtProspectEMail"
                        sCreateProspect_EMail = sParameterValue

                    Case "txtProspectPhone" : sCreateProspect_Phone = sParameterValue

                    Case "txtStreet" : sCreateProspect_Street = sParameterValue
                    Case "txtStreet2" : sCreateProspect_Street2 = sParameterValue

                    Case "txtPostalCode" : sCreateProspect_PostalCode = sParameterValue
                    Case "txtCity" : sCreateProspect_City = sParameterValue

                    Case "txtHomePage" : sCreateProspect_HomePage = sParameterValue

                    Case "txtFirstName" : sCreateProspect_FirstName = sParameterValue
                    Case "txtLastName" : sCreateProspect_LastName = sParameterValue

                    Case "txtMemo" : sCreateProspect_Memo = sParameterValue

                    ' Newsletter subscription needs the literal checkbox value "on".
                    Case "chkNewsletter" : bCreateProspect_Newsletter = sParameterValue = "on"
                    ' The opt-out accepts either a value that gbCBool treats as true or the
                    ' checkbox value "on".
                    Case "chkNoNewsletter" : bCreateProspect_NoNewsletter = gbCBool(sParameterValue) Or sParameterValue = "on"
                    ' The permission group serves as user catalog when the configuration names
                    ' none.
                    Case "cboPermissionGroup" : lCreateProspect_InputUserCatalog = glCInt(sParameterValue)


                    Case "cboCountry" : sCreateProspect_Country = sParameterValue
                    Case "txtFaxNr" : sCreateProspect_FaxNr = sParameterValue


                    Case "cboProspectAddrTitle" : sCreateProspect_ProspectSalutation = sParameterValue
                    Case "cboProspectContactTitle" : sContactSalutation = sParameterValue
                    Case "cboProspectPosition" : sPosition = sParameterValue
                    Case "cboProspectDepartment" : sDepartment = sParameterValue

                    Case "cboProspectContactGroup" : sContactGroup = sParameterValue
                    Case "txtProspectContactEMail" : sContactEMail = sParameterValue
                    Case "txtProspectPhoneNr" : sContactPhoneNr = sParameterValue
                    Case "txtProspectFaxNr" : sContactFaxNr = sParameterValue
                    Case "txtProspectPositionText" : sPositionText = sParameterValue
                    Case "txtProspectMobil" : sMobile = sParameterValue

                    Case "txtProspectFormOfAddress" : sFormOfAddress = sParameterValue
                    Case "txtProspectContactName" : sCreateProspect_ContactName = sParameterValue

                    Case "txtCustomerEUVATNumber" : sCreateProspect_EUVATNumber = sParameterValue

                    Case "txtAddrTitle" : sCreateProspect_AddrTitle = sParameterValue

                    Case "txtPassword" : sCreateProspect_Password = sParameterValue


                    Case "cboAddrIndustrySector" : sCreateProspect_AddrIndustrySector = sParameterValue

                    Case "cboUserPointed" : sCreateProspect_UserPointed = sParameterValue

                    Case "cboUserNewsletterformat" : lCreateProspect_UserNewsletterFormat = glCInt(sParameterValue)

                    Case "cboMarketingAttribute" : sCreateProspect_MarketingAttribute = sParameterValue

                    Case Else
                        ' Only filled attributes are kept, so empty attribute inputs never
                        ' overwrite values already stored in tdAttributeValues.
                        If Left(sConfig, 5) = "Attr_" And Not sParameterValue = "" Then
                            dynActions.Prop(sConfig) = sParameterValue
                        End If
                End Select
            Next

            ' *** Read Create Prospect Values ***

            Try
                ' The contact values from the configuration act as defaults. A posted combo box or
                ' text box replaces them; a missing one keeps the configured value.
                sFieldParameter = CType(oInfo.colFormParameter.Item("cboProspectContactType"), ASPCMSParameter)
                lCreateProspect_ContactType = glCInt(sFieldParameter.sFirstValue)
            Catch ex As Exception
            End Try

            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("cboProspectContactTopic"), ASPCMSParameter)
                lCreateProspect_ContactTopic = glCInt(sFieldParameter.sFirstValue)
            Catch ex As Exception
            End Try

            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("cboProspectContactResult"), ASPCMSParameter)
                lCreateProspect_ContactResult = glCInt(sFieldParameter.sFirstValue)
            Catch ex As Exception
            End Try

            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("txtProspectContactText"), ASPCMSParameter)
                sCreateProspect_ContactText = sFieldParameter.sFirstValue
            Catch ex As Exception
            End Try

            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("txtProspectContactMemo"), ASPCMSParameter)
                sCreateProspect_ContactMemo = sFieldParameter.sFirstValue
            Catch ex As Exception
                ' Without a separate contact memo field, the sales contact memo reuses the general
                ' memo text.
                sCreateProspect_ContactMemo = sCreateProspect_Memo
            End Try

            Try
                sFieldParameter = CType(oInfo.colFormParameter.Item("txtProspectContactDesc"), ASPCMSParameter)
                sCreateProspect_ContactDesc = sFieldParameter.sFirstValue
            Catch ex As Exception
            End Try

            ' The entered values go into CMS info before any validation return, so the page can
            ' refill the form when it shows an error. The stored AddressID is the preselected one,
            ' or 0 for a new address.
            gbSetCMSInfoAddress(oInfo, lCreateProspect_AddressID, sCreateProspect_Name1, sCreateProspect_Name2, sCreateProspect_Phone _
                                , sCreateProspect_EMail, sCreateProspect_Street, sCreateProspect_PostalCode, sCreateProspect_City _
                                , sCreateProspect_HomePage, sCreateProspect_FirstName _
                                , sCreateProspect_LastName, sCreateProspect_Memo _
                                , sCreateProspect_Country, sCreateProspect_FaxNr _
                                , sCreateProspect_EUVATNumber, sCreateProspect_ProspectSalutation, sCreateProspect_AddrTitle _
                                , sCreateProspect_AddrIndustrySector, lCreateProspect_UserNewsletterFormat _
                                , sCreateProspect_UserPointed, sCreateProspect_MarketingAttribute, sCreateProspect_Street2 _
                                , lCreateProspect_ContactType, lCreateProspect_ContactTopic, sCreateProspect_ContactDesc _
                                , lCreateProspect_ContactResult, sCreateProspect_ContactText, sCreateProspect_ContactMemo)

            ' *** Move Attributes to CMS Info ***
            If dynActions.lPropertyCount > 0 Then
                ' Each attribute is exposed to the page without its prefix: "Attr_Size" becomes
                ' "CreateProspect_Size", because Mid from position 6 drops the five prefix
                ' characters.
                For Each oDynValue In dynActions
                    If Left(oDynValue.sName, 5) = "Attr_" Then oInfo.oCMSInfos.Prop("CreateProspect_" & Mid(oDynValue.sName, 6)) = gsCStr(oDynValue.vntValue)
                Next
            End If

            ' Checkbox states are kept for redisplay and removed again by mbResetCache.
            oInfo.oCMSInfos.Prop("CreateProspect_ActionInfo") = bActionInfo
            oInfo.oCMSInfos.Prop("CreateProspect_ActionCallback") = bActionCallback
            oInfo.oCMSInfos.Prop("CreateProspect_ActionGetDate") = bActionGetDate

            ' *** E-Mail check ***
            If sCreateProspect_EMail.Length > 0 Then
                ' An invalid address stops the save with a translated message. When a duplicate id
                ' is pending, the mode stays Double so the duplicate prompt remains visible.
                If Not gbCheckEmailAdress(sCreateProspect_EMail) Then
                    oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, "Die E-Mail Adresse ist ungültig!", oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))
                    If Not oInfo.oCMSInfos.lProp("AddressDouble", 0) = 0 Then
                        oInfo.oCMSInfos.Prop("FormMode_" & wfMySiteTypeClassID) = wfEnumSiteClassModeID.wfSiteClassModeDouble
                    End If

                    Return True
                End If
            End If

            ' *** Check Token for a valid Format ***
            If sCreateProspect_Password.Length > 0 Then
                ' The password input is expected to be posted twice; bValuesEqual on that
                ' parameter decides whether both entries match.
                If Not CType(oInfo.colFormParameter.Item("txtPassword"), ASPCMSParameter).bValuesEqual Then

                    oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, "Sie haben unterschiedliche Kennwörter angegeben.", oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))
                    Return True
                Else

                    ' The security check writes its message into sCreateProspect_ErrorText, which
                    ' is then shown; a failed check stops before any write.
                    If Not CMSAddInLogin.Login.gbCheckCMSPasswordSecurity(oInfo, sCreateProspect_Password, sCreateProspect_ErrorText) Then
                        oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = sCreateProspect_ErrorText
                        Return True ' Wrong Passwordformat
                    End If
                End If
            End If

            ' The result text is the translated ErrText heading, a non-breaking space, then the
            ' list, e.g. "Please fill in:&nbsp;Name,&nbsp;City".
            If Not sAllErrors = "" Then
                sCreateProspect_ErrorText = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sCreateProspect_ErrorText, oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))
                sAllErrors = sCreateProspect_ErrorText & "&nbsp;" & sAllErrors
                oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = sAllErrors


                ' Same as for the e-mail error: the duplicate prompt stays on screen while an id
                ' is pending.
                If Not oInfo.oCMSInfos.lProp("AddressDouble", 0) = 0 Then
                    oInfo.oCMSInfos.Prop("FormMode_" & wfMySiteTypeClassID) = wfEnumSiteClassModeID.wfSiteClassModeDouble
                End If

                Return True
            End If

            ' *** Reset Double ***
            oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = String.Empty

            ' Country defaults to "DE" for the database row, the mails and the duplicate check;
            ' CMS info, written earlier, keeps the value as entered.
            If sCreateProspect_Country = "" Then sCreateProspect_Country = "DE"

            ' Address values keyed by tdAddresses column names. The update path builds its SET
            ' list from the properties that match columns, and both events receive this object as
            ' "Address".
            oDynCompare1 = New Sys.Tools.DynamicObject

            oDynCompare1.Prop("Name1") = sCreateProspect_Name1
            oDynCompare1.Prop("Name2") = sCreateProspect_Name2
            oDynCompare1.Prop("EMail") = sCreateProspect_EMail
            oDynCompare1.Prop("Phone") = sCreateProspect_Phone
            oDynCompare1.Prop("Street") = sCreateProspect_Street
            oDynCompare1.Prop("Street2") = sCreateProspect_Street2
            oDynCompare1.Prop("PostalCode") = sCreateProspect_PostalCode
            oDynCompare1.Prop("City") = sCreateProspect_City
            oDynCompare1.Prop("HomePage") = sCreateProspect_HomePage
            oDynCompare1.Prop("FirstName") = sCreateProspect_FirstName
            oDynCompare1.Prop("LastName") = sCreateProspect_LastName
            oDynCompare1.Prop("MemoText") = sCreateProspect_Memo
            oDynCompare1.Prop("Newsletter") = bCreateProspect_Newsletter
            oDynCompare1.Prop("NoNewsletter") = bCreateProspect_NoNewsletter
            oDynCompare1.Prop("InputUserCatalog") = lCreateProspect_InputUserCatalog
            oDynCompare1.Prop("Country") = sCreateProspect_Country
            oDynCompare1.Prop("FaxNr") = sCreateProspect_FaxNr

            oDynCompare1.Prop("ProspectAddrTitle") = sCreateProspect_ProspectSalutation
            oDynCompare1.Prop("ProspectContactTitle") = sContactSalutation
            oDynCompare1.Prop("ProspectPosition") = sPosition
            oDynCompare1.Prop("ProspectDepartment") = sDepartment
            oDynCompare1.Prop("ProspectContactGroup") = sContactGroup
            oDynCompare1.Prop("ProspectContactEMail") = sContactEMail
            oDynCompare1.Prop("ProspectPhoneNr") = sContactPhoneNr
            oDynCompare1.Prop("ProspectFaxNr") = sContactFaxNr
            oDynCompare1.Prop("ProspectPositionText") = sPositionText
            oDynCompare1.Prop("ProspectMobil") = sMobile
            oDynCompare1.Prop("FormOfAddress") = sFormOfAddress
            oDynCompare1.Prop("ContactName") = sCreateProspect_ContactName

            oDynCompare1.Prop("EUVATNumber") = sCreateProspect_EUVATNumber

            oDynCompare1.Prop("AddrTitle") = sCreateProspect_AddrTitle


            ' AddressID is kept here so event handlers see it. It is updated after an insert, and
            ' the prospect and customer ids are added later.
            oDynCompare1.Prop("AddressID") = lCreateProspect_AddressID

            oDynCompare1.Prop("AddrIndustrySector") = sCreateProspect_AddrIndustrySector
            oDynCompare1.Prop("Password") = sCreateProspect_Password

            ' Handlers of the mandatory event receive the address values, the attribute values and
            ' the CMS info under these keys.
            oEventCollection = New Sys.Tools.Collection
            oEventCollection.Add(oDynCompare1, "Address", -1, -1)
            oEventCollection.Add(dynActions, "Attributes", -1, -1)
            oEventCollection.Add(oInfo, "CMSInfo", -1, -1)

            ' An after-event handler can veto the save with its own message. That message is
            ' logged and shown in the form, and the method returns True without having written
            ' anything.
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ProspectsMandatory", gsCStr(lSiteTypeID), oEventCollection, sAllErrors) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sAllErrors, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject Prospects Mandatory:" & sAllErrors)
                oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = sAllErrors
                Return True
            End If

            oEventCollection = Nothing

            ' *** Wenn PhoneNr nicht befüllt Phone übernehmen ***
            oDynCompare1.Prop("PhoneNr") = oDynCompare1.sProp("Phone", "")

            ' Duplicate detection applies only to new addresses, and only when the general
            ' property DoubleCheckPortalProspects is -1.
            If lCreateProspect_AddressID = 0 Then

                ' *** Double Check ***
                If Sys.Main.GeneralProperties.glGetGeneralProperty(oInfo.oClientInfo, "DoubleCheckPortalProspects", Nothing, 0, 0) = -1 Then
                    Dim sDoubleChecknames As String = String.Empty
                    Dim oCheckDouble As New Sys.Tools.DynamicObject

                    ' Only address-level fields take part in the duplicate check; contact names
                    ' and attributes do not.
                    oCheckDouble.Prop("Name1") = sCreateProspect_Name1
                    oCheckDouble.Prop("Name2") = sCreateProspect_Name2
                    oCheckDouble.Prop("Street") = sCreateProspect_Street
                    oCheckDouble.Prop("PostalCode") = sCreateProspect_PostalCode
                    oCheckDouble.Prop("City") = sCreateProspect_City
                    oCheckDouble.Prop("Country") = sCreateProspect_Country
                    oCheckDouble.Prop("PhoneNr") = sCreateProspect_Phone
                    oCheckDouble.Prop("FaxNr") = sCreateProspect_FaxNr
                    oCheckDouble.Prop("EMail") = sCreateProspect_EMail
                    oCheckDouble.Prop("Homepage") = sCreateProspect_HomePage

                    ' gbDoubleCheck returns True when matches exist and fills sDoubleChecknames
                    ' with their address ids, separated by semicolons.
                    If BusinessTasks.Base.General.DoubleCheck.gbDoubleCheck(oInfo.oClientInfo, 1000, oCheckDouble, sDoubleChecknames) = True Then
                        oInfo.oCMSInfos.Prop("FormMode_" & wfMySiteTypeClassID) = wfEnumSiteClassModeID.wfSiteClassModeDouble

                        Dim bDoubleFound As Boolean = False

                        ' A duplicate counts as already shown when the id remembered in
                        ' "AddressDouble" from the previous round trip is among the current
                        ' matches.
                        For Each sCheck As String In Split(sDoubleChecknames, ";")
                            If oInfo.oCMSInfos.sProp("AddressDouble", "") = sCheck Then bDoubleFound = True
                        Next
                        If bDoubleFound Then
                            ' The user confirmed using the duplicate. The first match becomes the
                            ' address, and the entered values are replaced by the stored ones, so
                            ' the update, the mails and the events work with the existing record.
                            If bProcessingError Then

                                ' The first id is used, which need not be the one remembered in
                                ' "AddressDouble" when several matches exist.
                                lCreateProspect_AddressID = glCInt(Split(sDoubleChecknames, ";")(0))
                                ' The joins bring in the existing prospect and customer ids;
                                ' nonzero values make the later steps skip creating those records.
                                Dim oCheck As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "Name1,Name2,PhoneNr,EMail,Street,Street2,PostalCode,City,Homepage,MemoText,Country,FaxNr,AddressNumber,ProspectID,ProspectNumber,CustomerID,CustomerNumber,tdAddresses.AddrTitle,MarketingAttribute", _
                                                                                                          "tdAddresses LEFT JOIN tdProspects ON tdProspects.AddressID=tdAddresses.AddressID LEFT JOIN tdCustomers ON tdCustomers.AddressID=tdAddresses.AddressID", _
                                                                                                          "tdAddresses.AddressID=" & lCreateProspect_AddressID, "", "", wfEnumDataSources.wfDataSourceData)


                                sAddressNumber = oCheck.Fields("AddressNumber").sValue
                                lProspectID = oCheck.Fields("ProspectID").lValue
                                sProspectNumber = oCheck.Fields("ProspectNumber").sValue
                                lCustomerID = oCheck.Fields("CustomerID").lValue
                                sCustomerNumber = oCheck.Fields("CustomerNumber").sValue

                                sCreateProspect_Name1 = oCheck.Fields("Name1").sValue
                                sCreateProspect_Name2 = oCheck.Fields("Name2").sValue
                                sCreateProspect_Phone = oCheck.Fields("PhoneNr").sValue
                                sCreateProspect_EMail = oCheck.Fields("EMail").sValue
                                sCreateProspect_Street = oCheck.Fields("Street").sValue
                                sCreateProspect_Street2 = oCheck.Fields("Street2").sValue
                                sCreateProspect_PostalCode = oCheck.Fields("PostalCode").sValue
                                sCreateProspect_City = oCheck.Fields("City").sValue
                                sCreateProspect_HomePage = oCheck.Fields("Homepage").sValue
                                sCreateProspect_Memo = oCheck.Fields("MemoText").sValue
                                sCreateProspect_Country = oCheck.Fields("Country").sValue
                                sCreateProspect_FaxNr = oCheck.Fields("FaxNr").sValue
                                sCreateProspect_AddrTitle = oCheck.Fields("AddrTitle").sValue

                                sCreateProspect_MarketingAttribute = oCheck.Fields("MarketingAttribute").sValue

                                oCheck.Close()

                                ' A contact with the same first and last name under this address
                                ' is reused; 0 lets the contact step create one.
                                lContactID = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "ContactID", "tdContacts", "AddressID=" & gsCStr(lCreateProspect_AddressID) & " AND FirstName=" & gsStr2Sql(sCreateProspect_FirstName) & " AND LastName=" & gsStr2Sql(sCreateProspect_LastName), 0, wfEnumDataSources.wfDataSourceData)
                                Dim oRSContact As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "FirstName,LastName", "tdContacts", "ContactID=" & gsCStr(lContactID), "", "", wfEnumDataSources.wfDataSourceData)
                                If Not oRSContact.EOF Then
                                    sCreateProspect_FirstName = oRSContact.Fields("FirstName").sValue
                                    sCreateProspect_LastName = oRSContact.Fields("LastName").sValue
                                End If
                                oRSContact.Close()


                                ' CMS info is refreshed with the stored values; sector, newsletter
                                ' format and referrer are cleared.
                                gbSetCMSInfoAddress(oInfo, lCreateProspect_AddressID, sCreateProspect_Name1, sCreateProspect_Name2, sCreateProspect_Phone _
                                                    , sCreateProspect_EMail, sCreateProspect_Street, sCreateProspect_PostalCode, sCreateProspect_City _
                                                    , sCreateProspect_HomePage, sCreateProspect_FirstName _
                                                    , sCreateProspect_LastName, sCreateProspect_Memo _
                                                    , sCreateProspect_Country, sCreateProspect_FaxNr _
                                                    , sCreateProspect_EUVATNumber, sCreateProspect_ProspectSalutation, sCreateProspect_AddrTitle _
                                                    , String.Empty, 0 _
                                                    , String.Empty, sCreateProspect_MarketingAttribute, sCreateProspect_Street2 _
                                                    , lCreateProspect_ContactType, lCreateProspect_ContactTopic, sCreateProspect_ContactDesc _
                                                    , lCreateProspect_ContactResult, sCreateProspect_ContactText, sCreateProspect_ContactMemo)

                                ' Clearing the pending id ends the duplicate dialog; the save
                                ' continues as an update of the chosen address.
                                oInfo.oCMSInfos.Prop("AddressDouble") = 0

                            Else
                                ' The user was shown the duplicate and saved again without
                                ' confirming it. The address id stays 0, so a new address is
                                ' inserted.
                                oInfo.oCMSInfos.Prop("AddressDouble") = 0
                            End If
                        Else
                            ' These matches are seen for the first time. The first id is
                            ' remembered, the mode stays Double and the method returns without
                            ' saving, so the page can ask the user.
                            oInfo.oCMSInfos.Prop("AddressDouble") = Split(sDoubleChecknames, ";")(0)

                            Return True
                        End If

                    Else
                        ' No match: any stale pending id is cleared so a later check starts fresh.
                        oInfo.oCMSInfos.Prop("AddressDouble") = 0
                    End If
                End If
            End If


            Try
                ' The marketing attribute from this combo box replaces the one from the field
                ' loop, but only for the database insert; CMS info already holds the earlier
                ' value.
                sFieldParameter = CType(oInfo.colFormParameter.Item("cboProspectsMarketingAttribute"), ASPCMSParameter)
                sCreateProspect_MarketingAttribute = sFieldParameter.sFirstValue
            Catch ex As Exception
            End Try


            Dim sError As String = ""

            ' *** Ereignis feuern ***
            Dim oParams As New Sys.Tools.DynamicObject
            ' The before event receives the configuration recordset, CMS info, the use-double flag
            ' and the address values; a handler may set "Cancel" to True.
            oParams.Prop("Config") = oSiteConfig
            oParams.Prop("CMSInfo") = oInfo
            oParams.Prop("UseDouble") = bProcessingError
            oParams.Prop("Address") = oDynCompare1
            oParams.Prop("Cancel") = False

            ' A failing before event returns False before any write; the error goes to the client
            ' error list.
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "Prospects", CStr(lSiteTypeID), oParams, sError) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sError, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject Prospexts:" & sError)
                Return False
            End If

            ' Cancel means a handler has taken over. No row is written, the error text is removed,
            ' and the user is sent to the target site as after a normal save.
            If oParams.bProp("Cancel", False) = True Then
                oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ErrorText")

                ' If either id is nonzero both are applied, so a zero group id also replaces the
                ' current group.
                If Not lTargetSiteID = 0 Or Not lTargetSiteGroupID = 0 Then
                    oInfo.lSiteID = lTargetSiteID
                    oInfo.lGroupID = lTargetSiteGroupID
                    oInfo.lCurrentSiteID = oInfo.lSiteID
                    oInfo.lCurrentGroupID = oInfo.lGroupID

                End If
                Return True

            End If

            ' Read only after the events pass; an empty EMail skips the notification mail.
            sConfirmationMail = oSiteConfig.Fields("EMail").sValue
            sMailSubject = oSiteConfig.Fields("MailSubject").sValue

            ' CreateAddressReference supplies the LinkType for tdDeliveryAddresses; -1 turns the
            ' reference step off.
            lCreateProspect_UserHostingID = oSiteConfig.Fields("CreateAddressReference").lValue
            lUserCatalogID = oSiteConfig.Fields("CMSUserCatalogs").lValue
            ' When set, the login is also stored in a cookie after the login call.
            bSetCookie = oSiteConfig.Fields("SetCookieInfo").bValue

            ' A value of 0 means there is neither a preselected address nor a confirmed duplicate,
            ' so a new address is inserted; otherwise the existing one is updated.
            If lCreateProspect_AddressID <= 0 Then

                ' *** Create Address ***
                lCreateProspect_AddressID = Sys.Data.RecordID.glGetNextRecordID(oInfo.oClientInfo, "tdAddresses")

                ' The number template comes from the general property
                ' Template_WebshopAddressNumber ("*" when unset) and is expanded by
                ' gsFormatBaseNumberNew for the "Addresses" range.
                sAddressNumber = Sys.Main.GeneralProperties.gsGetGeneralProperty(oInfo.oClientInfo, "Template_WebshopAddressNumber", "*", 0, 0)
                sAddressNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oInfo.oClientInfo, sAddressNumber, "Addresses")


                ' Placeholders $1$ to $21$ are replaced one at a time. "$1$" cannot hit "$10$" to
                ' "$19$", because in those a digit, not "$", follows the "1".
                sSQL = "INSERT tdAddresses(AddressID,AddressNumber,Name1,Name2,PhoneNr,EMail,Postalcode,City,Street,Matchcode,Homepage,Country,FaxNr,MarketingAttribute,CreationDate,CreationUser,Language,Street2,AddressGroup,AddrTitle,PortalID)VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$,$16$,$17$,$18$,$19$,$20$,$21$)"

                sSQL = Replace(sSQL, "$1$", CStr(lCreateProspect_AddressID), True)
                sSQL = Replace(sSQL, "$2$", gsStr2Sql(sAddressNumber), True)
                ' Name1 falls back to the person's name. With no company names, first name "A" and
                ' last name "B" give "A B"; with only Name2, Name2 is used. Every name part is cut
                ' to 50 characters.
                If sCreateProspect_Name1 = "" And sCreateProspect_Name2 = "" Then
                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(Left(sCreateProspect_FirstName & " " & sCreateProspect_LastName, 50)), True)
                ElseIf sCreateProspect_Name1 = "" Then
                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(Left(sCreateProspect_Name2, 50)), True)
                Else
                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(Left(sCreateProspect_Name1, 50)), True)
                End If

                sSQL = Replace(sSQL, "$4$", gsStr2Sql(Left(sCreateProspect_Name2, 50)), True)
                sSQL = Replace(sSQL, "$5$", gsStr2Sql(Left(sCreateProspect_Phone, 50)), True)
                ' The lengths passed to Left are the sizes this code assumes for the columns: 80
                ' for EMail and 50 for most text columns.
                sSQL = Replace(sSQL, "$6$", gsStr2Sql(Left(sCreateProspect_EMail, 80)), True)
                sSQL = Replace(sSQL, "$7$", gsStr2Sql(sCreateProspect_PostalCode), True)
                sSQL = Replace(sSQL, "$8$", gsStr2Sql(Left(sCreateProspect_City, 50)), True)
                sSQL = Replace(sSQL, "$9$", gsStr2Sql(Left(sCreateProspect_Street, 50)), True)

                ' Matchcode is the name followed by the city, cut to 50 characters. Last name "B",
                ' first name "A" and city "C" give "B, A, C"; with only a last name it is "B, C";
                ' a company gives "Name1, City".
                If sCreateProspect_Name1 = "" And sCreateProspect_Name2 = "" Then
                    If sCreateProspect_FirstName = "" Then
                        sSQL = Replace(sSQL, "$10$", gsStr2Sql(Left(sCreateProspect_LastName & ", " & sCreateProspect_City, 50)), True)
                    ElseIf sCreateProspect_LastName = "" Then
                        sSQL = Replace(sSQL, "$10$", gsStr2Sql(Left(sCreateProspect_FirstName & ", " & sCreateProspect_City, 50)), True)
                    Else
                        sSQL = Replace(sSQL, "$10$", gsStr2Sql(Left(sCreateProspect_LastName & ", " & sCreateProspect_FirstName & ", " & sCreateProspect_City, 50)), True)
                    End If
                Else
                    If sCreateProspect_Name1 = "" Then
                        sSQL = Replace(sSQL, "$10$", gsStr2Sql(Left(sCreateProspect_Name2 & ", " & sCreateProspect_City, 50)), True)
                    Else
                        sSQL = Replace(sSQL, "$10$", gsStr2Sql(Left(sCreateProspect_Name1 & ", " & sCreateProspect_City, 50)), True)
                    End If
                End If


                sSQL = Replace(sSQL, "$11$", gsStr2Sql(Left(sCreateProspect_HomePage, 255)), True)
                ' Country is cut to 5 characters.
                sSQL = Replace(sSQL, "$12$", gsStr2Sql(Left(sCreateProspect_Country, 5)), True)
                sSQL = Replace(sSQL, "$13$", gsStr2Sql(Left(sCreateProspect_FaxNr, 30)), True)
                sSQL = Replace(sSQL, "$14$", gsStr2Sql(sCreateProspect_MarketingAttribute), True)

                sSQL = Replace(sSQL, "$15$", gsDateTime2Sql(Date.Now), True)
                ' The creation user is the current client user, and PortalID below is the client
                ' id.
                sSQL = Replace(sSQL, "$16$", gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentUser), True)
                sSQL = Replace(sSQL, "$17$", gsStr2Sql(oInfo.sLanguage), True)
                sSQL = Replace(sSQL, "$18$", gsStr2Sql(Left(sCreateProspect_Street2, 50)), True)
                ' AddressGroup comes from the configuration column AddressGroup, not from the
                ' form.
                sSQL = Replace(sSQL, "$19$", gsStr2Sql(sCreateProspect_CustomerGroup), True)
                sSQL = Replace(sSQL, "$20$", gsStr2Sql(sCreateProspect_AddrTitle), True)
                sSQL = Replace(sSQL, "$21$", gsStr2Sql(oInfo.oClientInfo.sClientID), True)

                Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                ' Event handlers see the new id through the address object.
                oDynCompare1.Prop("AddressID") = lCreateProspect_AddressID

                ' The memo is not part of the INSERT; it is written separately through
                ' gbUpdateMemo.
                Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdAddresses", "MemoText", sCreateProspect_Memo, "AddressID=" & lCreateProspect_AddressID)

                ' Writing the new id to the init status makes gbInitSiteType and the next save
                ' treat this address as preselected.
                If lInitAddressStatusID > 0 Then ASPCMSFunctions.gbStatusSetValue(oInfo, lInitAddressStatusID, lCreateProspect_AddressID)

                ' Attribute values are stored in tdAttributeValues for entity 1000 under the new
                ' id.
                Call mbUpdateAttributeFields(oInfo, lCreateProspect_AddressID, dynActions)

            Else

                ' *** Update AddressRecord ***

                oPropertyRS = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdAddresses", "1=2", "", "", wfEnumDataSources.wfDataSourceData)

                ' The "1=2" recordset returns no rows, only the column list.
                ' gbBuildUpdateExpression uses it to turn the matching properties of oDynCompare1
                ' into a SET list, with AddressID passed as the key column.
                Sys.Data.DynamicObjectTools.gbBuildUpdateExpression(oInfo.oClientInfo, oDynCompare1, oPropertyRS, "AddressID", sSQL)

                ' An empty SET list means no property matched a column, so the UPDATE is skipped.
                If sSQL.Length > 0 Then
                    Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdAddresses SET " & sSQL & " WHERE AddressID=" & lCreateProspect_AddressID)
                End If

                ' The memo is appended, not replaced: stored "A" and new "B" give "A", CRLF, "B";
                ' an empty stored memo gives just "B".
                sMemoText = Sys.Data.DataMethods.gsGetDBValue(oInfo.oClientInfo, "MemoText", "tdAddresses", "AddressID=" & lCreateProspect_AddressID, "", wfEnumDataSources.wfDataSourceData)
                If Not sMemoText = "" Then
                    sMemoText = sMemoText & vbCrLf()

                End If
                sMemoText = sMemoText & sCreateProspect_Memo

                Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdAddresses", "MemoText", sMemoText, "AddressID=" & lCreateProspect_AddressID)

                Call mbUpdateAttributeFields(oInfo, lCreateProspect_AddressID, dynActions)


                ' Existing prospect and customer rows are looked up so they are not created a
                ' second time; 0 means none exists.
                lProspectID = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "ProspectID", "tdProspects", "AddressID=" & lCreateProspect_AddressID, 0, wfEnumDataSources.wfDataSourceData)

                lCustomerID = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & lCreateProspect_AddressID, 0, wfEnumDataSources.wfDataSourceData)

                oDynCompare1.Prop("ProspectID") = lProspectID
                oDynCompare1.Prop("CustomerID") = lCustomerID


            End If

            ' The sector is written only when it converts to a nonzero id. It is inserted when the
            ' address has no sector row yet; otherwise the existing IndustrySectorID is
            ' overwritten.
            If sCreateProspect_AddrIndustrySector.Length > 0 Then

                If glCInt(sCreateProspect_AddrIndustrySector) <> 0 Then

                    If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "AddressID", "tdAddressSectors", "AddressID=" & lCreateProspect_AddressID, wfEnumDataSources.wfDataSourceData) Then
                        sSQL = "INSERT tdAddressSectors(AddressID, IndustrySectorID)VALUES($01,$02)"
                        ' Replace receives the integer and converts it to text for the statement.
                        sSQL = Replace(sSQL, "$01", lCreateProspect_AddressID, True)
                        sSQL = Replace(sSQL, "$02", glCInt(sCreateProspect_AddrIndustrySector), True)

                        Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                    Else
                        Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdAddressSectors", "IndustrySectorID=" & glCInt(sCreateProspect_AddrIndustrySector), "AddressID=" & lCreateProspect_AddressID)

                    End If
                End If
            End If

            ' *** Create Prospects ***
            If lProspectID = 0 And oCreateProspects Then

                ' The combo boxes override the configured prospect group and representative; a
                ' missing one keeps the configured value.
                Try
                    sFieldParameter = CType(oInfo.colFormParameter.Item("cboProspectsProspectGroup"), ASPCMSParameter)
                    sCreateProspect_ProspectGroup = sFieldParameter.sFirstValue
                Catch ex As Exception
                End Try

                Try
                    sFieldParameter = CType(oInfo.colFormParameter.Item("cboProspectsRepresentative"), ASPCMSParameter)
                    lCreateProspect_Representative = glCInt(sFieldParameter.sFirstValue)
                Catch ex As Exception
                    sParameterValue = ""
                End Try
                ' Same numbering scheme as the address, using Template_WebshopProspectNumber and
                ' the "Prospects" range.
                sProspectNumber = Sys.Main.GeneralProperties.gsGetGeneralProperty(oInfo.oClientInfo, "Template_WebshopProspectNumber", "*", 0, 0)
                sProspectNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oInfo.oClientInfo, sProspectNumber, "Prospects")

                lProspectID = Sys.Data.RecordID.glGetNextRecordID(oInfo.oClientInfo, "tdProspects")

                sSQL = "INSERT tdProspects(AddressID,ProspectID,ProspectNumber,ProspectGroup,Representative,ProspectSource) Values($1$,$2$,$3$,$4$,$5$,$6$)"

                sSQL = Replace(sSQL, "$1$", lCreateProspect_AddressID, True)
                sSQL = Replace(sSQL, "$2$", lProspectID, True)
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(sProspectNumber), True)
                sSQL = Replace(sSQL, "$4$", gsStr2Sql(sCreateProspect_ProspectGroup), True)
                sSQL = Replace(sSQL, "$5$", lCreateProspect_Representative, True)
                ' ProspectSource is read directly from the configuration row.
                sSQL = Replace(sSQL, "$6$", gsStr2Sql(oSiteConfig.Fields("ProspectSource").sValue), True)

                Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                ' Handlers of the after event see the new prospect id.
                oDynCompare1.Prop("ProspectID") = lProspectID

                ' Each posted parameter whose key starts with "MarketingGroup_" is a checkbox for
                ' one group. The group name is the rest of the key with "___" turned back into a
                ' space, so "MarketingGroup_Trade___Fair" gives "Trade Fair". Groups are added
                ' only when a prospect is created here.
                For Each sFieldParameter In oInfo.colFormParameter

                    If Left(sFieldParameter.sKey, 15) = "MarketingGroup_" Then
                        ' gbCBool gives True for a ticked value, and glCInt(True) is -1.
                        If glCInt(gbCBool(sFieldParameter.sValue)) = -1 Then
                            sMarketingGroup = Mid(sFieldParameter.sKey, 16)
                            sMarketingGroup = Replace(sMarketingGroup, "___", " ", True)

                            sSQL = "INSERT tdMarketingGroupMembers(MarketingGroup,AddressID) Values($1$,$2$)"
                            sSQL = Replace(sSQL, "$1$", gsStr2Sql(sMarketingGroup), True)
                            sSQL = Replace(sSQL, "$2$", lCreateProspect_AddressID, True)

                            Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                        End If
                    End If
                Next

            End If

            ' *** Create Customers ***
            If Not lCustomerStatusID = 0 And lCustomerID = 0 Then

                ' A customer is created only when the configuration has a customer status and the
                ' address has no customer yet. Group and currency come from the configuration and
                ' the general properties.
                Dim oNewCustomer As New Sys.Tools.DynamicObject()
                oNewCustomer.Prop("AddressID") = lCreateProspect_AddressID
                oNewCustomer.Prop("CustomerGroup") = oSiteConfig.Fields("CustomerGroup").sValue
                oNewCustomer.Prop("CurrencyUnit") = Sys.Main.GeneralProperties.gsGetGeneralProperty(oInfo.oClientInfo, "InternalCurrUnit", Nothing, 0, 0)
                oNewCustomer.Prop("EUVATNumber") = sCreateProspect_EUVATNumber

                ' lCreateCustomerFromTemplate returns the new id and leaves the generated number
                ' in oNewCustomer as "CustomerNumber".
                lCustomerID = FunctionsCreateProspects.lCreateCustomerFromTemplate(oInfo.oClientInfo, oNewCustomer, sCreateProspect_Country)
                sCustomerNumber = oNewCustomer.sProp("CustomerNumber", "")
                oDynCompare1.Prop("CustomerID") = lCustomerID
            End If

            ' The three ids are stored in their configured status values for later pages; a
            ' prospect or customer id of 0 is stored when none exists.
            ASPCMSFunctions.gbStatusSetValue(oInfo, lAddressStatusID, CStr(lCreateProspect_AddressID))
            ASPCMSFunctions.gbStatusSetValue(oInfo, lProspectStatusID, CStr(lProspectID))
            ASPCMSFunctions.gbStatusSetValue(oInfo, lCustomerStatusID, CStr(lCustomerID))

            ' *** Save Sale Reference entry ***

            If lCreateProspect_UserHostingID <> -1 And Not oInfo.oCMSInfos.lProp("AccountID", 0) = 0 Then

                ' When a logged-in account registers another address, a link row to that address
                ' is added; registering its own address adds nothing.
                If oInfo.oCMSInfos.lProp("AccountID", 0) <> lCreateProspect_AddressID Then

                    ' The link is inserted only once per account, address and link type. The
                    ' header of the reference text tells the mail reader whether the link was
                    ' created now or already existed.
                    If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdDeliveryAddresses", "AddressID=" & gsCStr(oInfo.oCMSInfos.lProp("AccountID", 0)) & " AND DeliveryAddressID=" & gsCStr(lCreateProspect_AddressID) & " AND LinkType=" & gsCStr(lCreateProspect_UserHostingID), wfEnumDataSources.wfDataSourceData) Then
                        sSQL = "INSERT tdDeliveryAddresses(AddressID,DeliveryAddressID,LinkType) VALUES($1$,$2$,$3$)"
                        sSQL = Replace(sSQL, "$1$", oInfo.oCMSInfos.lProp("AccountID", 0), True)
                        sSQL = Replace(sSQL, "$2$", lCreateProspect_AddressID, True)
                        sSQL = Replace(sSQL, "$3$", lCreateProspect_UserHostingID, True)

                        Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                        sReferenceText = "Diese Adresse wurde angelegt von:" & vbCrLf()
                    Else

                        sReferenceText = "Diese Adresse wurde übernommen von:" & vbCrLf()
                    End If
                    ' The placeholders stay in the text through translation and are filled
                    ' afterwards with the login entity description, number and names from CMS
                    ' info.
                    sReferenceText = sReferenceText & "$1$: $2$" & vbCrLf()
                    sReferenceText = sReferenceText & "Name1: $3$" & vbCrLf()
                    sReferenceText = sReferenceText & "Name2: $4$" & vbCrLf()

                    sReferenceText = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sReferenceText, oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))

                    sReferenceText = Replace(sReferenceText, "$1$", oInfo.oCMSInfos.sProp("Login_EntityDesc", ""), True)
                    sReferenceText = Replace(sReferenceText, "$2$", oInfo.oCMSInfos.sProp("Login_EntityNumber", ""), True)
                    sReferenceText = Replace(sReferenceText, "$3$", oInfo.oCMSInfos.sProp("Login_Name1", ""), True)
                    sReferenceText = Replace(sReferenceText, "$4$", oInfo.oCMSInfos.sProp("Login_Name2", ""), True)

                End If


            End If

            ' A contact is written when none was reused and at least a name or a memo was entered.
            If lContactID = 0 And (Not sCreateProspect_FirstName = "" Or Not sCreateProspect_LastName = "" Or Not sCreateProspect_Memo = "") Then

                ' A contact with the same names under this address is not inserted again.
                If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdContacts", "AddressID=" & gsCStr(lCreateProspect_AddressID) & " AND FirstName=" & gsStr2Sql(sCreateProspect_FirstName) & " AND LastName=" & gsStr2Sql(sCreateProspect_LastName), wfEnumDataSources.wfDataSourceData) Then

                    sSQL = "INSERT tdContacts(ContactID,AddressID,FirstName,LastName,PhoneNr,EMail,Homepage,ContactNumber,Matchcode,AddrTitle,ContactTitle,Position,Department,ContactGroup,FaxNr,PositionText,MobilePhone, FormOfAddress, ContactName,CreationDate,CreationUser)  VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$,$16$,$17$,$18$,$19$,$20$,$21$)"

                    lContactID = Sys.Data.RecordID.glGetNextRecordID(oInfo.oClientInfo, "tdContacts")
                    sSQL = Replace(sSQL, "$1$", CStr(lContactID), True)
                    sSQL = Replace(sSQL, "$2$", CStr(lCreateProspect_AddressID), True)
                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(sCreateProspect_FirstName), True)
                    sSQL = Replace(sSQL, "$4$", gsStr2Sql(sCreateProspect_LastName), True)

                    ' Contact phone and e-mail fall back to the address values when the contact
                    ' fields are empty.
                    If sContactPhoneNr = "" Then
                        sSQL = Replace(sSQL, "$5$", gsStr2Sql(sCreateProspect_Phone), True)
                    Else
                        sSQL = Replace(sSQL, "$5$", gsStr2Sql(sContactPhoneNr), True)
                    End If

                    If sContactEMail = "" Then
                        sSQL = Replace(sSQL, "$6$", gsStr2Sql(sCreateProspect_EMail), True)
                    Else
                        sSQL = Replace(sSQL, "$6$", gsStr2Sql(sContactEMail), True)
                    End If

                    ' The contact number is the prospect number plus ".1", or the address number
                    ' plus ".1" when there is no prospect number; "A100" gives "A100.1".
                    If sProspectNumber = "" Then sProspectNumber = sAddressNumber
                    sSQL = Replace(sSQL, "$7$", gsStr2Sql(sCreateProspect_HomePage), True)

                    If sProspectNumber = "" Then
                        sSQL = Replace(sSQL, "$8$", gsStr2Sql(sAddressNumber & ".1"), True)
                    Else
                        sSQL = Replace(sSQL, "$8$", gsStr2Sql(sProspectNumber & ".1"), True)
                    End If

                    ' The contact matchcode is the last name, or "No Name" when the last name is
                    ' empty.
                    sSQL = Replace(sSQL, "$9$", gsStr2Sql(IIf(sCreateProspect_LastName = "", "No Name", sCreateProspect_LastName)), True)
                    sSQL = Replace(sSQL, "$10$", gsStr2Sql(sCreateProspect_ProspectSalutation), True)
                    sSQL = Replace(sSQL, "$11$", gsStr2Sql(sContactSalutation), True)
                    sSQL = Replace(sSQL, "$12$", gsStr2Sql(sPosition), True)
                    sSQL = Replace(sSQL, "$13$", gsStr2Sql(sDepartment), True)
                    sSQL = Replace(sSQL, "$14$", gsStr2Sql(sContactGroup), True)
                    sSQL = Replace(sSQL, "$15$", gsStr2Sql(sContactFaxNr), True)
                    sSQL = Replace(sSQL, "$16$", gsStr2Sql(sPositionText), True)
                    sSQL = Replace(sSQL, "$17$", gsStr2Sql(sMobile), True)
                    sSQL = Replace(sSQL, "$18$", gsStr2Sql(sFormOfAddress), True)
                    sSQL = Replace(sSQL, "$19$", gsStr2Sql(sCreateProspect_ContactName), True)

                    sSQL = Replace(sSQL, "$20$", gsDateTime2Sql(Date.Now), True)
                    sSQL = Replace(sSQL, "$21$", gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentUser), True)

                    Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                    ' The same memo is written to both MemoText and Comment of the contact.
                    Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdContacts", "MemoText", sCreateProspect_Memo, "ContactID=" & CStr(lContactID))
                    Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdContacts", "Comment", sCreateProspect_Memo, "ContactID=" & CStr(lContactID))

                End If
            End If

            ' *** Save Campaign entry ***

            If Not lCampaignID = 0 Then

                ' A participant row is keyed by event, address and contact; lContactID may be 0
                ' when no contact exists.
                If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdCRMEventParticipants", "CRMEventID=" & gsCStr(lCampaignID) & " AND CRMAddressID=" & CStr(lCreateProspect_AddressID) & " AND CRMContactID=" & gsCStr(lContactID), wfEnumDataSources.wfDataSourceData) Then

                    sSQL = "INSERT tdCRMEventParticipants(CRMEventID,CRMAddressID,CRMContactID,Participated) Values($1$,$2$,$3$,-1)"

                    sSQL = Replace(sSQL, "$1$", lCampaignID, True)
                    sSQL = Replace(sSQL, "$2$", lCreateProspect_AddressID, True)
                    sSQL = Replace(sSQL, "$3$", lContactID, True)

                    Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                End If
            End If

            ' *** Check Newsletter ***
            If bCreateProspect_Newsletter Then
                ' Subscribing adds the address, with ContactID 0, to every newsletter that has
                ' CMSEnabled=-1.
                oRS = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdNewsletter", "CMSEnabled=-1", "", "", wfEnumDataSources.wfDataSourceData)

                Do While Not oRS.EOF

                    If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdNewsletterReceivers", "NewsletterID=" & oRS.Item("NewsletterID").sValue & " AND AddressID=" & gsCStr(lCreateProspect_AddressID) & " AND ContactID=0", wfEnumDataSources.wfDataSourceData) Then

                        sSQL = "INSERT tdNewsletterReceivers(NewsletterID,AddressID,ContactID) VALUES($1$,$2$,0)"
                        sSQL = Replace(sSQL, "$1$", oRS.Item("NewsletterID").lValue, True)
                        sSQL = Replace(sSQL, "$2$", lCreateProspect_AddressID, True)
                        ' A failed insert for one newsletter is ignored, so the remaining
                        ' newsletters are still processed.
                        Try
                            Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                        Catch ex As Exception

                        End Try

                    End If

                    oRS.MoveNext()
                Loop
            End If

            ' *** Check No Newsletter ***
            If bCreateProspect_NoNewsletter Then
                ' The opt-out flag is set on the address and, when one exists, on the contact.
                Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdAddresses", "NoNewsletters=-1", "AddressID=" & lCreateProspect_AddressID)

                If Not lContactID = 0 Then
                    Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdContacts", "NoNewsletters=-1", "ContactID=" & CStr(lContactID))
                End If
            End If

            ' From here on the page shows the form as saved, even if later steps such as the mail
            ' fail.
            oInfo.oCMSInfos.Prop("FormMode_" & wfMySiteTypeClassID) = wfEnumSiteClassModeID.wfSiteClassModeIDCreated


            ' *** Put Mail into MailList ***
            If Not sConfirmationMail = "" Then

                ' The notification goes to the configured EMail address, not to the prospect.
                sMailText = ""

                ' *** Get Subject ***
                If sMailSubject = "" Then
                    ' Without a configured subject, a fixed text is translated. A configured
                    ' subject is translated too and may contain named placeholders that are filled
                    ' below.
                    sSubject = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, "CMS meldet: neuer Interessent", oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))
                Else
                    sSubject = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sMailSubject, oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))
                End If

                ' When there is no general memo, the mail's memo line uses the contact memo field,
                ' or failing that the contact description field.
                If sCreateProspect_Memo = "" Then
                    ' *** Zusatztext für den mail ***

                    Try
                        sFieldParameter = CType(oInfo.colFormParameter.Item("txtProspectContactMemo"), ASPCMSParameter)
                        sMailText = sFieldParameter.sFirstValue
                    Catch ex As Exception
                        sMailText = ""
                    End Try

                    If sMailText = "" Then
                        Try
                            sFieldParameter = CType(oInfo.colFormParameter.Item("txtProspectContactDesc"), ASPCMSParameter)
                            sMailText = sFieldParameter.sFirstValue
                        Catch ex As Exception
                            sMailText = ""
                        End Try

                    End If

                End If

                ' The body template is translated as a whole, placeholders included, and filled
                ' afterwards; numbered placeholders let a translation reorder the lines.
                sBody = "Es wurde folgender Interessent neu angelegt:"
                sBody = sBody & vbCrLf() & "Interessentennummer:$1$"
                sBody = sBody & vbCrLf() & "Name1:$2$"
                sBody = sBody & vbCrLf() & "Name2:$3$"
                sBody = sBody & vbCrLf() & "Strasse:$4$"
                sBody = sBody & vbCrLf() & "PLZ:$5$"
                sBody = sBody & vbCrLf() & "Stadt:$6$"
                sBody = sBody & vbCrLf() & "Land:$14$"
                sBody = sBody & vbCrLf() & "Telefon:$7$"
                sBody = sBody & vbCrLf() & "Fax:$15$"
                sBody = sBody & vbCrLf() & "EMail:$8$"
                sBody = sBody & vbCrLf() & "Homepage:$9$"
                sBody = sBody & vbCrLf() & "Vorname:$10$"
                sBody = sBody & vbCrLf() & "Nachname:$11$"
                sBody = sBody & vbCrLf() & "Newsletter:$12$"
                sBody = sBody & vbCrLf() & "Memo:$13$"

                sBody = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sBody, oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))

                ' sProspectNumber may hold the address number when the contact step ran without a
                ' prospect number.
                sBody = Replace(sBody, "$1$", sProspectNumber, True)
                sBody = Replace(sBody, "$2$", sCreateProspect_Name1, True)
                sBody = Replace(sBody, "$3$", sCreateProspect_Name2, True)

                sBody = Replace(sBody, "$4$", sCreateProspect_Street, True)
                sBody = Replace(sBody, "$5$", sCreateProspect_PostalCode, True)
                sBody = Replace(sBody, "$6$", sCreateProspect_City, True)
                sBody = Replace(sBody, "$7$", sCreateProspect_Phone, True)
                sBody = Replace(sBody, "$8$", sCreateProspect_EMail, True)
                sBody = Replace(sBody, "$9$", sCreateProspect_HomePage, True)
                sBody = Replace(sBody, "$10$", sCreateProspect_FirstName, True)
                sBody = Replace(sBody, "$11$", sCreateProspect_LastName, True)
                ' The newsletter line shows the translated "Ja" or "Nein".
                sBody = Replace(sBody, "$12$", Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, IIf(bCreateProspect_Newsletter, "Ja", "Nein"), oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID))), True)

                If Not sCreateProspect_Memo = "" Then
                    sBody = Replace(sBody, "$13$", sCreateProspect_Memo, True)
                Else
                    sBody = Replace(sBody, "$13$", sMailText, True)
                End If

                sBody = Replace(sBody, "$14$", sCreateProspect_Country, True)

                sBody = Replace(sBody, "$15$", sCreateProspect_FaxNr, True)

                ' The reference text is empty unless a logged-in account registered another
                ' address.
                sBody = sBody & vbCrLf() & vbCrLf() & sReferenceText

                ' *** Translate EMailtext ***
                sSubject = Replace(sSubject, "$Interessentennummer$", sProspectNumber, True)
                ' Subject placeholders use the German names of the body labels, such as "$Name1$"
                ' or "$Stadt$"; "$13$" takes the memo.
                sSubject = Replace(sSubject, "$Name1$", sCreateProspect_Name1, True)
                sSubject = Replace(sSubject, "$Name2$", sCreateProspect_Name2, True)
                sSubject = Replace(sSubject, "$Strasse$", sCreateProspect_Street, True)
                sSubject = Replace(sSubject, "$PLZ$", sCreateProspect_PostalCode, True)
                sSubject = Replace(sSubject, "$Stadt$", sCreateProspect_City, True)
                sSubject = Replace(sSubject, "$Telefon$", sCreateProspect_Phone, True)
                sSubject = Replace(sSubject, "$EMail$", sCreateProspect_EMail, True)
                sSubject = Replace(sSubject, "$Homepage$", sCreateProspect_HomePage, True)
                sSubject = Replace(sSubject, "$Vorname$", sCreateProspect_FirstName, True)
                sSubject = Replace(sSubject, "$Nachname$", sCreateProspect_LastName, True)
                sSubject = Replace(sSubject, "$Newsletter$", Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, IIf(bCreateProspect_Newsletter, "Ja", "Nein"), oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID))), True)

                If Not sCreateProspect_Memo = "" Then
                    sSubject = Replace(sSubject, "$13$", sCreateProspect_Memo, True)
                Else
                    sSubject = Replace(sSubject, "$13$", sMailText, True)
                End If

                sSubject = Replace(sSubject, "$Country$", sCreateProspect_Country, True)
                sSubject = Replace(sSubject, "$FaxNr$", sCreateProspect_FaxNr, True)

                ' The subject is cut to 255 characters after all replacements.
                sSubject = Left(sSubject, 255)

                ' *** Now send mail ***

                Try
                    lDataBaseID = 0
                    lMailID = 0

                    ' The mail is queued with gbSaveMail, using the EMail_Support setting and the
                    ' configured address. A False result logs and returns False, which skips the
                    ' task, sales contact, lead, login and after-event steps; the rows written
                    ' above stay in place.
                    If Not BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oInfo.oClientInfo, lDataBaseID, lMailID, Sys.Main.Settings.gsGetSetting(oInfo.oClientInfo, "EMail_Support", ""), sConfirmationMail, String.Empty, String.Empty, sSubject, sBody, 1, True) Then
                        oInfo.oClientInfo.LogSysEvent("Fehler bei Portal Interessentenanlage - Mail versenden")
                        Return False
                    End If

                Catch ex As Exception
                    ' An exception while saving the mail is only logged, and processing continues.
                    oInfo.oClientInfo.LogSysEvent("Fehler bei Portal Interessentenanlage - Mail versenden:" & ex.Message)

                End Try

            End If

            ' *** Add ActivityList ***

            If bActionInfo Or bActionGetDate Or bActionCallback And Not sTaskUser = "" Then

                ' And binds tighter than Or, so this block runs when info or get-date is ticked,
                ' or when callback is ticked and a task user is configured.
                Try
                    ' A posted non-empty task user replaces the configured one.
                    sFieldParameter = CType(oInfo.colFormParameter.Item("cboTaskUser"), ASPCMSParameter)
                    If Not sFieldParameter.sFirstValue = "" Then
                        sTaskUser = sFieldParameter.sFirstValue
                    End If
                Catch ex As Exception
                End Try

                ' The task text joins the texts of the ticked boxes with " - ": info text "Call"
                ' and get-date text "Date" give "Call - Date".
                If bActionInfo Then sTaskText = sActionText
                If bActionCallback Then
                    If Not sTaskText = "" Then sTaskText = sTaskText & " - "
                    sTaskText = sTaskText & sContactText
                End If
                If bActionGetDate Then
                    If Not sTaskText = "" Then sTaskText = sTaskText & " - "
                    sTaskText = sTaskText & sContactDesc
                End If


                ' A translated placeholder description is used when no configured text applies.
                If sTaskText = "" Then sTaskText = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, "Aufgabenbezeichnung nicht definiert", oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.TranslationCategoryAttributes, CStr(lSiteTypeID)))

                ' TaskCommand points at the prospect as "Prospects;" plus its id, e.g.
                ' "Prospects;57"; the id is 0 when no prospect exists.
                sSQL = "INSERT tsTasks(TaskID,TaskDesc,UserName,CreatorName,TaskDate,TaskType,TaskCommand,TaskCycle) Values($1$,$2$,$3$,$4$,$5$,2,$6$,0)"
                Dim lTaskID As Integer = Sys.Data.RecordID.glGetNextRecordID(oInfo.oClientInfo, "tsTasks")
                sSQL = Replace(sSQL, "$1$", lTaskID, True)
                ' The description is cut to 200 characters.
                sSQL = Replace(sSQL, "$2$", gsStr2Sql(Left(sTaskText, 200)), True)

                sSQL = Replace(sSQL, "$3$", gsStr2Sql(sTaskUser), True)

                If sCreateProspect_AccountNumber = "" Then
                    sSQL = Replace(sSQL, "$4$", gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentUser), True)
                Else
                    sSQL = Replace(sSQL, "$4$", gsStr2Sql(sCreateProspect_AccountNumber), True)
                End If

                ' The task date is now, formatted with the False option of gsDateTime2Sql.
                sSQL = Replace(sSQL, "$5$", gsDateTime2Sql(Date.Now, False), True)
                sSQL = Replace(sSQL, "$6$", gsStr2Sql("Prospects;" & CStr(lProspectID)), True)

                Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
            End If

            If bCreateSalesContact Then
                ' glCreateSalesContact uses the configured or posted contact type, topic,
                ' description and result, dated with the client's booking date.
                lSalesContactID = BusinessTasks.CRM.Marketing.Activities.glCreateSalesContact(oInfo.oClientInfo, lCreateProspect_AddressID, lCreateProspect_ContactType, lCreateProspect_ContactTopic, sCreateProspect_ContactDesc, lCreateProspect_ContactResult, oInfo.oClientInfo.oClientProperties.dtBookingDate, 0)

                ' User and campaign are set on the new sales contact afterwards by separate
                ' updates.
                If Not sCreateProspect_AccountNumber = "" Then
                    Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdSalesContacts", "Username=" & gsStr2Sql(sCreateProspect_AccountNumber), "ContactID=" & lSalesContactID)
                End If

                If Not lCampaignID = 0 Then
                    Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdSalesContacts", "CRMEvent=" & lCampaignID, "ContactID=" & lSalesContactID)

                End If
                ' Contact text and memo are written as memo fields after the sales contact is
                ' created.
                Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdSalesContacts", "ContactDescText", sCreateProspect_ContactText, "ContactID=" & lSalesContactID)
                Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdSalesContacts", "MemoText", sCreateProspect_ContactMemo, "ContactID=" & lSalesContactID)
            End If

            ' *** Create Lead Entry ***
            If Not sLeadDescription = "" And Not lLeadSource = 0 Then

                ' The lead gets the next tdLeads id and a number from the "Leads" range; LeadState
                ' is written as 0 and both dates are today.
                lLeadID = Sys.Data.RecordID.glGetNextRecordID(oInfo.oClientInfo, "tdLeads")

                sLeadNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oInfo.oClientInfo, "*", "Leads")

                sSQL = "INSERT tdLeads(LeadID,LeadNumber,LeadDesc,LeadSource,LeadState,AddressID,FirstContactDate,CreationUser,CreationDate) Values($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"
                sSQL = Replace(sSQL, "$1$", lLeadID, True)
                sSQL = Replace(sSQL, "$2$", gsStr2Sql(sLeadNumber), True)
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(sLeadDescription), True)
                sSQL = Replace(sSQL, "$4$", lLeadSource, True)
                sSQL = Replace(sSQL, "$5$", 0, True)
                sSQL = Replace(sSQL, "$6$", lCreateProspect_AddressID, True)
                sSQL = Replace(sSQL, "$7$", gsDate2Sql(Date.Today), True)
                sSQL = Replace(sSQL, "$8$", gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentUser), True)
                sSQL = Replace(sSQL, "$9$", gsDate2Sql(Date.Today), True)

                Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

            End If

            ' A configured mail sequence receives the address together with the contact, which may
            ' be 0.
            If Not lMailSequenceID = 0 Then BusinessTasks.CRM.Marketing.MailSequence.glAddAddress(oInfo.oClientInfo, lMailSequenceID, lCreateProspect_AddressID, lContactID)

            ' The configured catalog wins; the permission group chosen in the form is only the
            ' fallback.
            If lUserCatalogID = 0 Then lUserCatalogID = lCreateProspect_InputUserCatalog

            ' Portal access is set up only when a catalog is known: CMS flags, portal user rows,
            ' catalog membership and login.
            If Not lUserCatalogID = 0 Then

                Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdAddresses", "CMSEntry=-1", "AddressID=" & lCreateProspect_AddressID)
                If Not lContactID = 0 Then
                    Sys.Data.DataMethods2.glDBUpdate(oInfo.oClientInfo, "tdContacts", "CMSEntry=-1", "AddressID=" & lCreateProspect_AddressID & " AND ContactID=" & lContactID)
                End If

                ' The address becomes a portal user with account type 1000. Errors are swallowed
                ' so the rest of the setup continues.
                Try
                    If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdCMSUsers", "CMSAccount=" & gsCStr(lCreateProspect_AddressID) & " AND CMSAccountType=1000", wfEnumDataSources.wfDataSourceData) Then
                        sSQL = "INSERT tdCMSUsers(CMSAccount,CMSAccountType) VALUES($1$,$2$)"
                        sSQL = Replace(sSQL, "$1$", lCreateProspect_AddressID, True)
                        sSQL = Replace(sSQL, "$2$", 1000, True)
                        Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                    End If
                Catch ex As Exception

                End Try

                If lContactID <> 0 Then

                    ' The contact becomes a portal user with account type 1050, inserted only
                    ' once.
                    If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdCMSUsers", "CMSAccount=" & gsCStr(lContactID) & " AND CMSAccountType=1050", wfEnumDataSources.wfDataSourceData) Then
                        Try
                            sSQL = "INSERT tdCMSUsers(CMSAccount,CMSAccountType) VALUES($1$,$2$)"
                            sSQL = Replace(sSQL, "$1$", lContactID, True)
                            sSQL = Replace(sSQL, "$2$", 1050, True) 'PDW Benutzer
                            Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                        Catch ex As Exception

                        End Try

                    End If
                End If

                Try
                    ' Catalog membership is added once for the address and once for the contact,
                    ' each with its own account type.
                    If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdCMSUserCatalogMembers", "CatalogID=" & gsCStr(lUserCatalogID) & " AND AccountID=" & gsCStr(lCreateProspect_AddressID) & " AND AccountType=1000", wfEnumDataSources.wfDataSourceData) Then
                        sSQL = "INSERT tdCMSUserCatalogMembers(CatalogID,AccountID,AccountType) VALUES($1$,$2$,$3$)"
                        sSQL = Replace(sSQL, "$1$", lUserCatalogID, True)
                        sSQL = Replace(sSQL, "$2$", lCreateProspect_AddressID, True)
                        sSQL = Replace(sSQL, "$3$", 1000, True)
                        Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                    End If
                Catch ex As Exception

                End Try

                If Not lContactID = 0 Then
                    Try
                        If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "*", "tdCMSUserCatalogMembers", "CatalogID=" & gsCStr(lUserCatalogID) & " AND AccountID=" & gsCStr(lContactID) & " AND AccountType=1050", wfEnumDataSources.wfDataSourceData) Then
                            sSQL = "INSERT tdCMSUserCatalogMembers(CatalogID,AccountID,AccountType) VALUES($1$,$2$,$3$)"
                            sSQL = Replace(sSQL, "$1$", lUserCatalogID, True)
                            sSQL = Replace(sSQL, "$2$", lContactID, True)
                            sSQL = Replace(sSQL, "$3$", 1050, True) 'PDW Benutzer
                            Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                        End If
                    Catch ex As Exception

                    End Try
                End If

                ' Login mode 0 is treated as 1000. Mode 1100 logs in with the customer number;
                ' every other mode uses the address number. sAddressNumber is filled only by the
                ' insert and duplicate paths.
                If lLoginMode = 0 Then lLoginMode = 1000

                Select Case lLoginMode
                    Case 1100
                        sLoginAccount = sCustomerNumber
                    Case Else
                        sLoginAccount = sAddressNumber

                End Select

                ' An entered password is stored for the address; otherwise the stored one is read,
                ' so the automatic login still works.
                If sCreateProspect_Password.Length > 0 Then
                    oLogin.gbSetPWD(oInfo.oClientInfo, 1000, lCreateProspect_AddressID, sCreateProspect_Password)
                    sPassword = sCreateProspect_Password
                Else
                    sPassword = CMSAddInLogin.Login.gsGetDBPWD(oInfo, lCreateProspect_AddressID, 1000)
                End If

                ' After-event handlers receive the password in the hosting object.
                oDynHosting.Prop("Password") = sPassword

                ' The new user is logged in right away with account, e-mail and password.
                oLogin.gbLogin(oInfo, sLoginAccount, sCreateProspect_EMail, sPassword)
                If bSetCookie Then
                    oLogin.gSetCookieInfo(oInfo, sLoginAccount, sPassword, sCreateProspect_EMail, True)
                End If

                ' *** Send PDW ***
                If bSendInvitationPDW Then
                    ' The result of sending the password mail is not used; the save continues
                    ' either way.
                    If Not oLogin.gbSendPWD(oInfo, 1000, lCreateProspect_AddressID, CMSAddInLogin.Login.wfEnumEMailStatus.wfEMailStatusNew) Then
                    End If
                End If
            End If

            ' Hosting values for the after event; UserTitle and UserProfession stay empty in this
            ' method.
            oDynHosting.Prop("UserEmail") = sCreateProspect_EMail
            oDynHosting.Prop("UserCompany") = sCreateProspect_Name1
            oDynHosting.Prop("UserTitle") = sUserTitle
            oDynHosting.Prop("UserProfession") = sProfession
            oDynHosting.Prop("UserFirstName") = sCreateProspect_FirstName
            oDynHosting.Prop("UserLastName") = sCreateProspect_LastName

            oDynHosting.Prop("UserStreet") = sCreateProspect_Street
            oDynHosting.Prop("UserPostalCode") = sCreateProspect_PostalCode
            oDynHosting.Prop("UserCity") = sCreateProspect_City
            oDynHosting.Prop("UserCountry") = sCreateProspect_Country
            oDynHosting.Prop("UserTelephone") = sCreateProspect_Phone
            oDynHosting.Prop("UserWebsite") = sCreateProspect_HomePage
            oDynHosting.Prop("UserIndustrySectorID") = sCreateProspect_AddrIndustrySector
            oDynHosting.Prop("UserWhoPointedTo") = sCreateProspect_UserPointed
            ' glCInt of a Boolean gives -1 or 0.
            oDynHosting.Prop("UserNewsletter") = glCInt(bCreateProspect_Newsletter)
            oDynHosting.Prop("UserHTMLFormat") = lCreateProspect_UserNewsletterFormat
            oDynHosting.Prop("UserLanguage") = oInfo.sLanguage


            ' *** Raise Event ***

            sError = String.Empty
            ' The parameter object from the before event is reused; it is cleared first so
            ' "Cancel" is not passed again.
            oParams.gbClear()
            oParams.Prop("Config") = oSiteConfig
            oParams.Prop("CMSInfo") = oInfo
            oParams.Prop("UseDouble") = bProcessingError
            oParams.Prop("Address") = oDynCompare1
            oParams.Prop("Hosting") = oDynHosting

            ' If the after event fails, everything stays saved, but the error is shown in the form
            ' and the redirect is skipped.
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "Prospects", CStr(lSiteTypeID), oParams, sError) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sError, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject Prospects:" & sError)
                oInfo.oCMSInfos.Prop("CreateProspect_ErrorText") = sError
                Return True
            End If

            ' Cleared so the objects handed to event handlers do not keep their values.
            oDynCompare1.gbClear()
            oDynHosting.gbClear()
            oParams.gbClear()

            oSiteConfig.Close()

            ' A successful save leaves no error text behind.
            oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ErrorText")

            ' Redirect to the configured target; both ids are applied when either is nonzero.
            If Not lTargetSiteID = 0 Or Not lTargetSiteGroupID = 0 Then
                oInfo.lSiteID = lTargetSiteID
                oInfo.lGroupID = lTargetSiteGroupID
                oInfo.lCurrentSiteID = oInfo.lSiteID
                oInfo.lCurrentGroupID = oInfo.lGroupID

            End If

            Return True

        Catch ex As Exception
            ' Any exception is logged with its message, and the method falls through to return
            ' False.
            oInfo.oClientInfo.LogSysEvent("Fehler bei Portal Interessentenanlage:" & ex.Message)

        Finally
            ' Runs on every exit, including the early validation returns.
            If Not oSiteConfig Is Nothing Then
                oSiteConfig.Close()
                oSiteConfig = Nothing
            End If
        End Try

        Return False

    End Function

#Region "Private functions"
    ''' <summary>
    ''' Removes every "CreateProspect_" value the save writes, plus the attribute values and the
    ''' checkbox flags, then sets the form mode back to NotCreated. Always returns True.
    ''' </summary>
    Private Function mbResetCache(ByRef oInfo As ASPCMSInfo) As Boolean
        'CreateProspect Parameter:
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Name1")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Name2")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Phone")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_EMail")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Street")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_PostalCode")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_City")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_HomePage")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_FirstName")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_LastName")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Memo")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Newsletter")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_Country")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_FaxNr")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_EUVATNumber")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactTitle")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_AddrTitle")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_AddressID")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_AddrIndustrySector")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_UserNewsletterFormat")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_UserPointed")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ErrorText")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_MarketingAttribute")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactType")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactTopic")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactDesc")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactResult")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactText")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ContactMemo")

        ' *** Reset Attributes ***

        Dim oRS As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "tdAttributes.AttributeName", _
                                                          "tdAttributes inner join tdAttributeTargets on tdAttributes.AttributeName = tdAttributeTargets.AttributeName", _
                                                          "AttributeEntity=1000", "", "", wfEnumDataSources.wfDataSourceData)

        ' The attribute keys are rebuilt from the attributes that target entity 1000, matching the
        ' "CreateProspect_" names the save created from "Attr_" fields.
        Do Until oRS.EOF
            oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_" & oRS.Item("AttributeName").sValue)
            oRS.MoveNext()
        Loop

        oRS.Close()
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ActionInfo")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ActionCallback")
        oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ActionGetDate")

        ' NotCreated lets the page show an empty, unsaved form.
        oInfo.oCMSInfos.Prop("FormMode_" & wfMySiteTypeClassID) = wfEnumSiteClassModeID.wfSiteClassModeIDNotCreated

        Return True

    End Function

    ''' <summary>
    ''' Writes the passed values into CMS info under fixed "CreateProspect_" keys so the page can
    ''' render them; it has no other effect and always returns True. Callers pass the prospect
    ''' salutation as sContactTitle, so it is stored as "CreateProspect_ContactTitle".
    ''' </summary>
    Private Shared Function gbSetCMSInfoAddress(ByRef oInfo As ASPCMSInfo, _
                                     ByVal lAddressID As Integer, _
                                     ByVal sName1 As String, _
                                     ByVal sName2 As String, _
                                     ByVal sPhoneNr As String, _
                                     ByVal sEMail As String, _
                                     ByVal sStreet As String, _
                                     ByVal sPostalCode As String, _
                                     ByVal sCity As String, _
                                     ByVal sHomePage As String, _
                                     ByVal sFirstName As String, _
                                     ByVal sLastName As String, _
                                     ByVal sMemo As String, _
                                     ByVal sCountry As String, _
                                     ByVal sFaxNr As String, _
                                     ByVal sEUVATNumber As String, _
                                     ByVal sContactTitle As String, _
                                     ByVal sAddrTitle As String, _
                                     ByVal sAddrIndustrySector As String, _
                                     ByVal lUserNewsletterFormat As Integer, _
                                     ByVal sUserPointed As String, _
                                     ByVal sMarketingAttribute As String, _
                                     ByVal sStreet2 As String, _
                                     ByVal lContactType As Integer, _
                                     ByVal lContactTopic As Integer, _
                                     ByVal sContactDesc As String, _
                                     ByVal lContactResult As Integer, _
                                     ByVal sContactText As String, _
                                     ByVal sContactMemo As String) As Boolean

        oInfo.oCMSInfos.Prop("CreateProspect_AddressID") = lAddressID

        oInfo.oCMSInfos.Prop("CreateProspect_Name1") = sName1
        oInfo.oCMSInfos.Prop("CreateProspect_Name2") = sName2
        oInfo.oCMSInfos.Prop("CreateProspect_Phone") = sPhoneNr
        oInfo.oCMSInfos.Prop("CreateProspect_EMail") = sEMail
        oInfo.oCMSInfos.Prop("CreateProspect_Street") = sStreet
        oInfo.oCMSInfos.Prop("CreateProspect_Street2") = sStreet2
        oInfo.oCMSInfos.Prop("CreateProspect_PostalCode") = sPostalCode
        oInfo.oCMSInfos.Prop("CreateProspect_City") = sCity
        oInfo.oCMSInfos.Prop("CreateProspect_HomePage") = sHomePage
        oInfo.oCMSInfos.Prop("CreateProspect_FirstName") = sFirstName
        oInfo.oCMSInfos.Prop("CreateProspect_LastName") = sLastName
        oInfo.oCMSInfos.Prop("CreateProspect_Memo") = sMemo
        oInfo.oCMSInfos.Prop("CreateProspect_Country") = sCountry
        oInfo.oCMSInfos.Prop("CreateProspect_FaxNr") = sFaxNr
        oInfo.oCMSInfos.Prop("CreateProspect_EUVATNumber") = sEUVATNumber
        oInfo.oCMSInfos.Prop("CreateProspect_ContactTitle") = sContactTitle
        oInfo.oCMSInfos.Prop("CreateProspect_AddrTitle") = sAddrTitle
        oInfo.oCMSInfos.Prop("CreateProspect_AddrIndustrySector") = sAddrIndustrySector

        oInfo.oCMSInfos.Prop("CreateProspect_UserNewsletterFormat") = lUserNewsletterFormat
        oInfo.oCMSInfos.Prop("CreateProspect_UserPointed") = sUserPointed
        oInfo.oCMSInfos.Prop("CreateProspect_MarketingAttribute") = sMarketingAttribute

        oInfo.oCMSInfos.Prop("CreateProspect_ContactType") = lContactType
        oInfo.oCMSInfos.Prop("CreateProspect_ContactTopic") = lContactTopic
        oInfo.oCMSInfos.Prop("CreateProspect_ContactDesc") = sContactDesc
        oInfo.oCMSInfos.Prop("CreateProspect_ContactResult") = lContactResult
        oInfo.oCMSInfos.Prop("CreateProspect_ContactText") = sContactText
        oInfo.oCMSInfos.Prop("CreateProspect_ContactMemo") = sContactMemo

        Return True

    End Function

#End Region

#End Region

#Region "Init Site Type"
    ''' <summary>
    ''' Reads the configured init status for the site type. When the address id in that status
    ''' differs from the cached "CreateProspect_AddressID", the cache is refilled from tdAddresses,
    ''' with EUVATNumber from tdCustomers. When the status holds no address, the cache is cleared
    ''' instead. Always returns True.
    ''' </summary>
    Public Function gbInitSiteType(ByVal oCMSInfo As Object, ByVal lSiteTypeID As Integer) As Boolean Implements dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddinInit.gbInitSiteType
        Dim oInfo As ASPCMSInfo
        Dim lStatusID As Integer
        Dim lContactID As Integer
        Dim oRS As Sys.Data.Recordset

        oInfo = CType(oCMSInfo, ASPCMSInfo)

        'prüfen ob ein neuer Kontakt am Start gesetzt wurde
        lStatusID = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "InitAddressStatusID", "tdCMSSiteTypeCreateProspects", "SiteTypeID=" & lSiteTypeID, 0, wfEnumDataSources.wfDataSourceData)
        ' No init status is configured, so the cache is left untouched.
        If lStatusID > 0 Then
            lContactID = ASPCMSFunctions.glStatusGetValue(oInfo, lStatusID)

            'nur wenn ein anderer Kontakt angelegt wurde neu verarbeiten
            If lContactID <> oInfo.oCMSInfos.lProp("CreateProspect_AddressID", 0) Then
                oInfo.oCMSInfos.gbRemoveProperty("CreateProspect_ErrorText")

                If lContactID > 0 Then
                    oRS = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "tdAddresses.*,tdCustomers.EUVATNumber", "tdAddresses LEFT JOIN tdCustomers ON tdAddresses.AddressID=tdCustomers.AddressID", "tdAddresses.AddressID=" & lContactID, "", "", wfEnumDataSources.wfDataSourceData)
                    If Not oRS.EOF Then
                        ' Person fields, sector, newsletter format, referrer and all contact
                        ' values are reset to empty or 0.
                        Call gbSetCMSInfoAddress(oInfo, lContactID, oRS.Item("Name1").sValue, oRS.Item("Name2").sValue, oRS.Item("PhoneNr").sValue, oRS.Item("EMail").sValue, oRS.Item("Street").sValue, oRS.Item("PostalCode").sValue, oRS.Item("City").sValue, oRS.Item("Homepage").sValue, String.Empty, String.Empty, String.Empty, oRS.Item("Country").sValue, oRS.Item("FaxNr").sValue, oRS.Item("EUVATNumber").sValue, String.Empty, oRS.Item("AddrTitle").sValue, String.Empty, 0, String.Empty, oRS.Item("MarketingAttribute").sValue, oRS.Item("Street2").sValue, 0, 0, "", 0, "", "")
                    End If
                    oRS.Close()
                Else
                    ' A status value of 0 or less means no address is preselected, so the whole
                    ' cache is cleared.
                    Call mbResetCache(oInfo)
                End If

            End If
        End If

        Return True

    End Function
#End Region

#Region "Populate Atrributes"

    ''' <summary>
    ''' Stores "Attr_" values in the tdAttributeValues row whose EntityID is 1000 and whose RecordID
    ''' is the address id. It makes sure that row exists, builds one UPDATE from the column list of
    ''' an empty recordset, then rewrites the long-text types with gbUpdateMemo. Always returns
    ''' True.
    ''' </summary>
    Private Shared Function mbUpdateAttributeFields(ByVal oInfo As ASPCMSInfo, ByVal lAddressID As Integer, ByVal oDynValues As Sys.Tools.DynamicObject) As Boolean
        Dim oActionProp As Sys.Tools.DynamicObjectProperty

        If oDynValues.lPropertyCount > 0 Then
            ' *** Check ob mindestens ein Attribut belegt wurde ***
            Dim bFound As Boolean = False
            For Each oActionProp In oDynValues
                ' Scanning stops at the first attribute; without any attribute nothing is written.
                If Left(oActionProp.sName, 5) = "Attr_" Then bFound = True : Exit For
            Next

            If bFound Then
                Dim sSQLFields As String = String.Empty
                Dim sSQLValues As String = String.Empty
                Dim sSQL As String = String.Empty

                'Sichern, dass zu dieser Adresse ein Attributdatensatz existiert
                If Not Sys.Data.DataMethods.gbDBExists(oInfo.oClientInfo, "RecordID", "tdAttributeValues", "EntityID=1000 AND RecordID=" & lAddressID, wfEnumDataSources.wfDataSourceData) Then
                    ' The row is created first so the UPDATE below has a target.
                    sSQL = "INSERT tdAttributeValues(RecordID,EntityID" & sSQLFields & ") VALUES(" & lAddressID & ",1000" & sSQLValues & ")"
                    Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)
                End If

                ' "1=2" returns only the column layout, which is used to match property names to
                ' columns; no key column is passed.
                Dim oPropertyRS As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdAttributeValues", "1=2", "", "", wfEnumDataSources.wfDataSourceData)
                sSQL = String.Empty
                Call Sys.Data.DynamicObjectTools.gbBuildUpdateExpression(oInfo.oClientInfo, oDynValues, oPropertyRS, String.Empty, sSQL)
                Sys.Data.DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdAttributeValues SET " & sSQL & " WHERE RecordID=" & lAddressID & " AND EntityID=1000")

                For Each oActionProp In oDynValues

                    If Left(oActionProp.sName, 5) = "Attr_" Then

                        sSQLFields = sSQLFields & oActionProp.sName

                        Dim lType As wfEnumAttributeTypes

                        ' Each attribute's type is looked up by its full name in tdAttributes; an
                        ' unknown name gives 0, the plain text type.
                        lType = CType(Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "AttributeType", "tdAttributes", "AttributeName=" & gsStr2Sql(oActionProp.sName), 0, wfEnumDataSources.wfDataSourceData), wfEnumAttributeTypes)

                        ' Long-text types are written again as memo through gbUpdateMemo after the
                        ' UPDATE.
                        Select Case lType
                            Case wfEnumAttributeTypes.wfAttributeTypesTextLong
                                Call Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdAttributeValues", oActionProp.sName, CStr(oActionProp.vntValue), "RecordID=" & lAddressID & " AND EntityID=1000")
                            Case wfEnumAttributeTypes.wfAttributeTypesTextLongEdit
                                Call Sys.Data.DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdAttributeValues", oActionProp.sName, CStr(oActionProp.vntValue), "RecordID=" & lAddressID & " AND EntityID=1000")
                        End Select


                    End If
                Next
            End If
        End If

        Return True
    End Function
#End Region

#Region "Status Fields"
    ''' <summary>
    ''' Copies posted form values into status values, driven by the StatusFields XML of the site
    ''' type:
    ''' &lt;StatusFields&gt;&lt;Item&gt;&lt;StatusField&gt;name&lt;/StatusField&gt;&lt;StatusID&gt;id&lt;/StatusID&gt;&lt;/Item&gt;&lt;/StatusFields&gt;.
    ''' Returns False only when that XML cannot be parsed; every other case returns True.
    ''' </summary>
    Private Function mbProcessStatusFields(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim sField As String = String.Empty
        Dim lLayoutID As Integer = 0
        Dim lSiteTypeID As Integer = 0
        Dim oFieldParameter As ASPCMSParameter = Nothing
        Dim oItemNode As Sys.Xml.XmlNode = Nothing

        Try
            ' Same layout lookup as in mbCreateProspect; a missing parameter leaves the layout id
            ' at 0.
            oFieldParameter = CType(oInfo.colFormParameter.Item("FormSiteTypeClass" & wfMySiteTypeClassID), ASPCMSParameter)
        Catch ex As Exception

        End Try
        If Not oFieldParameter Is Nothing Then
            lLayoutID = glCInt(oFieldParameter.sFirstValue)
        End If
        oFieldParameter = Nothing

        lSiteTypeID = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)
        sField = Sys.Data.DataMethods.gsGetDBValue(oInfo.oClientInfo, "StatusFields", "tdCMSSiteTypeCreateProspects", "SiteTypeID=" & lSiteTypeID, "", wfEnumDataSources.wfDataSourceData)

        If sField.Length > 0 Then
            Dim oXml As New Sys.Xml.XmlDocument

            ' The parse reason is written to the system event log.
            If Not oXml.loadXML(sField) Then
                Call Sys.Tools.BasicFunctions.LogSysEvent("Fehler in mbProcessStatusFields: " & oXml.parseError.reason, "dorrador", Sys.Tools.wfEnumEventLogEntryTypes.Error, 0)
                Return False
            End If

            Dim sFieldName As String = String.Empty
            Dim lStatusFieldID As Integer = 0
            Dim sFieldValue As String = String.Empty

            If Not oXml.selectSingleNode("StatusFields") Is Nothing Then
                For Each oItemNode In oXml.selectSingleNode("StatusFields").childNodes
                    ' Only child nodes named Item are used; other nodes are ignored.
                    If oItemNode.nodeName = "Item" Then
                        sFieldName = oItemNode.selectSingleNode("StatusField").text
                        lStatusFieldID = glCInt(oItemNode.selectSingleNode("StatusID").text)

                        If sFieldName.Length > 0 Then
                            If Not oInfo.colFormParameter.Item(sFieldName) Is Nothing Then
                                sFieldValue = CType(oInfo.colFormParameter.Item(sFieldName), ASPCMSParameter).sFirstValue
                                ' A status id of 0 means the item names a field but no status, so
                                ' nothing is set.
                                If lStatusFieldID <> 0 Then Call ASPCMSFunctions.gbStatusSetValue(oInfo, lStatusFieldID, sFieldValue)
                            End If
                        End If
                    End If
                Next
            End If
            oXml = Nothing
        End If


        Return True
    End Function
#End Region

#End Region

End Class
