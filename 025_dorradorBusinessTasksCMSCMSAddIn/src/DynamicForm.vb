Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Base.MailTools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin

''' <summary>
''' Form add-in that keeps one editable record of a configured table in session properties.
''' gbInitSiteType loads the values into "TempDynForm_" properties before the page is built.
''' gbRunAction handles a request: it switches records, collects the posted values and validates
''' them on submit. It then saves, mails, redirects and raises events. Both methods read the same
''' tdCMSSiteTypeDynamicForms row and share state through oInfo.oCMSInfos and the status values for
''' PKStatusID and TempStatusID.
''' </summary>
Public Class DynamicForm
    Implements ICMSAddin, ICMSAddinInit

#Region " Konstanten "
    ''' <summary>
    ''' Appended to "FormSiteTypeClass" to build the form parameter key read in gbRunAction, so the
    ''' key is "FormSiteTypeClass19".
    ''' </summary>
    Const wfMySiteTypeClassID As Int16 = 19
#End Region

#Region " Addin Initialisierung "

    ''' <summary>
    ''' Picks one source for the form values, in this order. First, the serialized object in the
    ''' temp status, which gbRunAction writes on each request. Next, the table row whose key is held
    ''' in "Status_&lt;PKStatusID&gt;". Last, blank values for every column of the table. Each value
    ''' is written twice: under "TempDynForm_&lt;name&gt;" and under
    ''' "TempDynForm_&lt;SiteTypeID&gt;_&lt;name&gt;". The generic key therefore holds whatever the
    ''' last site type wrote, while the scoped key stays apart. Returns True without doing anything
    ''' when the site type has no configuration row.
    ''' </summary>
    Public Function gbInitSiteType(ByVal oCMSInfo As Object, ByVal lSiteTypeID As Integer) As Boolean Implements ICMSAddinInit.gbInitSiteType
        ' Beschreibung: Initialisierung Seitengrundtyp
        '
        ' Returns:      true, wenn ok, false, wenn Verarbeitung abgebrochen werden soll (und ein Fehlermeldung ausgegeben wurde)
        '
        Dim oDynObj As DynamicObject
        Dim oField As Field
        Dim oInfo As ASPCMSInfo

        Dim lPKStatusID, lTempStatusID As Integer
        Dim sTableName, sPKField, sCurrentRecordID, sSQL, sEventName As String
        Dim sErr As String = ""
        Dim sObjEventErr As String = ""
        Dim oChangeDO As dorrador.Sys.Tools.DynamicObject
        Dim oProp As dorrador.Sys.Tools.DynamicObjectProperty
        Dim rsTemp As dorrador.Sys.Data.Recordset = Nothing
        Dim rsConfig As Recordset
        Dim sXMLParams As String
        Dim sStatusValue As String

        ' Any runtime error jumps to Err_Handler, which logs it, closes the open recordsets and
        ' returns False.
        On Error GoTo Err_Handler

        oInfo = CType(oCMSInfo, ASPCMSInfo)
        sXMLParams = oInfo.sTransferHTML
        ' Only the current (first) row of this recordset is read by the With block below.
        rsConfig = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID, , , wfEnumDataSources.wfDataSourceData)

        If rsConfig.EOF = True Then
            'nix
            Return True
        End If

        With rsConfig

            lPKStatusID = .Fields("PKStatusID").lValue
            sTableName = .Fields("TableName").sValue
            sPKField = .Fields("PKField").sValue
            lTempStatusID = .Item("TempStatusID").lValue
            sEventName = .Item("EventName").sValue

            ' Text stored by gbRunAction through DynamicObjectTools.gsXml, so it also carries
            ' Config_TableName, Config_PKField, Config_RecordID and Config_PKFromRecordID. These
            ' become properties such as "TempDynForm_Config_PKField".
            sStatusValue = gsStatusGetValue(oInfo, lTempStatusID)

            If Not String.IsNullOrEmpty(sStatusValue) Then
                'Serialisiertes Dynamic-Object
                oChangeDO = New dorrador.Sys.Tools.DynamicObject
                ' If gbNew rejects the text, no properties are set and the database branch is not
                ' tried either.
                If oChangeDO.gbNew(sStatusValue) = True Then
                    For Each oProp In oChangeDO
                        ' Example: property "Email" with site type 7 is stored as
                        ' "TempDynForm_Email" and as "TempDynForm_7_Email".
                        oInfo.oCMSInfos.Prop("TempDynForm_" & oProp.sName) = oProp.vntValue
                        oInfo.oCMSInfos.Prop("TempDynForm_" & lSiteTypeID & "_" & oProp.sName) = oProp.vntValue
                    Next
                End If
            Else
                ' ID des letzten Datensatz im Status abholen
                sCurrentRecordID = oInfo.oCMSInfos.sProp("Status_" & lPKStatusID)
                ' The PK status holds the key of the record being edited; empty means no record
                ' has been chosen yet.
                If Not String.IsNullOrEmpty(sCurrentRecordID) Then
                    ' Dynamische Formularfelder abfüllen
                    sSQL = msGetPKClause(oInfo, sPKField, sTableName, sCurrentRecordID, sErr)
                    rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, sSQL, , , wfEnumDataSources.wfDataSourceData)
                    ' No matching row leaves the existing properties untouched.
                    If rsTemp.EOF = False Then
                        For Each oField In rsTemp.Fields
                            oInfo.oCMSInfos.Prop("TempDynForm_" & oField.Name) = oField.sValue
                            oInfo.oCMSInfos.Prop("TempDynForm_" & lSiteTypeID & "_" & oField.Name) = oField.sValue
                        Next
                    End If

                Else
                    ' The "0=1" condition returns no rows but still exposes the column list, which
                    ' is used to blank one property pair per column. Without a table name nothing
                    ' is set.
                    If Not String.IsNullOrEmpty(sTableName) Then
                        'Initial leer
                        rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, "0=1", , , wfEnumDataSources.wfDataSourceData)
                        For Each oField In rsTemp.Fields
                            oInfo.oCMSInfos.Prop("TempDynForm_" & oField.Name) = String.Empty
                            oInfo.oCMSInfos.Prop("TempDynForm_" & lSiteTypeID & "_" & oField.Name) = String.Empty
                        Next
                    End If
                End If
            End If
            ' rsTemp is only assigned in the database branches, so it stays Nothing when the temp
            ' status supplied the values.
            If Not rsTemp Is Nothing Then
                rsTemp.Close()
                rsTemp = Nothing
            End If

            ' Event-Funktion aufrufen
            If Not String.IsNullOrEmpty(sEventName) Then

                ' The event handler receives the CMS info and the open configuration recordset;
                ' the site type ID, as a string, is passed to the raise call.
                oDynObj = New dorrador.Sys.Tools.DynamicObject
                oDynObj.Prop("CMSInfo") = oInfo
                oDynObj.Prop("Config") = rsConfig

                ' A failing init event is logged and makes the whole init return False.
                If gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddinDynamicFormInit", sEventName, dorrador.Sys.Tools.DataTypeFunctions.Str(lSiteTypeID), oDynObj, sObjEventErr) = False Then
                    oInfo.oClientInfo.LogSysEvent("Fehler CMSEvent " & sEventName & ": " & sObjEventErr)
                    Return False
                End If

            End If

        End With

        ' Reached only after every step succeeded; the early returns above skip this close.
        rsConfig.Close()

        Return True

' Handler for the On Error jump above: rsTemp is closed only if still assigned, since the normal
' path sets it to Nothing after closing.
Err_Handler:
        LogSysEvent("Fehler gbInitSiteType: " & Err.Description)
        If Not rsTemp Is Nothing Then rsTemp.Close()
        If Not rsConfig Is Nothing Then rsConfig.Close()
        Return False

    End Function
#End Region


#Region " ICMSAddin "

    ''' <summary>
    ''' With bAfter True, only the init for the layout's site type runs. Otherwise the request runs
    ''' in this order: read the configuration and detect which submit button was used. Then copy
    ''' status fields, switch records or collect the posted "DynForm_" values, default the
    ''' checkboxes and serialize the values into the temp status. On submit it then validates,
    ''' copies global fields, raises the before event, inserts or updates, mails, clears and
    ''' redirects. The after event ends every run that reaches the end. Validation errors are
    ''' returned as True with "DynForm_ErrorText" set, not as False.
    ''' </summary>
    Public Function gbRunAction(ByVal oCMSInfo As Object, ByVal bAfter As Boolean) As Boolean Implements ICMSAddin.gbRunAction
        ' Beschreibung: Verarbeitung des dynamischen Formulars
        '
        ' Returns:      true, wenn ok
        '               false, wenn Fehler
        '
        Dim bExecuteSQL As Boolean
        Dim oInfo As ASPCMSInfo
        Dim lPKStatusID, lTempStatusID As Integer
        Dim sTableName, sMailSource, sMailTarget As String
        Dim sMailSubject, sPKField As String
        Dim sFieldInfos As String
        Dim lFoundID As Integer
        Dim oCurrentNode As XmlNode
        Dim sCurrentRecordID As String = ""
        Dim sErrText As String = ""
        Dim sResultText As String = ""
        Dim sFieldList As String = ""
        Dim sEventName As String
        Dim sErr As String = ""
        Dim oChangeDO As dorrador.Sys.Tools.DynamicObject
        Dim oField As Field
        Dim sFieldNames() As String
        Dim sContents() As String
        Dim sMandetoryFields() As String
        Dim sMinFieldLength() As String = Nothing
        Dim sMinFieldLengthMessage() As String = Nothing
        Dim sMandetoryOrder() As String = Nothing
        Dim sFieldFormat() As String = Nothing
        Dim lStartPageID As Integer
        Dim lStartPageGroupID As Integer
        Dim rsTemp As Recordset = Nothing
        Dim rsConfig As Recordset = Nothing
        Dim oError As XmlNode
        Dim oParam As ASPCMSParameter
        Dim oDynObject As DynamicObject
        Dim oXml As New XmlDocument
        Dim sCurrentDynFormStatus As String
        Dim lTargetSiteID As Integer
        Dim lTargetSiteGroupID As Integer
        Dim sTargetSubmitSiteID2 As Integer
        Dim sTargetSubmitSiteGroupID2 As Integer
        Dim sPkClause As String = ""
        Dim sReadRecordField As String
        Dim sReadRecordFieldForStatus As String = ""
        Dim sTargetSQL As String
        Dim bFieldsChanged As Boolean
        Dim bSaveAfterCheck As Boolean
        Dim bClearAfterSubmit As Boolean = False
        Dim bFoundEmpty As Boolean
        Dim sGlobalFields As String = String.Empty
        Dim sStatusFieldsConfig As String = String.Empty
        Dim bNewEntry As Boolean
        Dim lSaveMode As Integer
        Dim lConfLayoutID As Integer
        Dim lSiteTypeClassID As Integer = 0
        Dim bIsDeleted As Boolean
        Dim sTemp As String
        Dim oFastRs As FastRecordset
        Dim oCartRs As FastRecordset
        Dim lActSiteID As Integer, lActGroupID As Integer
        Dim cItems As dorrador.Sys.Tools.Collection
        Dim oFieldItem As dorrador.Sys.Tools.DynamicObject
        Dim sValue1 As String
        Dim sValue2 As String
        Dim sFormat As String = String.Empty
        Dim sTempChangedField As String

        oInfo = CType(oCMSInfo, ASPCMSInfo)

        Try
            ' Die genaue Funktionsart holen
            If oInfo.colFormParameter.bItemExists("FormSiteTypeClass" & wfMySiteTypeClassID) Then
                oParam = CType(oInfo.colFormParameter.Item("FormSiteTypeClass" & wfMySiteTypeClassID), ASPCMSParameter)
                lSiteTypeClassID = glCInt(oParam.sFirstValue)
            End If
            oParam = Nothing

            ' The layout row maps the posted class ID to the site type whose configuration drives
            ' this request.
            lConfLayoutID = glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & lSiteTypeClassID, , wfEnumDataSources.wfDataSourceData)
            ' The after pass only reloads the form values and skips all processing below.
            If bAfter = True Then
                Return gbInitSiteType(oCMSInfo, lConfLayoutID)
            End If

            'Layout-Änderung
            oInfo.oCMSInfos.gbRemoveProperty("DynForm_ErrorText")
            ' Later code and the events read the site type from here.
            oInfo.lCurrentSiteTypeID = lConfLayoutID

            'Konfiguration des Seitentypen abrufen
            rsConfig = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lConfLayoutID, , , wfEnumDataSources.wfDataSourceData)
            If rsConfig.EOF = True Then
                'Keine Konfiguration vorhanden
                Return True
            End If

            'Aktuellen Fehlertext löschen
            oInfo.oCMSInfos.Prop("DynForm_ErrorText") = sErrText
            'PKStatus abholen
            lPKStatusID = rsConfig.Fields("PKStatusID").lValue
            sTableName = rsConfig.Fields("TableName").sValue

            sPKField = rsConfig.Fields("PKField").sValue
            bNewEntry = rsConfig.Fields("PKFromRecordID").bValue
            lTempStatusID = rsConfig.Item("TempStatusID").lValue
            bSaveAfterCheck = rsConfig.Item("SaveAfterCheck").bValue
            lTargetSiteID = rsConfig.Fields("TargetSubmitSiteID").lValue
            lTargetSiteGroupID = rsConfig.Fields("TargetSubmitSiteGroupID").lValue
            sFieldInfos = rsConfig.Fields("FieldInfos").sValue
            sMailTarget = rsConfig.Fields("MailTarget").sValue
            sMailSource = rsConfig.Fields("MailSource").sValue
            sMailSubject = rsConfig.Fields("MailSubject").sValue
            lStartPageID = rsConfig.Fields("MailSiteID").lValue
            lStartPageGroupID = rsConfig.Fields("MailSiteGroupID").lValue
            sEventName = rsConfig.Item("EventName").sValue
            sTargetSubmitSiteID2 = rsConfig.Fields("TargetSubmitSiteID2").lValue
            sTargetSubmitSiteGroupID2 = rsConfig.Fields("TargetSubmitSiteGroupID2").lValue
            sReadRecordField = rsConfig.Fields("ReadRecordField").sValue ' Datensatz-Wahl-Feld
            sGlobalFields = rsConfig.Fields("GlobalFields").sValue
            bClearAfterSubmit = rsConfig.Fields("ClearAfterSubmit").bValue
            sStatusFieldsConfig = rsConfig.Fields("StatusFields").sValue


            'Den aktuellen Datensatz aus der Session holen!
            sCurrentDynFormStatus = oInfo.oCMSInfos.sProp("Status_" & lPKStatusID)
            'Submit?
            If oInfo.colFormParameter.bItemExists("cmdSaveRecord") Then
                bExecuteSQL = True
                lSaveMode = 1
            ElseIf oInfo.colFormParameter.bItemExists("cmdSaveRecord2") Then
                bExecuteSQL = True
                lSaveMode = 2
            End If

            oParam = Nothing

            ' Status-Felder aktualisieren
            mbProcessStatusFields(oInfo, sStatusFieldsConfig)
            ' Status fields are copied from the form first. A posted txtMailTarget then replaces
            ' the configured recipient.
            If oInfo.colFormParameter.bItemExists("txtMailTarget") Then
                sMailTarget = CType(oInfo.colFormParameter.Item("txtMailTarget"), ASPCMSParameter).sFirstValue
            End If

            ' Switching records is only looked at when no save button was pressed.
            If bExecuteSQL = False Then
                'Recordschaltung - Ermitteln, ob der PKValue vom Benutzer geändert wurde
                If oInfo.colFormParameter.bItemExists(sReadRecordField) Then
                    'Die neue ID
                    oParam = CType(oInfo.colFormParameter.Item(sReadRecordField), ASPCMSParameter)
                    ' The "DynForm_" prefix (8 characters) is cut off, so a key
                    ' "DynForm_CustomerID" gives "CustomerID". This names both the session
                    ' property to compare against and, if it is a column, the lookup field.
                    sReadRecordFieldForStatus = Mid(oParam.sKey, Len("DynForm_") + 1)
                    sCurrentRecordID = oParam.sFirstValue
                    'Hat sich wirklich was geändert?
                    If oParam.sFirstValue <> oInfo.oCMSInfos.sProp("TempDynForm_" & sReadRecordFieldForStatus) Then
                        'Get record
                        bFieldsChanged = True
                    Else
                        'Initial record = empty choice from dropdownbox
                        If String.IsNullOrEmpty(oParam.sFirstValue) Then
                            ' The same value as before, and empty, means the empty choice was
                            ' kept. The inputs and statuses are cleared further down.
                            bFoundEmpty = True

                        End If
                    End If
                    oParam = Nothing
                End If
            End If

            ' Collects this request's field values by column name. It is filled from the database
            ' on a record switch, otherwise from the posted "DynForm_" parameters. It is
            ' serialized into the temp status, checked on submit, passed to both events and used
            ' to build the insert or update.
            oChangeDO = New dorrador.Sys.Tools.DynamicObject

            ' Feldwerte auslesen
            If bFieldsChanged Then
                'Datensatzwechsel erfolgt.
                If gbExistDBField(oInfo.oClientInfo, sTableName, sReadRecordFieldForStatus) Then
                    'Nach dem Identifikationsfeld suchen
                    sPkClause = msGetPKClause(oInfo, sReadRecordFieldForStatus, sTableName, sCurrentRecordID, sErrText)
                Else
                    'Standardweg
                    sPkClause = msGetPKClause(oInfo, sPKField, sTableName, sCurrentRecordID, sErrText)
                End If
                ' The clause searches by the selector field when the table has such a column,
                ' otherwise by the configured key field.
                rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, sPkClause, , , wfEnumDataSources.wfDataSourceData)
                ' Dynamische Formularfelder abfüllen
                If rsTemp.EOF = False Then
                    For Each oField In rsTemp.Fields
                        If sPKField = oField.Name Then
                            ' Remembers the newly loaded record's key so a later submit updates
                            ' this row.
                            gbStatusSetValue(oInfo, lPKStatusID, oField.sValue)
                        End If
                        ' alle Felder in Sessions legen zum vergleichen
                        oInfo.oCMSInfos.Prop("TempDynForm_" & oField.Name) = oField.sValue
                        oInfo.oCMSInfos.Prop("TempDynForm_" & lConfLayoutID & "_" & oField.Name) = oField.sValue

                        ' The loaded values replace anything posted, so a record switch discards
                        ' edits of the previous record.
                        oChangeDO.Prop(oField.Name) = oField.sValue
                    Next
                    rsTemp.Close()
                Else
                    ' No row for the chosen value: every column is blanked and the key status is
                    ' cleared, so a later submit inserts.
                    rsTemp.Close()
                    If Not String.IsNullOrEmpty(sTableName) Then
                        'Initial leer
                        rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, "0=1", , , wfEnumDataSources.wfDataSourceData)
                        For Each oField In rsTemp.Fields
                            If sPKField = oField.Name Then
                                gbStatusSetValue(oInfo, lPKStatusID, "")
                            End If
                            ' alle Felder in Sessions legen zum vergleichen
                            oInfo.oCMSInfos.Prop("TempDynForm_" & oField.Name) = ""
                            oInfo.oCMSInfos.Prop("TempDynForm_" & lConfLayoutID & "_" & oField.Name) = ""

                            oChangeDO.Prop(oField.Name) = ""
                        Next
                        rsTemp.Close()
                    End If
                End If

            Else
                ' Formularparameter in die temporären Properties übernehmen
                For Each oParam In oInfo.colFormParameter
                    ' The prefix test ignores case. The stripped name goes into oChangeDO and the
                    ' full parameter key into oCMSInfos. For example "DynForm_Email" becomes
                    ' "Email" and "DynForm_Email".
                    If UCase(Left(oParam.sKey, Len("DynForm_"))) = "DYNFORM_" Then
                        oChangeDO.Prop(Mid(oParam.sKey, Len("DynForm_") + 1)) = oParam.sFirstValue
                        oInfo.oCMSInfos.Prop(oParam.sKey) = oParam.sFirstValue
                    End If
                Next
            End If

            ' Checkboxen immer abladen
            oFastRs = gfrsGetFastRecordset(oInfo.oClientInfo, "NameIndividual", "tdCMSContents c INNER JOIN tdCMSContentTypes t ON c.ContentTypeID = t.ContentTypeID INNER JOIN tdCMSContentTypeSiteTypes st ON st.ContentTypeID = c.ContentTypeID INNER JOIN tdCMSCheckboxs ck ON ck.ContentID = c.ContentID", "t.ContentTypeClassID=11 AND st.SiteTypeID=" & gsCStr(lConfLayoutID), , , wfEnumDataSources.wfDataSourceData)
            ' Every checkbox content on this site type (content type class 11) whose name starts
            ' with "DynForm_" gets 0 when no value for it was collected. Checkboxes left out of
            ' the request then still save as 0. This prefix test is case-sensitive, unlike the one
            ' for form parameters.
            While oFastRs.EOF = False
                If Left(oFastRs.Fields(0).sValue, 8) = "DynForm_" Then
                    If oChangeDO.bPropExists(Mid(oFastRs.Fields(0).sValue, Len("DynForm_") + 1)) = False Then
                        oChangeDO.Prop(Mid(oFastRs.Fields(0).sValue, Len("DynForm_") + 1)) = 0
                    End If
                End If
                oFastRs.MoveNext()
            End While
            oFastRs.Close()

            ' The empty choice clears both property keys per column, the key status and the temp
            ' status. It also suppresses the serialization below.
            If bFoundEmpty Then
                'Leere Auswahl - Eingaben zurücksetzen
                If Not String.IsNullOrEmpty(sTableName) Then
                    'Initial leer
                    rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, "0=1", , , wfEnumDataSources.wfDataSourceData)
                    For Each oField In rsTemp.Fields
                        If sPKField = oField.Name Then
                            gbStatusSetValue(oInfo, lPKStatusID, "")
                        End If
                        ' alle Felder in Sessions löschen!
                        oInfo.oCMSInfos.Prop("TempDynForm_" & oField.Name) = ""
                        oInfo.oCMSInfos.Prop("TempDynForm_" & lConfLayoutID & "_" & oField.Name) = ""

                    Next
                    rsTemp.Close()
                    gbStatusSetValue(oInfo, lTempStatusID, "")
                End If
            End If

            ' Stores the collected values plus the configuration needed to restore them, so
            ' gbInitSiteType rebuilds the form from this snapshot on the next page build. A temp
            ' status ID of 0 disables the snapshot.
            If lTempStatusID <> 0 And bFoundEmpty = False Then
                oChangeDO.Prop("Config_TableName") = sTableName
                oChangeDO.Prop("Config_PKField") = sPKField
                oChangeDO.Prop("Config_RecordID") = sCurrentDynFormStatus
                oChangeDO.Prop("Config_PKFromRecordID") = bNewEntry
                gbStatusSetValue(oInfo, lTempStatusID, DynamicObjectTools.gsXml(oChangeDO))

            End If

            ' Everything below runs only when a save button was pressed.
            If bExecuteSQL = True Then
                'Die Eingabewerte mit den gewünschten Inhalten abgleichen
                If Not String.IsNullOrEmpty(sFieldInfos) Then
                    ' FieldInfos holds parallel semicolon lists, where position i in each list
                    ' describes the same field. Example: Fields "Name;Email", FieldNames
                    ' "Name;E-Mail", MandetoryFields "-1;0" checks only Name.
                    oXml = New XmlDocument
                    oXml.loadXML(sFieldInfos)

                    oError = oXml.selectSingleNode("//*/Fields")
                    If Not oError Is Nothing Then
                        'Sessions Spaltennamen (1:1)
                        sTemp = oError.text
                        sContents = Split(sTemp, ";")

                        oError = oXml.selectSingleNode("//*/FieldNames")
                        sTemp = oError.text
                        sFieldNames = Split(sTemp, ";")

                        oError = oXml.selectSingleNode("//*/MandetoryFields")
                        sTemp = oError.text
                        sMandetoryFields = Split(sTemp, ";")

                        'Kann sein das noch nicht existiert, dank Versionssicherheit
                        oError = oXml.selectSingleNode("//*/MinFieldLength")
                        If Not oError Is Nothing Then
                            sTemp = oError.text
                            sMinFieldLength = Split(sTemp, ";")
                        Else
                            sMinFieldLength = Split("", ";")
                        End If

                        oError = oXml.selectSingleNode("//*/MinFieldLengthMessage")
                        If Not oError Is Nothing Then
                            sTemp = oError.text
                            sMinFieldLengthMessage = Split(sTemp, ";")
                        Else
                            sMinFieldLengthMessage = Split("", ";")
                        End If

                        oError = oXml.selectSingleNode("//*/MandetoryOrder")
                        If Not oError Is Nothing Then
                            sTemp = oError.text
                            sMandetoryOrder = Split(sTemp, ";")
                        Else
                            sMandetoryOrder = Split("", ";")
                        End If

                        oError = oXml.selectSingleNode("//*/FieldFormat")
                        If Not oError Is Nothing Then
                            sTemp = oError.text
                            sFieldFormat = Split(sTemp, ";")
                        Else
                            sFieldFormat = Split("", ";")
                        End If

                        'prüfen der Mandetory-Werte
                        cItems = New dorrador.Sys.Tools.Collection
                        ' All lists are indexed by the position in Fields; Fields, FieldNames and
                        ' MandetoryFields are indexed without a bound check.
                        For lFoundID = 0 To UBound(sContents)
                            'TextBox mit Inhalt?
                            If sMandetoryFields(lFoundID) = "-1" Then
                                ' An empty required field reports its FieldNames text translated
                                ' with the category "<site type>:<field>". An entry with no name
                                ' text adds no message.
                                If String.IsNullOrEmpty(oChangeDO.sProp(sContents(lFoundID))) Then
                                    'Feld auffüllen!
                                    sErrText = sFieldNames(lFoundID)
                                    If Not String.IsNullOrEmpty(sErrText) Then

                                        sErrText = gsTranslateUserLanguage(oInfo.oClientInfo, sErrText, oInfo.sLanguage, gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.FieldInfo, lConfLayoutID & ":" & sContents(lFoundID)))
                                        oFieldItem = New dorrador.Sys.Tools.DynamicObject
                                        ' When the MandetoryOrder list is shorter, the
                                        ' out-of-range index is caught and the field position
                                        ' becomes the sort key instead.
                                        Try ' da wird evtl. KeyField nicht gefüllt!
                                            oFieldItem.Prop("Key") = sMandetoryOrder(lFoundID)
                                            oFieldItem.Prop("Text") = sErrText
                                        Catch
                                            oFieldItem.Prop("Key") = lFoundID
                                            oFieldItem.Prop("Text") = sErrText
                                        End Try
                                        cItems.Add(oFieldItem)

                                    End If
                                Else
                                    ' The length check applies only to filled fields whose
                                    ' position exists in MinFieldLength. It reports the translated
                                    ' MinFieldLengthMessage, or nothing when that text is empty.
                                    If UBound(sMinFieldLength) >= lFoundID Then
                                        'MinFieldLength
                                        If oChangeDO.sProp(sContents(lFoundID)).Length < glCInt(sMinFieldLength(lFoundID)) Then
                                            sErrText = sMinFieldLengthMessage(lFoundID)
                                            If Not String.IsNullOrEmpty(sErrText) Then
                                                sErrText = gsTranslateUserLanguage(oInfo.oClientInfo, sErrText, oInfo.sLanguage, gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.FieldInfo, lConfLayoutID & ":" & sContents(lFoundID)))
                                                oFieldItem = New dorrador.Sys.Tools.DynamicObject
                                                Try ' da wird evtl. KeyField nicht gefüllt!
                                                    oFieldItem.Prop("Key") = sMandetoryOrder(lFoundID)
                                                    oFieldItem.Prop("Text") = sErrText
                                                Catch
                                                    oFieldItem.Prop("Key") = lFoundID
                                                    oFieldItem.Prop("Text") = sErrText
                                                End Try
                                                cItems.Add(oFieldItem)
                                            End If
                                        End If
                                    End If
                                End If
                                ' The format check runs only when this field has produced no
                                ' message yet. Its message is the FieldNames text, untranslated.
                                If String.IsNullOrEmpty(sErrText) AndAlso UBound(sFieldFormat) >= lFoundID Then
                                    'Formatprüfung
                                    sFormat = sFieldFormat(lFoundID)
                                    If Not String.IsNullOrEmpty(sFormat) Then
                                        If gbCheckFormat(sFormat, oChangeDO.sProp(sContents(lFoundID))) = False Then
                                            sErrText = sFieldNames(lFoundID)
                                            oFieldItem = New dorrador.Sys.Tools.DynamicObject
                                            Try ' da wird evtl. KeyField nicht gefüllt!
                                                oFieldItem.Prop("Key") = sMandetoryOrder(lFoundID)
                                                oFieldItem.Prop("Text") = sErrText
                                            Catch
                                                oFieldItem.Prop("Key") = lFoundID
                                                oFieldItem.Prop("Text") = sErrText
                                            End Try
                                            cItems.Add(oFieldItem)
                                        End If
                                    End If
                                End If
                                ' Cleared per field so each check starts empty and the joined text
                                ' below starts empty too.
                                sErrText = String.Empty ' sicher ist sicher
                            End If
                        Next
                        If cItems.Count > 0 Then

                            ' Messages are ordered by their integer Key. Example: keys 3 "City"
                            ' and 1 "Name" build ", Name, City"; the Mid call drops the leading ",
                            ' " to give "Name, City".
                            gbCollectionSort(cItems, "Key", wfEnumCollectionSortType.IntSort, wfEnumCollectionSortDirection.Ascending)
                            For lFoundID = 0 To cItems.Count - 1
                                sErrText = sErrText & ", " & CType(cItems.Item(lFoundID), dorrador.Sys.Tools.DynamicObject).sProp("Text", "")
                            Next
                            If sErrText.Length > 0 Then
                                sErrText = Mid(sErrText, 3, sErrText.Length)
                            End If
                        End If
                        ' Validation errors stop the submit with True: nothing is saved, mailed or
                        ' redirected, and the after event is skipped. The posted values stay in
                        ' the properties and the temp status.
                        If sErrText.Length > 0 Then

                            oInfo.oCMSInfos.Prop("DynForm_ErrorText") = sErrText
                            Return True
                        End If
                    End If
                End If
                ' GlobalFields XML lists Item nodes pairing a Field (an oCMSInfos property name)
                ' with a GlobalField name.
                If sGlobalFields.Length > 0 Then
                    oXml = New XmlDocument
                    If oXml.loadXML(sGlobalFields) = False Then
                        oInfo.oClientInfo.LogSysEvent(oXml.parseError.reason)
                    Else
                    For Each oCurrentNode In oXml.documentElement.childNodes
                        If oCurrentNode.nodeName = "Item" Then
                            sValue1 = oCurrentNode.selectSingleNode("Field").text
                            sValue2 = oCurrentNode.selectSingleNode("GlobalField").text
                            ' A pair is used only if both names are filled and the source property
                            ' exists. Its value goes to the session cache under "DataView"/"Info"
                            ' and to oCMSInfos under the global name.
                            If sValue1.Length > 0 And sValue2.Length > 0 And oInfo.oCMSInfos.bPropExists(sValue1) Then
                                'globales Feld setzen
                                sTempChangedField = oInfo.oCMSInfos.sProp(oCurrentNode.selectSingleNode("Field").text)
                                oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", sValue2, sTempChangedField)
                                oInfo.oCMSInfos.Prop(sValue2) = sTempChangedField
                                ' After each copied global field, every cart whose status ID
                                ' appears in the shopping-cart submit table is refreshed.
                                oCartRs = gfrsGetFastRecordset(oInfo.oClientInfo, "DISTINCT CartStatusID", "tdCMSSiteTypeShoppingCartSubmit", , , , wfEnumDataSources.wfDataSourceData)
                                While oCartRs.EOF = False
                                    CMSShoppingCart.ShoppingCartFunctions.gbRefreshShoppingCart(oInfo.oClientInfo, glStatusGetValue(oInfo, oCartRs.Fields(0).lValue))
                                    oCartRs.MoveNext()
                                End While
                                oCartRs.Close()
                            End If
                        End If
                    Next
                    End If
                End If

                ' The before event receives the CMS info, the configuration recordset and the
                ' collected values. A failed raise, or an error text set by the handler, ends the
                ' request with True before saving.
                If Not String.IsNullOrEmpty(sEventName) Then
                    oDynObject = New dorrador.Sys.Tools.DynamicObject
                    oDynObject.Prop("CMSInfo") = oInfo
                    oDynObject.Prop("Config") = rsConfig
                    oDynObject.Prop("Params") = oChangeDO

                    If gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddinDynamicForm", sEventName, dorrador.Sys.Tools.DataTypeFunctions.Str(lConfLayoutID), oDynObject, sErr) = False Then
                        oInfo.oClientInfo.LogSysEvent("Fehler CMSEvent " & sEventName & ": " & sErr)
                        Return True
                    End If

                    'Fehlertext aus dem Event lesen
                    If String.IsNullOrEmpty(oInfo.oCMSInfos.sProp("DynForm_ErrorText", "")) = False Then
                        Return True
                    End If

                End If

                ' Datensatz anlegen oder updaten
                If bSaveAfterCheck Then
                    ' An empty record status, captured at the start, means no record is loaded, so
                    ' a new row is inserted.
                    bIsDeleted = (sCurrentDynFormStatus = "")

                    If bIsDeleted Then
                        If bNewEntry Then
                            ' With PKFromRecordID set, the key column gets the table's next record
                            ' ID before the insert.
                            oChangeDO.Prop(sPKField) = RecordID.glGetNextRecordID(oInfo.oClientInfo, sTableName)
                        End If

                        'Insert
                        rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, "1=2", , , wfEnumDataSources.wfDataSourceData)
                        DynamicObjectTools.gbBuildInsertExpression(oInfo.oClientInfo, oChangeDO, rsTemp, "", sFieldList, sResultText)
                        sTargetSQL = "INSERT " & sTableName & "(" & sFieldList & ") VALUES (" & sResultText & ")"
                        glDBExecute(oInfo.oClientInfo, sTargetSQL)
                    Else
                        'Datensatz updaten
                        sPkClause = msGetPKClause(oInfo, sPKField, sTableName, sCurrentDynFormStatus, sErrText)
                        rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, sPkClause, , , wfEnumDataSources.wfDataSourceData)
                        DynamicObjectTools.gbBuildUpdateExpression(oInfo.oClientInfo, oChangeDO, rsTemp, sCurrentDynFormStatus, sResultText)
                        If Not String.IsNullOrEmpty(sResultText) Then
                            glDBUpdate(oInfo.oClientInfo, sTableName, sResultText, sPkClause)

                        End If

                    End If
                    rsTemp.Close()
                End If
                'Rückmeldungen versenden.
                If lStartPageID <> 0 Or lStartPageGroupID <> 0 Then
                    lActSiteID = oInfo.lSiteID
                    lActGroupID = oInfo.lGroupID
                    sMailSubject = gsTranslatePortal(oInfo, sMailSubject, lConfLayoutID, ASPCMSInfo.wfEnumTranslationCategory.FieldInfo)
                    ' Mail errors are logged and ignored, so the save result and redirect still
                    ' apply.
                    Try
                        If String.IsNullOrEmpty(sMailTarget) = False Then
                            mbSendMail(oInfo, sMailSource, sMailTarget, sMailSubject, lStartPageID, lStartPageGroupID)
                        End If
                    Catch ex As Exception
                        oInfo.oClientInfo.LogSysEvent("Fehler beim Erzeugen / Verschicken des Mails - OrderID:")
                    End Try
                    'Navigations-IDs zurücksetzen
                    oInfo.lSiteID = lActSiteID
                    oInfo.lGroupID = lActGroupID
                    oInfo.lCurrentSiteID = oInfo.lSiteID
                    oInfo.lCurrentGroupID = oInfo.lGroupID

                End If
                'Rücksetzen, falls Auswertung in Datenbank gespeichert
                If bClearAfterSubmit = True Then
                    If sTableName.Length > 0 Then
                        rsTemp = grsGetDBRecordset(oInfo.oClientInfo, "*", sTableName, "0=1", , , wfEnumDataSources.wfDataSourceData)
                        ' Dynamische Datenfeld-Properties entfernen
                        For Each oField In rsTemp.Fields
                            oInfo.oCMSInfos.gbRemoveProperty("TempDynForm_" & oField.Name)
                            oInfo.oCMSInfos.gbRemoveProperty("TempDynForm_" & lConfLayoutID & "_" & oField.Name)
                        Next
                        rsTemp.Close()
                    End If
                    gbStatusSetValue(oInfo, lTempStatusID, String.Empty)
                End If

                'Navigations-Properties korrigieren
                If (lTargetSiteID <> 0 Or lTargetSiteGroupID <> 0) And lSaveMode = 1 Then
                    oInfo.lSiteID = lTargetSiteID
                    oInfo.lGroupID = lTargetSiteGroupID
                    oInfo.lCurrentSiteID = oInfo.lSiteID
                    oInfo.lCurrentGroupID = oInfo.lGroupID
                End If


                If (sTargetSubmitSiteID2 <> 0 Or sTargetSubmitSiteGroupID2 <> 0) And lSaveMode = 2 Then
                    oInfo.lSiteID = sTargetSubmitSiteID2
                    oInfo.lGroupID = sTargetSubmitSiteGroupID2
                    oInfo.lCurrentSiteID = oInfo.lSiteID
                    oInfo.lCurrentGroupID = oInfo.lGroupID
                End If

            End If

            ' Runs on every processed request that was not stopped earlier, with or without
            ' submit. A failure is logged but the result stays True.
            If Not String.IsNullOrEmpty(sEventName) Then
                oDynObject = New dorrador.Sys.Tools.DynamicObject
                oDynObject.Prop("CMSInfo") = oInfo
                oDynObject.Prop("Config") = rsConfig
                oDynObject.Prop("Params") = oChangeDO
                If gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddinDynamicForm", sEventName, dorrador.Sys.Tools.DataTypeFunctions.Str(lConfLayoutID), oDynObject, sErr) = False Then
                    oInfo.oClientInfo.LogSysEvent("Fehler CMSEvent " & sEventName & ": " & sErr)
                    Return True
                End If

            End If

            rsConfig.Close()

            Return True

        Catch ex As Exception
            oInfo.oClientInfo.LogSysEvent("Fehler Funktionsart Formular " & ex.Message)
            Return False
        Finally
            If Not rsConfig Is Nothing Then
                rsConfig.Close()
                rsConfig = Nothing
            End If
            If Not rsTemp Is Nothing Then
                rsTemp.Close()
                rsTemp = Nothing
            End If
        End Try

    End Function

