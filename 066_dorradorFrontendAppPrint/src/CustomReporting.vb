' Reads and writes custom report definitions in tdCustomReports and lists the data codes a report
' designer can place in a print form. glReportSave, gbReportDelete and glReportCopy build SQL text
' by filling #n# placeholders. They then run it through the shared database helpers. Deleting or
' copying "with design" also removes or duplicates the linked print form and, for copies, the user
' data view. grsGetDataSourceFieldNames picks its source by the report's DataSourceType: a
' reporting class made at run time or a user data view. Each field becomes a row shaped like
' tdPrintFormsActions. gsGetTagValue and gsSetTagValue read and write the "Name:value;" strings
' used by the parameter constants.
Imports dorrador.Sys
Imports dorrador.Sys.Common
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Sys.Resources
Imports dorrador.Sys.Files
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Modules
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports wfPrintTools

Public Class CustomReporting

#Region " Constants and Declarations"

    ''' <summary>
    ''' Default values for a cell's row, column, content, action and alignment; the alignment
    ''' default holds two numbers separated by a semicolon.
    ''' </summary>
    Const csDefRow = "1"
    Const csDefCol = "1"
    Const csDefContent = ""
    Const csDefActionID = 0
    Const csDefActionText = ""
    Const csDefAlign = "0;0"
    ''' <summary>
    ''' The parameter strings use the "Name:value;" layout handled by gsGetTagValue and
    ''' gsSetTagValue; a name followed directly by ";" has an empty value, e.g.
    ''' gsGetTagValue(csDefParamsPrintMode, "ColWidth") returns "100" and "FontHeight" returns "".
    ''' </summary>
    Const csDefParamsPrintMode = "ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;"
    Const csDefParamsElse = "ColWidth:;RowHeight:;"
    Const csStdFormParams = "AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;"


#End Region


    ''' <summary>
    ''' Saves the report posted in the XML form and returns its ReportID; when cboForm is empty
    ''' nothing is written and the function ends without a Return, so the caller gets 0.
    ''' </summary>
    Public Shared Function glReportSave(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument) As Integer

        Try
            Dim sSQL As String
            Dim sWhere As String

            ' All later lookups use "//" XPath, so each control node is found anywhere in the
            ' document; a missing node other than txtReportDesc makes .text fail and ends in the
            ' Catch block.
            Dim oXMLElement As XmlNode = oXML.documentElement()

            If Not oXMLElement Is Nothing Then

                Dim sReportID As String = oXMLElement.selectSingleNode("//txtCurrReportID").text
                ' glCInt turns the posted ID into a number before it goes into the WHERE text, so
                ' a blank ID still yields a well-formed condition that matches no row and leads to
                ' the INSERT branch.
                sWhere = "ReportID=" & glCInt(sReportID)

                If oXMLElement.selectSingleNode("//cboForm").text = "" Then
                    ' nothing to save
                Else

                    ' No row with this ID means a new report; the ID posted by the client is then
                    ' dropped and replaced by the next free record ID, which is the value
                    ' returned.
                    If glGetDBCount(oClientInfo, "tdCustomReports", sWhere) = 0 Then
                        'INSERT, since not existing
                        sReportID = gsCStr(glGetNextRecordID(oClientInfo, "tdCustomReports"))
                        sSQL = "INSERT tdCustomReports (ReportID,ReportDesc,DataSourceType,ReportingPage,UserDataViewID,FormID, CreateMenu , Owner) " _
                               & " VALUES (#1#,#2#,#3#,#4#,#5#,#6#,#7#,#8#)"

                        sSQL = Replace(sSQL, "#1#", glCInt(sReportID), True)
                        sSQL = Replace(sSQL, "#2#", gs2Sql(oXMLElement.selectSingleNode("//txtReportDesc").text), True)
                        sSQL = Replace(sSQL, "#3#", glCInt(oXMLElement.selectSingleNode("//txtDataSourceType").text), True)
                        ' The data source type decides which combo fills ReportingPage and
                        ' UserDataViewID: type 1 stores the business data name with view 0, type 2
                        ' stores an empty page with the chosen view, and any other type stores
                        ' both empty.
                        Select Case oXMLElement.selectSingleNode("//txtDataSourceType").text
                            Case "1"
                                sSQL = Replace(sSQL, "#4#", gs2Sql(oXMLElement.selectSingleNode("//cboBusinessData").text), True)
                                sSQL = Replace(sSQL, "#5#", "0", True)
                            Case "2"
                                sSQL = Replace(sSQL, "#4#", "''", True)
                                sSQL = Replace(sSQL, "#5#", glCInt(oXMLElement.selectSingleNode("//cboDataView").text), True)
                            Case Else
                                sSQL = Replace(sSQL, "#4#", "''", True)
                                sSQL = Replace(sSQL, "#5#", "0", True)
                        End Select
                        sSQL = Replace(sSQL, "#6#", glCInt(oXMLElement.selectSingleNode("//cboForm").text), True)
                        sSQL = Replace(sSQL, "#7#", "0", True) 'Clear oldToolstoreMenu information
                        ' The current user becomes the owner only on INSERT; the UPDATE branch
                        ' leaves Owner and CreateMenu untouched.
                        sSQL = Replace(sSQL, "#8#", gs2Sql(oClientInfo.oClientProperties.sCurrentUser), True)

                        glDBExecute(oClientInfo, sSQL)
                    Else
                        'UPDATE, since existing
                        sSQL = "UPDATE tdCustomReports SET #2# " _
                               & " DataSourceType= #3# , " _
                               & " ReportingPage= #4#, " _
                               & " UserDataViewID= #5# , FormID= #6# WHERE " & sWhere

                        ' The placeholder #2# carries its own trailing comma, so when
                        ' txtReportDesc is absent it is replaced by nothing and the SET list still
                        ' starts correctly with DataSourceType.
                        If Not oXMLElement.selectSingleNode("//txtReportDesc") Is Nothing Then
                            sSQL = Replace(sSQL, "#2#", "ReportDesc=" & gs2Sql(oXMLElement.selectSingleNode("//txtReportDesc").text) & ",", True)
                        Else
                            sSQL = Replace(sSQL, "#2#", "", True)
                        End If
                        sSQL = Replace(sSQL, "#3#", glCInt(oXMLElement.selectSingleNode("//txtDataSourceType").text), True)
                        Select Case oXMLElement.selectSingleNode("//txtDataSourceType").text
                            Case "1"
                                ' Unlike the INSERT branch, an empty business data selection is
                                ' stored as '0' instead of an empty quoted string.
                                sSQL = Replace(sSQL, "#4#", IIf(oXMLElement.selectSingleNode("//cboBusinessData").text <> "", gs2Sql(oXMLElement.selectSingleNode("//cboBusinessData").text), "'0'"), True)
                                sSQL = Replace(sSQL, "#5#", "0", True)
                            Case "2"
                                sSQL = Replace(sSQL, "#4#", "''", True)
                                ' An empty view selection is stored as 0; otherwise the selected
                                ' value is converted to a number, e.g. "12" gives UserDataViewID=
                                ' 12.
                                sSQL = Replace(sSQL, "#5#", IIf(oXMLElement.selectSingleNode("//cboDataView").text <> "", glCInt(oXMLElement.selectSingleNode("//cboDataView").text).ToString, "0"), True)
                            Case Else
                                sSQL = Replace(sSQL, "#4#", "''", True)
                                sSQL = Replace(sSQL, "#5#", "0", True)
                        End Select
                        sSQL = Replace(sSQL, "#6#", glCInt(oXMLElement.selectSingleNode("//cboForm").text), True)

                        glDBExecute(oClientInfo, sSQL)
                    End If

                    ' On UPDATE this is still the ID read from txtCurrReportID; on INSERT it is
                    ' the newly allocated ID.
                    Return CInt(sReportID)


                End If

            End If

        Catch exc As Exception
            ' Errors are logged with the method name and then rethrown, so the caller still sees
            ' the failure.
            oClientInfo.LogSysEvent("Error in glReportSave:" & vbCrLf & exc.Message)
            Throw exc
        End Try

    End Function

    ''' <summary>
    ''' Deletes the report row; with bWithDesign it first removes the linked print form and any of
    ''' its sections used by no other form.
    ''' </summary>
    Public Shared Function gbReportDelete(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, Optional ByVal bWithDesign As Boolean = False) As Boolean

        Try
            Dim lngRecordsets As Recordset
            Dim sSQL As String
            Dim sWhere As String = "ReportID=" & glCInt(sReportID)

            ' Without bWithDesign only the tdCustomReports row goes and the form stays, which is
            ' also the only way to delete a report whose form is shared.
            If bWithDesign Then
                Dim lFormID As Integer
                Dim sFormWhere As String
                lFormID = glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & glCInt(sReportID))
                sFormWhere = "FormID=" & gsCStr(lFormID) & " AND ReportID<>" & glCInt(sReportID)
                ' When another report uses the same form, the function leaves at once and returns
                ' False; nothing is deleted, not even this report's row.
                If glGetDBCount(oClientInfo, "tdCustomReports", sFormWhere) > 0 Then Exit Function

                sSQL = "SELECT * FROM tdPrintFormsSettings WHERE FORMID=" & gsCStr(lFormID)
                lngRecordsets = grsGetDBRecordsetDirect(oClientInfo, sSQL)
                ' Walks every member setting of the form; for each member the member type and its
                ' DesignType are looked up one by one.
                Do While Not lngRecordsets.EOF
                    Dim lMemberTypeID, lDesignType As Integer
                    lMemberTypeID = glGetDBValue(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(lngRecordsets.Fields("MemberID").Value))
                    lDesignType = glGetDBValue(oClientInfo, "DesignType", "tdPrintFormsMemberTypes", "MemberTypeID=" & gsCStr(lMemberTypeID))

                    ' A member is removed only when no other form lists it in tdPrintFormsSettings
                    ' and its DesignType is 0; other design types are left in place.
                    If glGetDBCount(oClientInfo, "tdPrintFormsSettings", "FormID<>" & gsCStr(lFormID) & " AND MemberID=" & gsCStr(lngRecordsets.Fields("MemberID").Value)) = 0 Then
                        'Delete Member only if not membership in another FormID
                        If lDesignType = 0 Then gbDeleteSection(oClientInfo, gsCStr(lngRecordsets.Fields("MemberID").Value))
                    End If
                    lngRecordsets.MoveNext()
                Loop
                lngRecordsets.Close()

                ' The form ID is read again from the report row, which still exists at this point
                ' because the row is deleted only afterwards.
                gbDeleteForm(oClientInfo, gsCStr(glGetDBValue(oClientInfo, "FormID", "tdCustomReports", sWhere)))
            End If

            ' The report row is deleted last so the FormID lookups above can still find it.
            glDBDelete(oClientInfo, "tdCustomReports", sWhere)

            ' Reached on both paths, with or without the design deletion.
            Return True

        Catch exc As Exception
            oClientInfo.LogSysEvent("Error in gbReportDelete:" & vbCrLf & exc.Message)
            Throw exc
        End Try

    End Function

    ''' <summary>
    ''' Copies a report row under a new ID and returns it, or returns 0 when the source report does
    ''' not exist.
    ''' </summary>
    Public Shared Function glReportCopy(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, ByVal sReportDesc As String, Optional ByVal bWithDesign As Boolean = False) As Integer

        Try
            Dim lngRecordsets As Recordset
            Dim sSQL As String
            Dim sWhere As String = "ReportID=" & glCInt(sReportID)

            'Get current record
            lngRecordsets = grsGetDBRecordset(oClientInfo, "*", "tdCustomReports", sWhere)

            ' The recordset is closed before leaving so no open source row is left behind.
            If lngRecordsets.EOF Then
                glReportCopy = 0
                lngRecordsets.Close()
                Exit Function
            End If

            Dim sNewID As String

            sNewID = gsCStr(glGetNextRecordID(oClientInfo, "tdCustomReports"))

            'Default description
            If sReportDesc = "" Then sReportDesc = Dictionary.gsTranslate(oClientInfo, "Kopie von_") & lngRecordsets.Fields("ReportDesc").sValue

            Dim lNewFormID As Integer
            ' The form is copied only when FormID is not null and the form still exists in
            ' tdPrintForms; otherwise lNewFormID keeps its default 0.
            If bWithDesign And Not IsDBNull(lngRecordsets.Fields("FormID").Value) Then
                If glGetDBCount(oClientInfo, "tdPrintForms", "FormID=" & gsCStr(lngRecordsets.Fields("FormID").Value)) > 0 Then
                    lNewFormID = gnCopyForm(oClientInfo, gsCStr(lngRecordsets.Fields("FormID").Value), sReportDesc, True)
                End If
            End If

            Dim lNewUserDataViewID As Integer
            ' Only data view reports (type 2) get their user data view copied, and only with
            ' bWithDesign.
            If bWithDesign And lngRecordsets.Fields("DataSourceType").lValue = 2 Then
                lNewUserDataViewID = dorrador.FrontendSystem.DataView.DataViewTools.glCopyUserDataView(oClientInfo, lngRecordsets.Fields("UserDataViewID").lValue, sReportDesc)
            End If

            sSQL = "INSERT tdCustomReports (ReportID,ReportDesc,DataSourceType,ReportingPage,DataViewName,UserDataViewID,FormID,CreateMenu, Owner)" _
                   & " VALUES (#1#,#2#,#3#,#4#,#5#,#6#,#7#,#8#,#9#)"

            sSQL = Replace(sSQL, "#1#", sNewID, True)
            sSQL = Replace(sSQL, "#2#", gs2Sql(sReportDesc), True)
            sSQL = Replace(sSQL, "#3#", gsCStr(lngRecordsets.Fields("DataSourceType").Value), True)
            sSQL = Replace(sSQL, "#4#", gs2Sql(IIf(IsDBNull(lngRecordsets.Fields("ReportingPage").Value), "", lngRecordsets.Fields("ReportingPage").sValue)), True)
            sSQL = Replace(sSQL, "#5#", gs2Sql(IIf(IsDBNull(lngRecordsets.Fields("DataViewName").Value), "", lngRecordsets.Fields("DataViewName").sValue)), True)
            ' With the design copied the new row points to the copied view; otherwise both reports
            ' share the original UserDataViewID.
            If bWithDesign And lngRecordsets.Fields("DataSourceType").lValue = 2 Then
                sSQL = Replace(sSQL, "#6#", CStr(lNewUserDataViewID), True)
            Else
                sSQL = Replace(sSQL, "#6#", gsCStr(lngRecordsets.Fields("UserDataViewID").lValue), True)
            End If

            ' Without bWithDesign the copy shares the source form, which makes gbReportDelete with
            ' bWithDesign refuse to delete either report while both exist; with bWithDesign a
            ' missing form leaves FormID 0.
            sSQL = Replace(sSQL, "#7#", IIf(bWithDesign, gsCStr(lNewFormID), gsCStr(lngRecordsets.Fields("FormID").Value)), True)
            sSQL = Replace(sSQL, "#8#", gsCStr(lngRecordsets.Fields("CreateMenu").lValue), True)
            sSQL = Replace(sSQL, "#9#", gs2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
            ' All source values are already in the SQL text, so the recordset is closed before the
            ' INSERT runs.
            lngRecordsets.Close()

            glDBExecute(oClientInfo, sSQL)

            Return CInt(sNewID)

        Catch exc As Exception
            oClientInfo.LogSysEvent("Error in glReportCopy:" & vbCrLf & exc.Message)
            Throw exc
        End Try

    End Function

    ''' <summary>
    ''' Returns a recordset shaped like tdPrintFormsActions listing the data codes available for the
    ''' report's data source; sources of type none or ad-hoc search return Nothing.
    ''' </summary>
    Public Shared Function grsGetDataSourceFieldNames(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, Optional ByVal lCurrGroupID As Integer = 0, Optional ByVal sParams As String = "") As Recordset

        Dim sReportingPage As String = ""
        Dim lReportingIF As IRptInterface
        Dim oRsDS As Recordset
        Dim i As Integer, lSkip As Integer
        Dim oRsActs As Recordset
        Dim oIPRHeader As clsRptHeader
        Dim lReturnCount As Integer, sFooterParamName As String = ""
        Dim oIPRFooter As clsRptFooter, oIPRFooterItem As clsRptFooterItem

        Dim oDataView As New DataView
        Dim oDVField As New DataViewField
        Dim oDVMethods As New DataViewMethods
        Dim oDVTools As New DataViewTools

        Dim colFields As Collection
        Dim oField As DynamicObject
        Dim sDVName As String = ""

        Dim sReportParams As String = ""
        Dim sReportClass As String = ""
        Dim sReportComponent As String = ""

        ' Stays Nothing for the type-none and ad-hoc cases, whose branches are empty.
        grsGetDataSourceFieldNames = Nothing

        Try

            Select Case glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", "ReportID=" & glCInt(sReportID))
                Case wfRptDataSource.rpt_StdNone

                Case wfRptDataSource.rpt_Default

                    ' ReportingPage holds the reporting name used as the key into tsReportingPage.
                    sReportingPage = gsGetDBValue(oClientInfo, "ReportingPage", "tdCustomReports", "ReportID=" & glCInt(sReportID))

                    'Vormalige Anzeigen  Anpassen,da in tdCustomReport das Feld ReportingPage den Namen der Reportingklasse
                    'aus dem Assemblyfeld hat

                    sReportComponent = gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName=" & gs2Sql(sReportingPage), , wfEnumDataSources.wfDataSourceData) & SysOptions.sVersion _
                                        & "." & gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName=" & gs2Sql(sReportingPage), , wfEnumDataSources.wfDataSourceData)
                    ' Both component and class are built from tsReportingPage columns with
                    ' SysOptions.sVersion inserted before the "." and the BusinessTask name.
                    sReportClass = gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", "ReportingName=" & gs2Sql(sReportingPage), , wfEnumDataSources.wfDataSourceData) & SysOptions.sVersion _
                                        & "." & gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName=" & gs2Sql(sReportingPage), , wfEnumDataSources.wfDataSourceData)
                    ' A reporting page with no BusinessComponent falls back to the standard report
                    ' component and class.
                    If gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName=" & gs2Sql(sReportingPage), , wfEnumDataSources.wfDataSourceData) = "" Then
                        sReportComponent = "wfRptStandard"
                        sReportClass = "dorrador.BusinessTasks.Reporting.Standard.StdReport"
                    Else
                        If sReportClass <> "" Then

                        Else

                            ' A component name starting with "wfrpt" (any case) has those five
                            ' letters dropped when forming the namespace, e.g. "wfRptSales" gives
                            ' "dorrador.BusinessTasks.Reporting.Sales.".
                            If LCase(Left(sReportComponent, 5)) = "wfrpt" Then
                                sReportClass = "dorrador.BusinessTasks.Reporting." & Mid(sReportComponent, 6) & "." & sReportClass
                            Else
                                sReportClass = "dorrador.BusinessTasks.Reporting." & sReportComponent & "." & sReportClass
                            End If
                        End If

                    End If

                    ' The reporting object is created at run time from the component and class
                    ' names, so an unknown name fails here and reaches the Catch block.
                    lReportingIF = CreateObject(sReportComponent, sReportClass)
                    ' Explicit sParams take priority; otherwise the parameters stored for this
                    ' client under "ReportParams" are used.
                    If sParams = "" Then
                        sReportParams = gsGetClientValue(oClientInfo, "ReportParams")
                    Else
                        sReportParams = sParams
                    End If

                    ' The body is fetched only to read its column names; the header, group footer
                    ' and footer calls below get the same parameters.
                    oRsDS = lReportingIF.grsGetRptBody(oClientInfo, sReportParams, -1)
                    ' The condition 0=1 returns no rows, giving an empty recordset with the action
                    ' table's columns for adding new rows.
                    oRsActs = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")
                    oRsDS.MoveFirst()
                    If Not oRsDS.EOF Then
                        For i = 0 To oRsDS.Fields.Count - 1
                            ' Columns whose names contain "hidden" or "Entity" are left out and
                            ' not counted in lSkip.
                            If InStr(1, oRsDS.Fields(i).Name, "hidden") = 0 And InStr(1, oRsDS.Fields(i).Name, "Entity") = 0 Then
                                ' lSkip counts listed columns that are neither blank-named nor
                                ' group titles. It is the index into the header items, so header
                                ' descriptions stay aligned even when hidden columns sit in
                                ' between.
                                lSkip = lSkip + 1

                                oRsActs.AddNew()
                                ' The action ID follows the source column position, e.g. column 3
                                ' gets 153, so IDs can have gaps where columns were skipped.
                                oRsActs.Fields("Actionid").Value = 150 + i
                                If oRsDS.Fields(i).Name = "" Then
                                    'Temporär ID nur nutzen, da Name evtl leerString ist
                                    oRsActs.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Feld") & "(" & gsCStr(i) & ")"
                                    ' An unnamed column is referenced by its position, e.g. column
                                    ' 2 gives "$2,0$".
                                    oRsActs.Fields("ActionText").Value = "$" & gsCStr(i) & ",0$"
                                ElseIf InStr(1, oRsDS.Fields(i).Name, "rptGroup") > 0 Then
                                    'Achtung: für evtl nach Gruppenwechsel folgende Datencode-Kette
                                    ' Sonst wird sie nicht "übersprungen" 
                                    lSkip = lSkip - 1

                                    'Achtung: für evtl nach Gruppenwechsel folgende Datencode-Kette
                                    ' Sprungomarke ist mit einem unique-Wert als Name des Datacodes definiert
                                    oRsActs.Fields("ActionDesc").Value = Replace(gsCStr(oRsDS.Fields(i).Name), "rptGroup", "Gruppentitel-", False)
                                    oRsActs.Fields("ActionText").Value = "$" & gsCStr(oRsDS.Fields(i).Name) & ",0$"
                                    oRsActs.Fields("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie diesen Befehl in eine gesonderte Zeile unterhalb der Überschrift-Zeile ein.")
                                Else
                                    ' The header is requested again for every ordinary column;
                                    ' when none is returned the raw column name is shown instead.
                                    oIPRHeader = lReportingIF.goGetRptHeader(oClientInfo, sReportParams)
                                    If oIPRHeader Is Nothing Then
                                        oRsActs.Fields("ActionDesc").Value = oRsDS.Fields(i).Name
                                    Else
                                        oRsActs.Fields("ActionDesc").Value = gsCStr(oIPRHeader.gcolGetItems.Item(lSkip).sDesc)
                                    End If
                                    oRsActs.Fields("ActionText").Value = "$" & oRsDS.Fields(i).Name & ",0$"
                                End If
                                oRsActs.Fields("Edition").Value = "*"
                            End If
                        Next

                        'Add Userdatacodes
                        oRsActs.AddNew()
                        ' A fixed entry with ID 999 is always added after the column list so users
                        ' can enter free text or data codes.
                        oRsActs.Fields("Actionid").Value = 999
                        oRsActs.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Benutzer-Befehl")
                        oRsActs.Fields("ActionText").Value = "$DataCode,0$"
                        'Hinweis, um zu befehlen mit vorgegebenen Datacodes Texte einzugeben
                        oRsActs.Fields("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie in einem solchen Feld beliebigen Text oder DataCodes ein.")
                        'Gruppenfußfeld-Code
                        oIPRFooter = lReportingIF.goGetRptGroupFooter(oClientInfo, sReportParams, sFooterParamName)
                        ' Footer numbering restarts at 1 for each footer kind; group footer
                        ' entries get IDs 171, 172, ... and the code "$RPTGROUPFOOTER,n$".
                        lReturnCount = 1
                        If Not oIPRFooter Is Nothing Then
                            If oIPRFooter.gcolGetItems.Count > 0 Then
                                For Each oIPRFooterItem In oIPRFooter.gcolGetItems
                                    oRsActs.AddNew()
                                    oRsActs.Fields("Actionid").Value = 170 + lReturnCount
                                    If oIPRFooterItem.sName = "" Then
                                        oRsActs.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Gruppenfuß-Feld") & "(" & gsCStr(lReturnCount) & ")"
                                    Else
                                        oRsActs.Fields("ActionDesc").Value = oIPRFooterItem.sName & "," & oIPRFooterItem.sDesc
                                    End If
                                    oRsActs.Fields("ActionText").Value = "$RPTGROUPFOOTER," & gsCStr(lReturnCount) & "$"
                                    oRsActs.Fields("Edition").Value = "*"
                                    lReturnCount = lReturnCount + 1
                                Next
                            End If
                        End If

                        oIPRFooter = Nothing

                        'Berichtsfußfeld-Code
                        oIPRFooter = lReportingIF.goGetRptFooter(oClientInfo, sReportParams, sFooterParamName)
                        lReturnCount = 1
                        If Not oIPRFooter Is Nothing Then
                            If oIPRFooter.gcolGetItems.Count > 0 Then
                                For Each oIPRFooterItem In oIPRFooter.gcolGetItems
                                    oRsActs.AddNew()
                                    ' Report footer entries get IDs 191, 192, ... and
                                    ' "$RPTFOOTER,n$", with n counting from 1 in item order.
                                    oRsActs.Fields("Actionid").Value = 190 + lReturnCount
                                    If oIPRFooterItem.sName = "" Then
                                        oRsActs.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Berichtsfuß-Feld") & "(" & gsCStr(lReturnCount) & ")"
                                    Else
                                        oRsActs.Fields("ActionDesc").Value = oIPRFooterItem.sName & "," & oIPRFooterItem.sDesc
                                    End If
                                    oRsActs.Fields("ActionText").Value = "$RPTFOOTER," & gsCStr(lReturnCount) & "$"
                                    oRsActs.Fields("Edition").Value = "*"
                                    lReturnCount = lReturnCount + 1
                                Next
                            End If
                        End If

                        oIPRFooter = Nothing

                    Else
                        oRsActs.AddNew()
                        ' The loop never ran here, so i is still 0 and the single notice row gets
                        ' ID 150.
                        oRsActs.Fields("Actionid").Value = 150 + i
                        oRsActs.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current datasource.")
                        oRsActs.Fields("ActionText").Value = ""
                    End If

                    ' The list is rewound so callers read it from the first row.
                    oRsActs.MoveFirst()
                    grsGetDataSourceFieldNames = oRsActs

                    oRsDS.Close()
                    lReportingIF = Nothing

                Case wfRptDataSource.rpt_UserDataView
                    Dim lUserDataViewID As Integer

                    ' The report row stores which user data view supplies the fields.
                    lUserDataViewID = glGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", "ReportID=" & glCInt(sReportID))

                    oDataView.bInit(oClientInfo, lUserDataViewID)

                    colFields = DataViewTools.gcolGetUserDataViewFieldsAll(oClientInfo, lUserDataViewID)
                    oRsActs = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")
                    ' With a group ID only fields whose DVName matches that group's data view
                    ' table are listed; 0 lists fields of all tables.
                    If lCurrGroupID <> 0 Then       'Only show fields from current group
                        sDVName = oDataView.DataViewTables(lCurrGroupID).sDataViewName
                    End If
                    ' Numbering starts at 1 here, so the first field gets ID 151, unlike the
                    ' column-based IDs of the reporting branch.
                    lSkip = 1
                    If Not colFields Is Nothing Then
                        If colFields.Count > 0 Then
                            For Each oField In colFields
                                If oField.sProp("DVName") = sDVName Or lCurrGroupID = 0 Then
                                    'Only show fields of current group
                                    oRsActs.AddNew()
                                    oRsActs.Fields("Actionid").Value = 150 + lSkip
                                    oRsActs.Fields("ActionDesc").Value = oField.sProp("FieldDesc")
                                    ' The data code joins the view name and field name, e.g.
                                    ' DVName "Orders" and FieldName "Total" give
                                    ' "$Orders_Total,0$".
                                    oRsActs.Fields("ActionText").Value = "$" & oField.sProp("DVName") & "_" & oField.sProp("FieldName") & "," & gsCStr(0) & "$"
                                    oRsActs.Fields("ActionInfoText").Value = oField.sProp("DVDesc")
                                    oRsActs.Fields("Edition").Value = "*"
                                    lSkip = lSkip + 1
                                End If
                            Next
                        End If
                    Else
                        oRsActs.AddNew()
                        ' A missing field collection yields a single notice row with ID 151 and an
                        ' empty action text.
                        oRsActs.Fields("Actionid").Value = 150 + lSkip
                        oRsActs.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current dataview.")
                        oRsActs.Fields("ActionText").Value = ""
                    End If

                    oRsActs.MoveFirst()
                    Return oRsActs

                ' Ad-hoc search sources produce no list and return Nothing.
                Case wfRptDataSource.rpt_SearchAdHoc

            End Select


        Catch exc As Exception
            oClientInfo.LogSysEvent("Error in grsGetDataSourceFieldNames:" & vbCrLf & exc.Message)
            Throw exc
        End Try

    End Function

    ''' <summary>
    ''' Reads the value of a name from a "Name:value;" string, or "" when the string is empty or the
    ''' name is not found.
    ''' </summary>
    Public Shared Function gsGetTagValue(ByVal sTagString As String, ByVal sValueName As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim iDif As Integer

        If sTagString = "" Then Return ""

        ' The name is matched as plain text, so the first occurrence wins even inside a longer
        ' name.
        iStart = InStr(1, sTagString, sValueName)
        If iStart = 0 Then Return ""
        iEnd = InStr(iStart, sTagString, ";")
        ' Moves past the name and its colon. For "ColWidth:100;RowHeight:0.5;" and "RowHeight",
        ' the start goes from 14 to 24, the ";" is at 27, and the result is the 3 characters
        ' "0.5".
        iStart = iStart + Len(sValueName) + 1

        iDif = iEnd - iStart
        Return Mid(sTagString, iStart, Math.Abs(iDif))

    End Function

    ''' <summary>
    ''' Returns the string with the name's value replaced, or with "Name:value;" appended when the
    ''' name is absent; sValue itself is not changed.
    ''' </summary>
    Public Shared Function gsSetTagValue(ByVal sTagString As String, ByVal sValueName As String, ByRef sValue As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = InStr(1, sTagString, sValueName)
        ' For an absent name the pair is appended, e.g. "A:1;" with name "B" and value "2" becomes
        ' "A:1;B:2;".
        If iStart = 0 Then
            sTagString = sTagString & sValueName & ":" & sValue & ";"
            Return sTagString
        End If

        iEnd = InStr(iStart, sTagString, ";")
        iStart = iStart + Len(sValueName) + 1

        ' Keeps everything up to the colon and everything from the ";" on, e.g. setting RowHeight
        ' to "1" in "ColWidth:100;RowHeight:0.5;" gives "ColWidth:100;RowHeight:1;".
        Return Left(sTagString, iStart - 1) & sValue & Mid(sTagString, iEnd)

    End Function

End Class
