' Builds short HTML descriptions of print-form member content for the designer, converts stored
' print batches into server-print files, and offers small text and tag-string helpers plus
' wrappers over the PrintServices form and section routines. gsGetContentDesc reads a member's
' content row and, depending on its action ID and the member type's design type, labels it as user
' text, custom content or a list of resolved InfoView, DataView field and action descriptions; it
' uses msConvert2Plain and msRemoveDataCodes to build an 80-character preview.
' glConvertBatchToServerprint walks the batch rows in order and parses each row's XML parameters.
' It renders one or more forms per row as either a SmartReport or order HTML, writes the print and
' print-info files, stamps DatePrinted and advances order states. gsGetTagValue and gsSetTagValue
' read and write "Name:value;" pairs in a flat string.
Partial Public Class ToolFunctions

    ''' <summary>
    ''' Returns "" when no content row exists for the member, row and column, or when the chosen
    ''' branch yields no text. sActionText, when given, replaces the stored ActionText for every
    ''' parse and preview below.
    ''' </summary>
    Public Shared Function gsGetContentDesc(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lMemberID As Integer, ByVal lRow As Integer, ByVal lCol As Integer, Optional ByVal sActionText As String = "") As String

        Dim rs As Sys.Data.Recordset
        Dim rsAmount As Sys.Data.Recordset
        Dim sSQL As String = ""
        Dim sInfoViews As String = ""
        Dim sActions As String = ""
        Dim vntActions() As String
        Dim sAction As String = ""
        Dim lCnt As Integer
        Dim sContent As String = ""
        Dim lDT As Integer
        Dim lDesignType As Integer

        gsGetContentDesc = ""

        ' The member type ID is read through the value cache. It selects the design type and,
        ' further down, restricts the action lookup to actions of this member type.
        lDT = Sys.Tools.DataTypeFunctions.glCInt(Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & lMemberID,, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
        lDesignType = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DesignType", "tdPrintFormsMemberTypes", "MemberTypeID=" & lDT,, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=" & lMemberID & " AND Row=" & lRow & " AND Col=" & lCol

        rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

        If Not rs.EOF Then


            ' Field-action parsing is used for action IDs above 20 or any positive design type.
            ' The Else branch therefore only sees action IDs up to 20 with a design type that is
            ' not positive.
            If rs("ActionID").lValue > 20 Or lDesignType > 0 Then

                If sActionText = "" Then
                    sActions = msGetFieldActions(rs("ActionText").sValue)
                Else
                    sActions = msGetFieldActions(sActionText)

                End If

                ' The string is normalised to "" so that the empty check below catches both forms
                ' of an empty result.
                If sActions = vbNullString Then sActions = ""
                ' The ";"-separated tokens are split off before the loop. sActions is reused below
                ' as an accumulator without affecting the loop bounds.
                vntActions = Sys.Tools.StringFunctions.Split(sActions, ";")

                If sActions = "" Then
                    If lDesignType = 0 Then
                        ' With design type 0 and no field actions, a fixed translated label is
                        ' returned instead of a preview.
                        gsGetContentDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "angepasster Inhalt")
                    Else
                        Dim sContent_Temp As String
                        If sActionText = "" Then
                            sContent_Temp = rs("ActionText").sValue
                            sContent = msConvert2Plain(sContent_Temp)
                        Else
                            sContent = msConvert2Plain(sActionText)
                        End If
                        If sContent <> "" Then
                            ' The preview is the label followed by at most 80 plain-text
                            ' characters in small white text. Longer text gets "..." appended, so
                            ' 100 characters show as 80 plus "...".
                            gsGetContentDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Benutzertext") _
                                 & "<DIV><font style='font-size=7;Color=white'>" & Sys.Tools.StringFunctions.Left(sContent, 80) _
                                 & Sys.Tools.BasicFunctions.IIf(sContent.Length > 80, "...", "") _
                                 & "</font></DIV>"
                            gsGetContentDesc = gsGetContentDesc


                        Else
                            gsGetContentDesc = ""
                        End If
                    End If
                Else
                    ' Tokens containing "_" are resolved as InfoView or DataView field references
                    ' only for design type 0. With a positive design type every token goes to the
                    ' action lookup, so sInfoViews stays empty and the DataCode label is returned.
                    For lCnt = 0 To vntActions.Length - 1

                        If Sys.Tools.StringFunctions.InStr(1, vntActions(lCnt), "_") > 0 And lDesignType = 0 Then
                            'InfoView, Dataview
                            Dim sSection As String = ""
                            Dim sID As String = ""
                            ' Drops the first character of the part before "_". A token
                            ' "{Orders_Amount,2}" gives section "Orders".
                            sSection = Sys.Tools.StringFunctions.Mid(Sys.Tools.StringFunctions.Split(vntActions(lCnt), "_")(0), 2)
                            sID = Sys.Tools.StringFunctions.Split(vntActions(lCnt), "_")(1)
                            ' Drops the last character of the part after "_" and keeps only what
                            ' precedes a comma. "Amount,2}" becomes "Amount,2" and then "Amount".
                            ' Only the first two "_"-separated parts are used.
                            sID = Sys.Tools.StringFunctions.Mid(sID, 1, sID.Length - 1)
                            If Sys.Tools.StringFunctions.InStr(1, sID, ",") > 0 Then

                                sID = Sys.Tools.StringFunctions.Split(sID, ",")(0)
                            End If

                            ' The literal section name "InfoView" selects an InfoView by name. Any
                            ' other section is treated as a DataView name, and the ID as one of
                            ' its field names.
                            If sSection = "InfoView" Then

                                sSQL = "SELECT * FROM tsInfoViews WHERE InfoViewName = " & Sys.Data.DataTools.gsStr2Sql(sID)
                                rsAmount = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                                If Not rsAmount.EOF Then
                                    ' Descriptions are joined with "&nbsp" and have apostrophes
                                    ' removed. A name with no matching row adds nothing.
                                    sInfoViews = sInfoViews & Sys.Tools.BasicFunctions.IIf(sInfoViews <> "", "&nbsp", "") & Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, rsAmount("InfoviewDesc").sValue), "'", "")
                                End If
                            Else
                                ' The DataView field description is added like an InfoView
                                ' description, joined with "&nbsp" and with apostrophes removed. A
                                ' field with no matching row adds nothing.
                                sSQL = "SELECT * FROM tsDataViewFields WHERE DataViewName = " & Sys.Data.DataTools.gsStr2Sql(sSection) & " AND FieldName=" & Sys.Data.DataTools.gsStr2Sql(sID)
                                rsAmount = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                                If Not rsAmount.EOF Then
                                    sInfoViews = sInfoViews & Sys.Tools.BasicFunctions.IIf(sInfoViews <> "", "&nbsp", "") & Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, rsAmount("FieldDesc").sValue), "'", "")
                                End If
                            End If
                        Else
                            ' The token is quoted with gsStr2Sql before the SQL is built. Actions
                            ' are matched on their text and the member type from the cache.
                            sAction = Sys.Data.DataTools.gsStr2Sql(vntActions(lCnt))
                            sSQL = "SELECT * FROM tdPrintFormsActions WHERE ActionText = " & sAction & " AND MemberTypeID=" & lDT
                            rsAmount = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

                            If Not rsAmount.EOF Then
                                'Actions
                                While Not rsAmount.EOF
                                    ' Every matching action row adds its translated description,
                                    ' followed by ",<br>", to sActions.
                                    sActions = sActions & Sys.Tools.BasicFunctions.IIf(sActions <> "", "&nbsp", "") & Sys.Main.Dictionary.gsTranslate(oClientInfo, rsAmount("ActionDesc").sValue)
                                    If sActions <> "" Then sActions = sActions & ",<br>"
                                    rsAmount.MoveNext()
                                End While

                            End If


                        End If
                    Next
                    ' When no InfoView or DataView field resolved, the translated DataCode label
                    ' is the whole result and no preview is added.
                    If sInfoViews = "" Then
                        gsGetContentDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "benutzerdef. DataCode")

                    Else
                        ' sSQL holds the last query built in this method, which contains "SELECT".
                        ' The translated query label is therefore put before the resolved list.
                        If Sys.Tools.StringFunctions.InStr(1, sSQL, "SELECT") > 0 Then
                            sInfoViews = Sys.Main.Dictionary.gsTranslate(oClientInfo, "SQL-Datenabfrage") & ",<br>" & sInfoViews
                        End If
                        If sActionText = "" Then
                            Dim sContent_Temp As String
                            sContent_Temp = rs("ActionText").sValue

                            sContent = msConvert2Plain(sContent_Temp)
                            ' For this branch the preview also has "$...$" data codes stripped, so
                            ' only surrounding user text is shown.
                            sContent = msRemoveDataCodes(sContent)
                        Else
                            sContent = msConvert2Plain(sActionText)
                            sContent = msRemoveDataCodes(sContent)
                        End If
                        If sContent <> "" Then
                            sInfoViews = sInfoViews _
                                 & "<DIV><font style='font-size=7;Color=white'>" & Sys.Tools.StringFunctions.Left(sContent, 80) _
                                 & Sys.Tools.BasicFunctions.IIf(sContent.Length > 80, "...", "") _
                                 & "</font></DIV>"


                        Else

                        End If

                        gsGetContentDesc = sInfoViews
                    End If
                End If
            Else

                ' Action ID 0 marks plain user text. It is shown as the label plus an 80-character
                ' preview, or "" if the text is empty after stripping tags.
                If rs("ActionID").lValue = 0 Then

                    If sActionText = "" Then
                        Dim sContent_Temp As String
                        sContent_Temp = rs("ActionText").sValue
                        sContent = msConvert2Plain(sContent_Temp)
                    Else
                        sContent = msConvert2Plain(sActionText)
                    End If
                    If sContent <> "" Then

                        gsGetContentDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Benutzertext") _
                             & "<DIV><font style='font-size=7;Color=white'>" & Sys.Tools.StringFunctions.Left(sContent, 80) _
                             & Sys.Tools.BasicFunctions.IIf(sContent.Length > 80, "...", "") _
                             & "</font></DIV>"
                    Else

                    End If
                Else
                    'bei Member Text nur Content anzeigen, weil bereits in Actiontext aufbereitet
                    If lDesignType = 0 Then
                        ' For other low action IDs with design type 0, the stored Content column
                        ' is returned unchanged.
                        gsGetContentDesc = rs("Content").sValue
                    Else
                        If sActionText = "" Then
                            Dim sContent_Temp As String
                            sContent_Temp = rs("ActionText").sValue
                            sContent = msConvert2Plain(sContent_Temp)
                        Else
                            sContent = msConvert2Plain(sActionText)
                        End If
                        If sContent <> "" Then

                            gsGetContentDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Benutzertext") _
                                 & "<DIV><font style='font-size=7;Color=white'>" & Sys.Tools.StringFunctions.Left(sContent, 80) _
                                 & Sys.Tools.BasicFunctions.IIf(sContent.Length > 80, "...", "") _
                                 & "</font></DIV>"
                            gsGetContentDesc = gsGetContentDesc


                        Else
                        End If
                    End If
                End If
            End If

        Else
        End If


    End Function

    ''' <summary>
    ''' Forwards with bUseServerPrintForms False, so each batch row prints only the FormID stored in
    ''' its XML.
    ''' </summary>
    Public Shared Function glConvertBatchToServerprint(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lBatchID As Integer, Optional bOnlyNotPrinted As Boolean = True) As Integer
        Return glConvertBatchToServerprint(oClientInfo, lBatchID, bOnlyNotPrinted, False)
    End Function

    ''' <summary>
    ''' Returns the number of non-SmartReport forms whose batch row was stamped as printed. The
    ''' count is per form, so a row printed with three forms adds 3. Any exception ends the whole
    ''' batch, logs, and returns 0.
    ''' </summary>
    Public Shared Function glConvertBatchToServerprint(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lBatchID As Integer, bOnlyNotPrinted As Boolean, ByVal bUseServerPrintForms As Boolean) As Integer

        Dim lCnt As Integer
        Try
            Dim sCommand As String

            Dim rs As Sys.Data.Recordset
            Dim sDataViews As String = ""
            Dim sOrderType As String
            Dim sFormID As String
            Dim sRecordID As String
            Dim sServerPrintPath As String
            Dim sPrint As String
            Dim xml As Sys.Xml.XmlDocument
            Dim lBatchTypeID As Integer
            Dim sOrderBy As String
            Dim bIsPDF As Boolean
            Dim bSmallPdf As Boolean
            Dim bError As Boolean = False

            lBatchTypeID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BatchTypeID", "tsPrintBatches", "BatchID=" & lBatchID,, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' A general property keyed by batch type, for example "BatchPrint_OrderBy_2", supplies
            ' an ORDER BY clause for order batches.
            sOrderBy = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "BatchPrint_OrderBy_" & lBatchTypeID)

            sCommand = "SELECT tsPrintBatch.*,tsPrintBatches.* " _
            & " FROM tsPrintBatch  " _
            & " JOIN tsPrintBatches ON tsPrintBatch.BatchID= tsPrintBatches.BatchID "

            ' The sales or purchase order table is left-joined only when an ORDER BY property
            ' exists, so that its columns can be used in that clause.
            If lBatchTypeID = Processing.Enumerations.wfEnumBatchType.OrderDocuments And sOrderBy <> "" Then
                sCommand = sCommand & " LEFT JOIN tdSalesOrders ON tsPrintBatch.RecordID=tdSalesOrders.OrderID "
            ElseIf lBatchTypeID = Processing.Enumerations.wfEnumBatchType.PurchaseOrderDocuments And sOrderBy <> "" Then
                sCommand = sCommand & " LEFT JOIN tdPurchaseOrders ON tsPrintBatch.RecordID=tdPurchaseOrders.OrderID "
            End If

            sCommand = sCommand & " WHERE tsPrintBatches.BatchID=" & lBatchID

            ' By default, rows that already have a DatePrinted are skipped, so a rerun prints only
            ' what is left.
            If bOnlyNotPrinted Then
                sCommand = sCommand & " AND tsPrintBatch.DatePrinted is NULL"
            End If

            If (lBatchTypeID = Processing.Enumerations.wfEnumBatchType.OrderDocuments Or lBatchTypeID = Processing.Enumerations.wfEnumBatchType.PurchaseOrderDocuments) And sOrderBy <> "" Then

                sCommand = sCommand & " ORDER BY " & sOrderBy

            Else
                ' Without a configured order, rows are processed in BatchDataID order.
                sCommand = sCommand & " ORDER BY BatchDataID "
            End If
            ' Batches of this type always use the single stored form, whatever the caller passed.
            If lBatchTypeID = Processing.Enumerations.wfEnumBatchType.OtherCalculateDocument Then
                bUseServerPrintForms = False
            End If

            rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sCommand)

            While Not rs.EOF
                Dim sServerPrintString As New Sys.Tools.FastString
                Dim bSmallError As Boolean = False

                xml = New Sys.Xml.XmlDocument
                ' bError is reset per row, so one unparsable row is logged and skipped without
                ' stopping the others.
                bError = False

                'Set PDF version
                Dim lPDFVersion As Integer = Sys.Tools.DataTypeFunctions.glCInt(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "ServerPrintPDF"))
                ' The property maps 0 to HTML output and -1 to PDF. The value 2 also chooses PDF,
                ' with bSmallPdf set when glGetPDFVersion returns 7 or more. The mode is also
                ' stored in the session cache under "AspPrint".
                Select Case lPDFVersion
                    Case 0
                        bIsPDF = False
                        oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", 0)
                    Case -1
                        bIsPDF = True
                        oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
                    Case 2
                        If glGetPDFVersion() < 7 Then
                            bSmallPdf = False
                        Else
                            bSmallPdf = True
                        End If
                        bIsPDF = True
                        oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
                End Select
                Try
                    xml.loadXML(rs("Parameter").sValue)
                Catch ex As Exception
                    ' An unparsable Parameter value is logged with its BatchDataID. The row is not
                    ' stamped and stays pending for the next run.
                    oClientInfo.LogSysEvent("Error converting Batchprint Data to server print file, file was not created ,BatchDataID:" & rs("BatchDataID").lValue)
                    bError = True
                End Try
                If bError = False Then

                    ' OrderType, FormID and RecordID must all be present in the XML. A missing
                    ' node raises an exception that the outer Catch turns into an abort of the
                    ' whole batch.
                    sOrderType = xml.selectSingleNode("//OrderType").text
                    sFormID = xml.selectSingleNode("//FormID").text
                    sRecordID = xml.selectSingleNode("//RecordID").text

                    Dim sFormsToPrint As String
                    Dim sPrintInfoText As String
                    Dim vntPrintInfoText As String()
                    Dim lFormCnt As Integer
                    If bUseServerPrintForms Then
                        ' In server-form mode the forms come from gsGetFormsToPrint as a ";" list.
                        ' A matching ";" list of print-info texts is read from a client value and
                        ' indexed in parallel by form position.
                        sFormsToPrint = BusinessTasks.PrintServices.ToolFunctions.gsGetFormsToPrint(oClientInfo, sRecordID, sOrderType, False, BusinessTasks.PrintServices.ToolFunctions.wfEnumPrintFormTypes.DirectOrServer, True)
                        vntPrintInfoText = Sys.Tools.StringFunctions.Split(sFormsToPrint, ";")
                        sPrintInfoText = Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "PrintVariants_PrintInfoText2")
                    Else
                        ReDim vntPrintInfoText(0)
                        vntPrintInfoText(0) = sFormID
                        sPrintInfoText = ""
                    End If

                    ' sSplits must have at least as many entries as there are forms. A shorter
                    ' list raises an out-of-range error that reaches the outer Catch.
                    Dim sSplits As String() = Sys.Tools.StringFunctions.Split(sPrintInfoText, ";")

                    For lFormCnt = 0 To Sys.Tools.BasicFunctions.UBound(vntPrintInfoText)
                        sFormID = vntPrintInfoText(lFormCnt)
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "PrintVariants_PrintInfoText", sSplits(lFormCnt))

                        ' When the XML carries a PPSOrderID, report parameters for an
                        ' AddressesList report with that ID are stored as a client value before
                        ' each form is rendered.
                        If (Not xml.selectSingleNode("//PPSOrderID") Is Nothing) Then
                            Dim lPPSOrderID As Integer = Sys.Tools.DataTypeFunctions.glCInt(xml.selectSingleNode("//PPSOrderID").text)
                            Dim sReportParams As String = ""
                            sReportParams = "<DlgParams><REPORT>AddressesList</REPORT><PPSOrderID>" & lPPSOrderID & "</PPSOrderID></DlgParams>"
                            Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ReportParams", sReportParams)
                        End If
                        Dim lPrintType As Integer = 0
                        Dim lValue As Integer = 0

                        ' Batch types 2 to 5 map to print types 1, 2, 4 and 5, each with the
                        ' record ID as the value. Other types leave both at 0.
                        If rs("BatchTypeID").lValue = 2 Then
                            'Orders
                            lPrintType = 1
                            lValue = Sys.Tools.DataTypeFunctions.glCInt(sRecordID)
                        ElseIf rs("BatchTypeID").lValue = 3 Then
                            'Purchase
                            lPrintType = 2
                            lValue = Sys.Tools.DataTypeFunctions.glCInt(sRecordID)
                        ElseIf rs("BatchTypeID").lValue = 4 Then
                            'Sales Prented Records
                            lPrintType = 4
                            lValue = Sys.Tools.DataTypeFunctions.glCInt(sRecordID)
                        ElseIf rs("BatchTypeID").lValue = 5 Then
                            'Sales Other Calc Documents
                            lPrintType = 5
                            lValue = Sys.Tools.DataTypeFunctions.glCInt(sRecordID)
                        End If

                        Dim lReportID As Integer

                        lReportID = 0
                        ' A form ID starting with "SR" names a SmartReport whose number follows
                        ' the prefix. "SR12" loads report 12. lReportID then stays nonzero, so the
                        ' archive and counting step further down is skipped for it.
                        If Left(sFormID, 2) = "SR" Then
                            Dim sPrintField As String = "txtOrderID"
                            ' Type 5 batches pass the record ID into the SmartReport's
                            ' txtPPSPrintJobID parameter instead of txtOrderID.
                            If rs("BatchTypeID").lValue = 5 Then
                                'Sonderfall OtherCalcDocuments

                                sPrintField = "txtPPSPrintJobID"
                            End If

                            Dim oSmart As New FrontendSystem.AspReports.SmartReport

                            lReportID = Sys.Tools.DataTypeFunctions.glCInt(Mid(sFormID, 3))
                            oSmart.bFormatNamesWithReportID = True

                            ' The report is rendered only when it initialises. The record ID is
                            ' fixed as a parameter for every section, and the print language is
                            ' resolved for this order.
                            If oSmart.bInitReport(oClientInfo, lReportID, False) Then

                                Call FrontendSystem.AspReports.SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oSmart, sPrintField, sRecordID)
                                oSmart.sPrintLanguage = ToolFunctions.gsGetLanguage(oClientInfo, sOrderType, lValue)
                                gsCreateServerPrintSmartReport(oClientInfo, lReportID, oSmart.gsGetHTML(), lPrintType, lValue)
                            End If


                        Else

                            ' Non-SmartReport forms are rendered as order HTML for the record ID
                            ' and numeric form ID.
                            sServerPrintString = DataFunctions.gfsGetOrderHTML(oClientInfo, CType(sRecordID, Integer), Sys.Tools.DataTypeFunctions.glCInt(sFormID), sOrderType, False)

                            Dim sPageDisplayParams As String

                            sPageDisplayParams = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & Sys.Tools.DataTypeFunctions.glCInt(sFormID))

                            ' A form with PageDisplayParams ">1" must produce the main-table
                            ' marker. Without it the form is flagged, so no file is written and
                            ' the row is not stamped for this form.
                            If Sys.Tools.StringFunctions.InStr(1, sServerPrintString.sString, "<!--  ######## Open Main Table ####### -->") = 0 And sPageDisplayParams = ">1" Then

                                bSmallError = True
                            End If

                            If bSmallError = False Then
                                If Sys.Tools.StringFunctions.InStr(1, sServerPrintString.sString, "<!--  ######## Open Main Table ####### -->") > 0 And sPageDisplayParams = ">1" Then
                                    'Wenn ">1", dann jede Seite eigene Funktion aufrufen
                                    Dim sServerPrinttring_Temp As String = sServerPrintString.sString
                                    sServerPrintString.bClear()

                                    ' The first upper-case PAGE-BREAK-BEFORE style is searched
                                    ' for, then the lower-case page-break-after one.
                                    Dim lPos As Integer = Sys.Tools.StringFunctions.InStr(1, sServerPrinttring_Temp, "style='PAGE-BREAK-BEFORE")
                                    If lPos <= 0 Then
                                        lPos = Sys.Tools.StringFunctions.InStr(1, sServerPrinttring_Temp, "style='page-break-after")

                                    End If
                                    If lPos > 0 Then
                                        ' Keeps the text up to lPos+8 and resumes at lPos+10,
                                        ' which drops the tenth character of the match.
                                        ' "PAGE-BREAK-BEFORE" becomes "PAE-BREAK-BEFORE", so that
                                        ' first page-break style no longer matches.
                                        sServerPrintString.bAppend(Sys.Tools.StringFunctions.Left(sServerPrinttring_Temp, lPos + 8))
                                        sServerPrintString.bAppend(Sys.Tools.StringFunctions.Mid(sServerPrinttring_Temp, lPos + 10))
                                    Else
                                        sServerPrintString.bAppend(sServerPrinttring_Temp)
                                    End If

                                End If
                                sServerPrintPath = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "ServerPrintPath"))

                                Dim lCopyCount As Integer = 1

                                ' The HTML, identifiers, path, copy count and recordset are passed
                                ' to "BatchPrintProcess" before-event handlers. Handlers may
                                ' cancel, or change ServerPrintPath and CopyCount.
                                Dim oProp As New Sys.Tools.DynamicObject
                                oProp.Prop("OrderHTML") = sServerPrintString
                                oProp.Prop("OrderType") = sOrderType
                                oProp.Prop("OrderID") = Sys.Tools.DataTypeFunctions.glCInt(sRecordID)
                                oProp.Prop("FormID") = sFormID
                                oProp.Prop("ServerPrintPath") = sServerPrintPath
                                oProp.Prop("CopyCount") = lCopyCount
                                oProp.Prop("Recordset") = rs

                                Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BatchPrintProcess", "ServerPrint", "", oProp)

                                If oProp.bProp("CancelPrint", False) = True Then
                                    ' Cancelling returns 0 at once for the whole batch, even
                                    ' though earlier rows may already be stamped and counted.
                                    Return 0
                                End If

                                sServerPrintPath = oProp.sProp("ServerPrintPath", sServerPrintPath)
                                lCopyCount = oProp.lProp("CopyCount", lCopyCount)

                                ' Printer fallback order is the batch row's PrinterPath, then the
                                ' printer configured for this form, then the one for form 0.
                                Dim sPrinter As String = rs("PrinterPath").sValue
                                If sPrinter = "" Then sPrinter = PrintFormPrinter.msGetPrinterPath(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sFormID), "")

                                If sPrinter = "" Then sPrinter = PrintFormPrinter.msGetPrinterPath(oClientInfo, 0, "")


                                'Hier komplette Exportdatei Printdirectory + File + PrintInfo erstellen
                                sPrint = gsCreateServerPrintFile(oClientInfo, sServerPrintString, bSmallPdf, CInt(sFormID), "ServerPrintX.htm", sServerPrintPath, True, bIsPDF, 0, 0, sPrinter, lPrintType, lValue)

                                ' The info file is built from the print file result, and its
                                ' result is appended after a ";".
                                sPrint = sPrint & ";" & gsCreateServerPrintInfoFile(oClientInfo, sPrint,
                                                                                lCopyCount, sPrinter, "", lPrintType, lValue)
                            End If

                        End If
                        ' Also reached for SmartReport forms. Each form of a row stamps the same
                        ' row again with today's date.
                        If bSmallError = False Then
                            sCommand = "UPDATE tsPrintBatch SET DatePrinted=" & Sys.Data.DataTools.gsDate2Sql(Date.Today()) _
                             & " WHERE BatchDataID=" & rs("BatchDataID").lValue

                            ' Follow-up steps run only when the UPDATE reported affected rows.
                            If Sys.Data.DataMethods2.glDBExecute(oClientInfo, sCommand) > 0 Then
                                'Message: Die Druckdateien erstellt
                                'Nach Basestate bei Einträgen, Status setzen

                                Dim sTaskName As String
                                sTaskName = Sys.Tools.StringFunctions.Trim(Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BatchCommitPage",
                                                                                                 "tsPrintBatchTypes",
                                                                                                 "BatchTypeID=" & rs("BatchTypeID").lValue))
                                ' A BatchCommitPage not ending in ".aspx" is run as a batch commit
                                ' task with the "BatchDataPrinted" event. An ".aspx" page triggers
                                ' nothing here.
                                If sTaskName <> "" Then
                                    If InStr(1, sTaskName, ".aspx") <> 0 Then
                                        'Call WebTaskScript for asp Tasks

                                    Else
                                        'Rest Files .vb, .cls, .dll
                                        'with TaskServer

                                        BusinessTasks.PrintServices.ToolFunctions.gbCallBatchCommitTask(oClientInfo, rs("BatchDataID").sValue, rs("BatchTypeID").sValue, "BatchDataPrinted")


                                    End If
                                End If
                                ' Sales (2) and purchase (3) orders still in state 1 are moved to
                                ' their printed state. Orders in other states are left unchanged.
                                Select Case rs("BatchTypeID").lValue
                                    Case 2
                                        Dim lOrderState As Integer = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" & Sys.Tools.DataTypeFunctions.glCInt(sRecordID))
                                        Dim lBaseState As Integer = 1
                                        If lOrderState = lBaseState Then BusinessTasks.Sales.Orders.SalesOrderMethods.gbSetPrintedState(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sRecordID))
                                    Case 3
                                        Dim lOrderState As Integer = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" & Sys.Tools.DataTypeFunctions.glCInt(sRecordID))
                                        Dim lBaseState As Integer = 1
                                        If lOrderState = lBaseState Then BusinessTasks.Purchase.Orders.PurchaseOrderMethods.gbSetPrintedState(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sRecordID))

                                End Select

                                ' Only non-SmartReport forms are archived, written to the print
                                ' file directory and counted.
                                If lReportID = 0 Then

                                    'Factorys fertig mit Schrittänderung
                                    If Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "MakeOrderDocuments") And Not Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoServerPrint_MakeOrderDocuments") Then
                                        gbCreateOrderArchiveDocument(oClientInfo, sOrderType, lValue, sServerPrintString, CInt(sFormID), lReportID)
                                    End If

                                    gbCreatePrintFileDirFile(oClientInfo, sOrderType, lValue, sServerPrintString, CInt(sFormID), lReportID)

                                    lCnt = lCnt + 1


                                End If

                            End If


                        End If
                    Next
                End If

                ' MoveNext runs for failed rows too, so one bad row never stalls the loop.
                rs.MoveNext()

            End While


            Return lCnt

        Catch ex As Exception
            ' The per-form print-info client value is cleared so that it does not leak into later
            ' prints. The function then ends without a Return, so the caller gets 0.
            Sys.Data.ClientValues.gbClearClientValue(oClientInfo, "PrintVariants_PrintInfoText")
            oClientInfo.LogSysEvent("wfPrintServices:gbConvertBatchToServerprint:" & Sys.Tools.StringFunctions.vbCrLf() & ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Converting HTML-Information to TEXT-Information
    ''' </summary>
    ''' <param name="sHtml"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function msConvert2Plain(ByRef sHtml As String) As String
        ' Turns "&nbsp;" into spaces, then drops everything from "<" through the next ">" and any
        ' stray ">". For example, "a<b>c</b>&nbsp;d" gives "ac d". An unclosed "<" drops the rest
        ' of the text. sHtml itself is not changed.
        Dim sConvC As New Sys.Tools.FastString
        Dim i As Integer
        Dim bOk As Boolean
        Dim sChar As String
        Dim sString As String
        sString = Sys.Tools.StringFunctions.Replace(sHtml, "&nbsp;", " ", True)
        sConvC.bClear()
        bOk = True


        ' Works with 1-based positions through Mid, one character at a time.
        For i = 1 To Sys.Tools.StringFunctions.Len(sString)
            sChar = Sys.Tools.StringFunctions.Mid(sString, i, 1)
            If sChar = "<" Then
                'Zeichen unwirksam setzen
                bOk = False
            End If
            If sChar = ">" Then
                'wieder wirksam setzen
                bOk = True
            End If

            If bOk And sChar <> ">" Then
                sConvC.bAppend(sChar)
            End If
        Next
        Return sConvC.sString
    End Function

    ''' <summary>
    ''' Removing Datacodes starting with "$" and ending with "$" for Designtype=1
    ''' </summary>
    ''' <param name="sHtml"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function msRemoveDataCodes(ByRef sHtml As String) As String
        ' Strips "$...$" data codes. The first "$" opens a code and the next "$" closes it.
        ' Neither the markers nor the text between them are kept, so "Name $Cust$ ok" gives "Name
        ' ok". An unpaired "$" drops the rest. "&nbsp;" becomes a space first.
        Dim sConvC As New Sys.Tools.FastString
        Dim i As Integer
        Dim lMaxLength As Integer = 200
        Dim bOk As Boolean
        Dim sChar As String
        Dim sString As String
        Dim lStart As Integer
        Dim lEnd As Integer
        sString = Sys.Tools.StringFunctions.Replace(sHtml, "&nbsp;", " ", True)
        sConvC.bClear()
        bOk = True


        For i = 1 To Sys.Tools.StringFunctions.Len(sString)
            sChar = Sys.Tools.StringFunctions.Mid(sString, i, 1)
            ' The opening "$" records its position so that the closing test below does not fire on
            ' the same character.
            If sChar = "$" And bOk Then
                'Zeichen unwirksam setzen
                bOk = False
                lStart = i
            End If
            ' Any later "$" closes the code, whether or not one is open. A "$" with no code open
            ' just re-enables copying and is itself dropped.
            If sChar = "$" And lStart <> i Then
                'wieder wirksam setzen
                lEnd = i
                bOk = True
            End If

            If bOk And sChar <> "$" Then
                sConvC.bAppend(sChar)
            End If
            ' Only the first 200 characters of the converted text are ever scanned, so anything
            ' after position 200 is cut off.
            If i >= lMaxLength Then
                Exit For
            End If
        Next
        Return sConvC.sString
    End Function

    ''' <summary>
    ''' Reads a value from a "Name:value;" string. "A:1;B:22;" with "B" gives "22". The name is
    ''' matched as a substring anywhere, so "B" would also match inside "AB". Returns "" when the
    ''' string is empty or the name is absent.
    ''' </summary>
    Public Shared Function gsGetTagValue(ByVal sTagString As String, ByVal sValueName As String) As String
        Dim lPos1 As Integer
        Dim lPos2 As Integer
        Dim lEndPos As Integer

        If sTagString = "" Then
            gsGetTagValue = ""
            Exit Function
        End If

        lPos1 = Sys.Tools.StringFunctions.InStr(1, sTagString, sValueName, False)

        If lPos1 = 0 Then
            gsGetTagValue = ""
            Exit Function
        Else
            ' Skips the name and the one separator character after it.
            lPos2 = lPos1 + Sys.Tools.StringFunctions.Len(sValueName) + 1
            lEndPos = Sys.Tools.StringFunctions.InStr(lPos1, sTagString, ";", False)
            ' Without a later ";", lEndPos is 0 and Math.Abs makes the length equal to lPos2. In
            ' "A:1" for "A", that length is 3, so Mid returns "1".
            gsGetTagValue = Sys.Tools.StringFunctions.Mid(sTagString, lPos2, Math.Abs(lEndPos - lPos2))
        End If
    End Function

    ''' <summary>
    ''' Replaces the text between the name's separator and the next ";", or appends "Name:value;"
    ''' when the name is absent. Setting "B" to "5" in "A:1;B:22;" gives "A:1;B:5;". sValue is not
    ''' changed.
    ''' </summary>
    Public Shared Function gsSetTagValue(ByVal sTagString As String, ByVal sValueName As String, ByRef sValue As String) As String
        Dim lPos1 As Integer
        Dim lPos2 As Integer
        Dim lEndPos As Integer

        lPos1 = Sys.Tools.StringFunctions.InStr(1, sTagString, sValueName, False)

        If lPos1 <> 0 Then
            lPos2 = lPos1 + Sys.Tools.StringFunctions.Len(sValueName) + 1
            lEndPos = Sys.Tools.StringFunctions.InStr(lPos1, sTagString, ";", False)
            ' Keeps everything through the separator, inserts the value, and resumes at the ";",
            ' which is kept.
            sTagString = Sys.Tools.StringFunctions.Left(sTagString, lPos2 - 1) & sValue & Sys.Tools.StringFunctions.Mid(sTagString, lEndPos)
        Else
            sTagString = sTagString & sValueName & ":" & sValue & ";"
        End If
        gsSetTagValue = sTagString
    End Function

    Public Shared Function gnCreateNewForm(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormName As String, Optional ByVal sDesignType As String = "0") As Integer
        ' Forwards to the PrintServices form routine. The design type defaults to "0".
        Return BusinessTasks.PrintServices.Form.gnCreateNewForm(oClientInfo, sFormName, sDesignType)
    End Function

    Public Shared Function gbFormSave(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
        ' Forwards the form ID and XML to the PrintServices form save routine and returns its
        ' result.
        Return BusinessTasks.PrintServices.Form.gbFormSave(oClientInfo, sFormID, oXML)
    End Function

    Public Shared Function gnCreateNewMember(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberName As String, ByVal sMemberTypeID As String) As Integer
        ' Members are created as sections. The member type ID is passed through as given.
        Return BusinessTasks.PrintServices.Section.glCreateNewSection(oClientInfo, sMemberName, sMemberTypeID)
    End Function

    Public Shared Function gbCheckSectionContent(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sDesignType As String) As Boolean
        ' Forwards the member ID and design type to the section content check.
        Return BusinessTasks.PrintServices.Section.gbCheckSectionContent(oClientInfo, sMemberID, sDesignType)
    End Function

    Public Shared Function glGetNextMemberID(ByVal oClientInfo As Sys.Data.ClientInfo, Optional ByVal lDesignType As Integer = 0) As Integer
        ' The next member ID is taken from the section ID sequence for the given design type,
        ' which defaults to 0.
        Return BusinessTasks.PrintServices.Section.glGetNextSectionID(oClientInfo, lDesignType)
    End Function

End Class