#End Region

#Region " SQL Funktionen "
    ''' <summary>
    ''' Reads zero rows of the key column to learn its data type and formats the value to match.
    ''' Example: integer column "ID" with "42" gives "ID=42", and a text column goes through
    ''' gsStr2Sql. An unknown column gives "1=2", which matches nothing, and sets sErrText. Types
    ''' other than the four listed give an empty string.
    ''' </summary>
    Private Function msGetPKClause(ByVal oInfo As ASPCMSInfo, _
            ByVal sPKField As String, _
            ByVal sTableName As String, _
            ByVal sRecordID As String, ByRef sErrText As String) As String
        ' Beschreibung: Rückgabe der Where-Bedingung für den PK-Zugriff
        '
        ' Parameters:   sPKField = Name des PKfeldes, welches geholt werden 
        '               soll
        '               sTableName = Name der Tabelle
        '               sRecordID = aktueller PKValue
        '               sErrText = Fehlertext, falls Fehler aufgetreten 
        '               ist
        '
        ' Returns:      Where-Bedingung für den PK-Zugriff
        '
        Dim oRs As Recordset = Nothing
        Dim oField As Field = Nothing
        Dim sFirstPart As String = String.Empty

        oRs = grsGetDBRecordset(oInfo.oClientInfo, sPKField, sTableName, "1=2", , , wfEnumDataSources.wfDataSourceData)
        oField = CType(oRs.Fields(sPKField), Field)
        If oField Is Nothing Then
            sErrText = "Konfiguration falsch - PKField ungültig"
            oRs.Close()
            Return "1=2"
        End If
        'Textzugriff oder Numericzugriff
        Select Case oField.Type
            Case CType(wfEnumDataTypes.wfDate, wfEnumDataTypes)
                sFirstPart = sPKField & "=" & gsDate2Sql(sRecordID)
            Case CType(wfEnumDataTypes.wfInteger, wfEnumDataTypes)
                sFirstPart = sPKField & "=" & glCInt(sRecordID)
            Case CType(wfEnumDataTypes.wfCurrency, wfEnumDataTypes)
                sFirstPart = sPKField & "=" & dorrador.Sys.Tools.DataTypeFunctions.Str(gcCCur(sRecordID))
            Case CType(wfEnumDataTypes.wfText, wfEnumDataTypes)
                sFirstPart = sPKField & "=" & gsStr2Sql(sRecordID)
        End Select
        oRs.Close()

        Return sFirstPart
    End Function


    ''' <summary>
    ''' Renders the configured mail page with bNoFormTag set only for the render. The result is
    ''' stored through gbSaveMail, with sShopOwner as sender and sTo as recipient. Returns the save
    ''' result.
    ''' </summary>
    Private Function mbSendMail(ByVal oInfo As ASPCMSInfo, ByVal sShopOwner As String, ByVal sTo As String, ByVal sSubjectText As String, ByVal lMailSiteID As Integer, ByVal lMailSiteGroupID As Integer) As Boolean
        ' Beschreibung: Rückmeldungen an Kunden und Shopbetreiber
        '
        ' Returns:      true, wenn Mail gespeichert wurde
        '               false, wenn nicht
        '
        Dim lMailID As Integer
        Dim lErrUserparams As Integer
        Dim sMessageText As String
        Dim oFcn As New ASPCMSMain
        oInfo.bNoFormTag = True
        sMessageText = oFcn.gsGetCMSDirekt(oInfo, lMailSiteID, lMailSiteGroupID, True)
        oInfo.bNoFormTag = False
        If gbSaveMail(oInfo.oClientInfo, lMailID, lErrUserparams, sShopOwner, sTo, "", "", sSubjectText, sMessageText, 0, True) = False Then

            Return False

        End If

        Return True

    End Function


    ''' <summary>
    ''' Copies posted values into statuses. The XML is expected as StatusFields with Item children,
    ''' each holding StatusField (a form parameter name) and StatusID. Example: Item
    ''' "DynForm_Country" with StatusID 12 stores the posted country in status 12. Items with an
    ''' empty name, no matching parameter or StatusID 0 are skipped. Unparsable XML is logged and
    ''' returns False, which the caller ignores.
    ''' </summary>
    Private Function mbProcessStatusFields(ByVal oInfo As ASPCMSInfo, ByVal sXMLStatusFields As String) As Boolean
        Dim oXML As XmlDocument
        Dim lStatusID As Integer
        Dim sStatusfield As String
        Dim oChildnode As XmlNode = Nothing

        Dim sFieldsValue As String

        ' Ist Leerstring
        If sXMLStatusFields.Length > 0 Then

            oXML = New XmlDocument
            If oXML.loadXML(sXMLStatusFields) = False Then

                LogSysEvent("Fehler in mbProcessStatusFields: " & oXML.parseError.reason)
                Return False
            End If

            sFieldsValue = String.Empty
            lStatusID = 0
            sStatusfield = String.Empty

            ' The lookup is from the document node, so only a root element named StatusFields is
            ' processed.
            If Not oXML.selectSingleNode("StatusFields") Is Nothing Then
                For Each oChildnode In oXML.selectSingleNode("StatusFields").childNodes
                    If oChildnode.nodeName = "Item" Then
                        sStatusfield = oChildnode.selectSingleNode("StatusField").text
                        lStatusID = glCInt(oChildnode.selectSingleNode("StatusID").text)
                        If sStatusfield.Length > 0 Then
                            If Not oInfo.colFormParameter.Item(sStatusfield) Is Nothing Then
                                sFieldsValue = CType(oInfo.colFormParameter.Item(sStatusfield), ASPCMSParameter).sFirstValue
                                If lStatusID <> 0 Then
                                    gbStatusSetValue(oInfo, lStatusID, sFieldsValue)
                                End If
                            End If

                        End If
                    End If
                Next
            End If
            oXML = Nothing

        End If
        Return True
    End Function

#End Region

End Class
