' Turns a printed order into stored output: an archived document in the order archive, a PDF file
' in a configured directory, or both. The two batch entry points read OrderType, RecordID and
' FormID from the XML parameter of a tsPrintBatch row. When FormID is a plain form number they
' render the order HTML once and pass it on, so the workers need not render it again. A FormID
' starting with "SR" selects a smart report instead, and each worker renders that report itself
' when it gets no HTML. General properties, read on every call, decide which steps run, and
' gbCreatePrintFileDirFile raises before, info and after events through which handlers can take
' over storage or replace the target file name.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Document
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.FrontendSystem.AspReports

''' <summary>
''' Procedure:   Document Functions for Print Templates
''' </summary>
Partial Public Class ToolFunctions
#Region "Archiv Document"

    ''' <summary>
    ''' Returns True only for "Sales"/"SalesOrders" and "Purchase"/"PurchaseOrders" when HTML could
    ''' be obtained; "Report", any unlisted type and a failed render return False. The caller's
    ''' sDocumentDesc is never used as passed: it is cleared or replaced by gsGetOrderDocumentDesc
    ''' depending on the OrderArchiveDocumentDesc property.
    ''' </summary>
    Public Shared Function gbCreateOrderArchiveDocument(ByVal oClientInfo As ClientInfo, ByVal sOrderType As String, ByVal lOrderID As Integer, ByVal fsOrderHTML As FastString, ByVal lFormID As Integer, ByVal lSmartReportID As Integer, Optional ByVal sDocumentDesc As String = "") As Boolean
        Dim bOrderOK As Boolean
        Dim iOrderType As Integer = 0

        'HTML der Rechnung erstellen und als Document ins Archiv ablegen

        'DocumentDesc: Werwendet die Funktion gsGetOrderDocumentDesc.

        'Property: OrderArchiveDocumentDesc
        'GeneralProperties.glGetGeneralProperty(oClientInfo, "OrderArchiveDocumentDesc", "") = 0  -> DocumentDesc wird leer abgelegt
        If GeneralProperties.glGetGeneralProperty(oClientInfo, "OrderArchiveDocumentDesc", Nothing, 0, 0) = 0 Then
            sDocumentDesc = ""
        Else
            sDocumentDesc = gsGetOrderDocumentDesc(oClientInfo, sOrderType, lOrderID, "")
        End If


        ' Types not listed here leave bOrderOK False, so nothing is archived and False is
        ' returned.
        Select Case sOrderType
            Case "Sales", "SalesOrders"
                'Beleg als neues Document eintragen
                'Belegnummer als Beschriftung
                If sDocumentDesc.bIsNullOrEmpty Then
                    ' An empty description falls back to the order number, so the archived
                    ' document always has a label when the order row has a number.
                    sDocumentDesc = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & lOrderID)
                End If

                iOrderType = wfEnumOrderType.Sales
                bOrderOK = True

            Case "Purchase", "PurchaseOrders"
                'Beleg als neues Document eintragen
                'Belegnummer als Beschriftung
                If sDocumentDesc.bIsNullOrEmpty Then
                    sDocumentDesc = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" & lOrderID)
                End If

                iOrderType = wfEnumOrderType.Purchase
                bOrderOK = True

            Case "Report"
                'Keine Belege
                bOrderOK = False
        End Select


        If bOrderOK = True Then
            ' The settings below are read only for the archive branch; bOnlyPrivate is the inverse
            ' of NonPrivateOrderDocuments, so private storage is the default when that property is
            ' off.
            Dim sInternRange As String = DataTypeFunctions.gsCStr(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "OrderDocumentGroup"))
            Dim bOnlyPrivate As Boolean = Not DataTypeFunctions.gbCBool(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "NonPrivateOrderDocuments"))
            Dim sPermissionRange As String = DataTypeFunctions.gsCStr(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "OrderDocumentPermissionGroup"))
            Dim bArchiveHasVersions As Boolean
            Dim lDocumentID As Integer
            Dim lNewDocumentID As Integer

            ' HTML is built here only when the caller passed none; the batch path passes Nothing
            ' for smart reports and ready HTML for forms.
            If fsOrderHTML Is Nothing Then
                ' The smart report route needs FormID 0 and a nonzero report ID; every other
                ' combination, including both IDs 0, goes to the form renderer.
                If lFormID = 0 AndAlso lSmartReportID <> 0 Then
                    'SmartReport
                    Dim oSmartReport As New SmartReport

                    ' If the report cannot be initialised, fsOrderHTML stays Nothing and the check
                    ' below returns False.
                    If oSmartReport.bInitReport(oClientInfo, lSmartReportID) Then

                        'Inhalt für Kopf und Pos übertragen
                        SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oSmartReport, "txtOrderID", lOrderID.ToString)

                        oSmartReport.sPrintLanguage = gsGetLanguage(oClientInfo, sOrderType, lOrderID)

                        fsOrderHTML = New FastString
                        fsOrderHTML.bAppend(oSmartReport.gsGetHTML())

                    End If
                Else
                    fsOrderHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False, 100, 0D, 0D, 0D, 0D)
                End If
            End If

            If fsOrderHTML Is Nothing Then
                Return False
            End If

            'Versionen verwenden (nur bei privaten Dokumenten)
            bArchiveHasVersions = bOnlyPrivate AndAlso GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderArchiveUseVersions", False, 0, 0)

            'vorhandenes Dokument ermitteln
            lDocumentID = 0


            ' These parameters are shared by the lookups and by the INSERT below, which is why
            ' DocumentID and PosID are only added later.
            Dim oQP As New QueryParams
            oQP.AddParam("OrderID", lOrderID)
            oQP.AddParam("OrderType", iOrderType)
            oQP.AddParam("FormID", lFormID)
            oQP.AddParam("SmartReportID", lSmartReportID)

            If bArchiveHasVersions Then
                Dim sWhere As String = "OrderID=@OrderID AND OrderType=@OrderType AND FormID=@FormID AND SmartReportID=@SmartReportID"

                ' Finds an earlier archive entry for the same order, type, form and report; the
                ' second lookup checks that the linked document still exists in tdDocuments, and a
                ' result of 0 is treated as not found.
                lDocumentID = DataMethods.glGetDBValuePQ(oClientInfo, "DocumentID", "tdOrderArchiveDocuments", sWhere, oQP)
                If lDocumentID <> 0 Then
                    oQP.AddParam("DocumentID", lDocumentID)
                    lDocumentID = DataMethods.glGetDBValuePQ(oClientInfo, "DocumentID", "tdDocuments", "DocumentID=@DocumentID", oQP)
                End If
            End If


            ' Passing the found lDocumentID lets glString2Document add to the existing document,
            ' while 0 asks for a new one; the description is used for both text arguments and the
            ' page size is fixed at 21 by 29.7.
            lNewDocumentID = glString2Document(oClientInfo, fsOrderHTML, bOnlyPrivate, sDocumentDesc, sDocumentDesc,
                lFormID, lSmartReportID, sInternRange, sPermissionRange, "",
                True, 21D, 29.7D, iOrderType, lOrderID, False, lDocumentID)

            ' A link row is written only when no existing document was reused, so a versioned
            ' document keeps a single row in tdOrderArchiveDocuments.
            If lDocumentID = 0 Then
                oQP.AddParam("DocumentID", lNewDocumentID)
                oQP.AddParam("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdOrderArchiveDocuments"))

                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdOrderArchiveDocuments(PosID,OrderID,OrderType,FormID,SmartReportID,DocumentID)VALUES(@PosID,@OrderID,@OrderType,@FormID,@SmartReportID,@DocumentID)", oQP)
            End If

            'DocRef anlegen
            If GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderDocumentRefToOrder", False, 0, 0) Then
                ' The reference kind differs by order type; only Sales and Purchase reach this
                ' point, so one of the two branches always runs.
                If iOrderType = wfEnumOrderType.Sales Then
                    'Sales
                    DocDocumentsT.gbAddDocumentRef(oClientInfo, lNewDocumentID, lOrderID, 8)
                ElseIf iOrderType = wfEnumOrderType.Purchase Then
                    'Purchase
                    DocDocumentsT.gbAddDocumentRef(oClientInfo, lNewDocumentID, lOrderID, 12)
                End If
            End If

            If GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderDocumentRefToCustomer", False, 0, 0) Then
                If iOrderType = wfEnumOrderType.Sales Then
                    Dim lCustomerID As Integer
                    Dim lOrderAddressID As Integer
                    Dim lCustomerAddressID As Integer

                    ' Three lookups decide whether the order was sent to the customer's own
                    ' address or to a different one.
                    lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID)
                    lOrderAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" & lOrderID)
                    lCustomerAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID)

                    ' Equal address IDs link the document to the customer; a different delivery
                    ' address links it to that address instead.
                    If lOrderAddressID = lCustomerAddressID Then
                        '5=Kunde
                        DocDocumentsT.gbAddDocumentRef(oClientInfo, lNewDocumentID, lCustomerID, 5)

                    Else
                        '1=Adresse
                        DocDocumentsT.gbAddDocumentRef(oClientInfo, lNewDocumentID, lOrderAddressID, 1)

                    End If

                ElseIf iOrderType = wfEnumOrderType.Purchase Then
                    Dim lSupplierID As Integer

                    ' Purchase orders always link to the supplier, with no address comparison.
                    lSupplierID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseOrders", "OrderID=" & lOrderID)

                    'Purchase
                    DocDocumentsT.gbAddDocumentRef(oClientInfo, lNewDocumentID, lSupplierID, 6) '6=Lieferant

                End If

            End If

            If GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderDocumentRefToProject", False, 0, 0) Then
                Dim lProjectID As Integer = 0

                If iOrderType = wfEnumOrderType.Sales Then
                    'Sales
                    lProjectID = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdSalesOrders", "OrderID=" & lOrderID)
                ElseIf iOrderType = wfEnumOrderType.Purchase Then
                    'Purchase
                    lProjectID = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdPurchaseOrders", "OrderID=" & lOrderID)
                End If

                ' A project ID of 0 means the order has no project, so no reference is created.
                If lProjectID <> 0 Then
                    'Project
                    DocDocumentsT.gbAddDocumentRef(oClientInfo, lNewDocumentID, lProjectID, 4) '4=Project
                End If

            End If

        End If

        ' The results of the reference calls are ignored; the return value only says whether the
        ' order type was archivable and HTML existed.
        Return bOrderOK

    End Function


    ''' <summary>
    ''' Liest die Ausgabedatei und erzeugt einen Beleg im Archiv (tdOrderArchiveDocuments)
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lBatchID"></param>
    ''' <param name="lBatchDataID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gbCreateOrderArchiveDocumentFromBatch(ByVal oClientInfo As ClientInfo, ByVal lBatchID As Integer, ByVal lBatchDataID As Integer) As Boolean
        ' Either setting alone is enough to continue; the file step later checks its own property
        ' again inside gbCreatePrintFileDirFile.
        Dim bSaveArchive As Boolean
        Dim bSaveFiles As Boolean

        'Belegarchiv archivieren aktiv?
        bSaveArchive = GeneralProperties.gbGetGeneralProperty(oClientInfo, "MakeOrderDocuments", False)
        'Ausgabedatei archivieren aktiv?
        bSaveFiles = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_SaveFiles", False)

        ' True here means there was nothing to do, not that anything was stored.
        If bSaveArchive = False AndAlso bSaveFiles = False Then
            'Archivierung der Belege nicht benötigt -> weiter geben an Ausgabearchiv
            Return True
        End If

        'Daten aus tsPrintBatch holen
        Dim sParameterXML As String = DataMethods.gsGetDBValue(oClientInfo, "Parameter", "tsPrintBatch", "BatchID=" & lBatchID & " AND BatchDataID=" & lBatchDataID)
        Dim sOrderType As String
        Dim lOrderID As Integer
        Dim sFormID As String
        Dim lFormID As Integer = 0
        Dim lReportID As Integer = 0
        Dim fsOrderHTML As FastString = Nothing


        ' A missing batch row or empty parameter is a failure, unlike the disabled case above.
        If sParameterXML = "" Then
            Return False
        End If

        sOrderType = XmlFunctions.gsGetXMLText(sParameterXML, "OrderType")
        lOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParameterXML, "RecordID"))
        sFormID = XmlFunctions.gsGetXMLText(sParameterXML, "FormID")

        ' Both the type and a nonzero record ID are required; the FormID may be empty.
        If sOrderType = "" OrElse lOrderID = 0 Then
            Return False
        End If

        ' "SR12" yields report 12 with form 0 and no HTML, so each worker renders the report
        ' itself; "7" yields form 7, rendered once here and shared by both calls.
        If StringFunctions.Left(sFormID, 2) = "SR" Then
            lReportID = DataTypeFunctions.glCInt(StringFunctions.Mid(sFormID, 3))
        Else
            lFormID = DataTypeFunctions.glCInt(sFormID)

            fsOrderHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False, 100, 0D, 0D, 0D, 0D)

        End If

        ' The archive result is ignored; once parsing succeeds this method returns True whatever
        ' happens in the two calls.
        If bSaveArchive = True Then
            'Belegarchiv archivieren aktiv
            gbCreateOrderArchiveDocument(oClientInfo, sOrderType, lOrderID, fsOrderHTML, lFormID, lReportID)
        End If

        'Belegedatei archivieren
        If sOrderType <> "Reminder" Then
            gbCreatePrintFileDirFile(oClientInfo, sOrderType, lOrderID, fsOrderHTML, lFormID, lReportID)

        End If

        Return True
    End Function

    ''' <summary>
    ''' Overload for callers without a smart report; passes report ID 0, so the form renderer is
    ''' used when HTML must be built.
    ''' </summary>
    Public Shared Function gbCreatePrintFileDirFile(ByVal oClientInfo As ClientInfo, ByVal sOrderType As String, ByVal lOrderID As Integer, ByVal fsHTML As FastString, ByVal lFormID As Integer) As Boolean
        Return gbCreatePrintFileDirFile(oClientInfo, sOrderType, lOrderID, fsHTML, lFormID, 0)
    End Function
    ''' <summary>
    ''' Returns True when saving is switched off or the type or order type is not selected, False on
    ''' any real failure, and otherwise the result of writing the PDF or the result an event handler
    ''' reports.
    ''' </summary>
    Public Shared Function gbCreatePrintFileDirFile(ByVal oClientInfo As ClientInfo, ByVal sOrderType As String, ByVal lOrderID As Integer, ByVal fsHTML As FastString, ByVal lFormID As Integer, ByVal lSmartReportID As Integer) As Boolean

        Dim sSaveDir As String = ""


        Dim iOrderType As Integer = 0
        Dim sTable As String = ""
        ' Base columns shared by Sales and Purchase; each branch appends NumberA and NumberB so
        ' the file name code can treat both alike.
        Dim sFields As String = "OrderNumber,NumberRange,DivisionNr,TypeInitials,TypeDesc"
        Dim oQueryResult As Recordset

        'Schnittstelle für externe Ablage
        Dim oExitPointEvent As DynamicObject
        ' A handler of the before event can store the file itself by setting Return, and its
        ' Result then becomes this method's result.
        oExitPointEvent = New DynamicObject
        oExitPointEvent.Prop("OrderType") = sOrderType
        oExitPointEvent.Prop("OrderID") = lOrderID
        oExitPointEvent.Prop("FormID") = lFormID
        oExitPointEvent.Prop("SmartReportID") = lSmartReportID

        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PrintFileDirFile", "SavePDF", "", oExitPointEvent)
        If oExitPointEvent.bProp("Return") = True Then
            'Ablage wurde extern erledigt: Ergebnis des Events zurückgeben
            Return oExitPointEvent.bProp("Result")
        End If

        Select Case sOrderType
            Case "Sales", "SalesOrders"
                ' A disabled setting returns True so batch processing continues without an error.
                If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_SaveFiles") = False Then
                    Return True
                End If
                sSaveDir = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFileDir_SalesOrderTypes")

                ' An empty PrintFileDir_SalesOrderTypes accepts every order type. Otherwise both
                ' sides are wrapped in semicolons so only whole entries match: "AB;RE" becomes
                ' ";AB;RE;", which contains ";RE;" but not ";R;".
                If sSaveDir.bIsNotNullOrEmpty Then
                    sSaveDir = ";" & sSaveDir & ";"
                    Dim sOrderTypeCustom As String
                    sOrderTypeCustom = DataMethods.gsGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" & lOrderID)
                    sOrderTypeCustom = ";" & sOrderTypeCustom & ";"
                    ' A result below 1 means the order's type is not in the list, which counts as
                    ' nothing to do.
                    If StringFunctions.InStr(-1, sSaveDir, sOrderTypeCustom, True) < 1 Then
                        Return True
                    End If
                End If
                sTable = "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType"
                iOrderType = wfEnumOrderType.Sales
                ' NumberB carries the prospect number only for orders flagged IsProspect=-1;
                ' otherwise it is empty and $6 falls back to the customer number.
                sFields = sFields & ",CustomerNumber AS NumberA, (SELECT ProspectNumber FROM tdProspects p WHERE p.ProspectID=so.ProspectID AND so.IsProspect=-1) AS NumberB"
            Case "Purchase", "PurchaseOrders"
                If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_SaveFiles") = False Then
                    Return True
                End If
                sSaveDir = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFileDir_PurchaseOrderTypes")
                If sSaveDir.bIsNotNullOrEmpty Then
                    sSaveDir = ";" & sSaveDir & ";"
                    Dim sOrderTypeCustom As String
                    sOrderTypeCustom = DataMethods.gsGetDBValue(oClientInfo, "OrderType", "tdPurchaseOrders", "OrderID=" & lOrderID)
                    sOrderTypeCustom = ";" & sOrderTypeCustom & ";"
                    If StringFunctions.InStr(-1, sSaveDir, sOrderTypeCustom, True) < 1 Then
                        Return True
                    End If
                End If
                sTable = "tdPurchaseOrders po INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType=pot.OrderType"
                iOrderType = wfEnumOrderType.Purchase
                ' Purchase orders have no second number, so $6 always becomes the supplier number.
                sFields = sFields & ",SupplierNumber AS NumberA, '' AS NumberB"
            ' Reminders set no table or fields here; they use their own query and naming further
            ' down.
            Case "Reminder"
                If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_SaveReminderFiles") = False Then
                    Return True
                End If
                iOrderType = wfEnumOrderType.Reminder
            Case Else
                ' Any other type produces no file and is reported as success.
                Return True
        End Select
        Dim sSaveToDir As String = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFileDir_Path")


        If sSaveToDir = "" Then
            ' Without a target directory nothing can be saved; the message is logged and False
            ' returned.
            oClientInfo.LogSysEvent(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Für die Belegablage wurde kein Verzeichnis angegeben."))
            Return False
        End If

        If fsHTML Is Nothing Then
            ' The session is switched to PDF mode before rendering here, and this method does not
            ' reset it afterwards.
            oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)

            If lFormID = 0 AndAlso lSmartReportID <> 0 Then
                'SmartReport
                Dim oSmartReport As New SmartReport

                If oSmartReport.bInitReport(oClientInfo, lSmartReportID) Then

                    'Inhalt für Kopf und Pos übertragen
                    SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oSmartReport, "txtOrderID", lOrderID.ToString)

                    oSmartReport.sPrintLanguage = gsGetLanguage(oClientInfo, sOrderType, lOrderID)

                    fsHTML = New FastString
                    fsHTML.bAppend(oSmartReport.gsGetHTML())

                End If


            Else
                fsHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False, 100, 0D, 0D, 0D, 0D)

            End If

        End If


        If fsHTML Is Nothing Then
            Return False
        End If

        ' The PDF is built before the file name is known, so a render failure returns False
        ' without touching the file system.
        Dim oPDF As Sys.Print.PdfDocument.PDFDocument = goCreatePDFDocument(oClientInfo, lFormID, fsHTML.sString, 0D, 0D, False, iOrderType, lOrderID, lSmartReportID)
        Dim sFileName As String = ""
        Dim iDivisionNr As Integer = 0
        Dim sTypeInitialsl As String = ""
        Dim sNumberRangel As String = ""
        If oPDF Is Nothing Then
            Return False
        End If

        If iOrderType = wfEnumOrderType.Purchase OrElse iOrderType = wfEnumOrderType.Sales Then

            oQueryResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, "OrderID=" & lOrderID)

            ' No matching order row means no name parts, so the method fails.
            If oQueryResult.EOF Then
                Return False
            End If
            ' Placeholders $1 to $9 plus $010 and $011 take order data and the current time. The
            ' zero-padded forms keep "$1" from matching inside them: "$4_$1_$7" with initials "RE"
            ' and number "1001" becomes "RE_1001_" followed by the date in yyyyMMdd form.
            sFileName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFileDir_FileNames")

            If sFileName = "" Then
                sFileName = "$1"
            End If
            sFileName = StringFunctions.Replace(sFileName, "$1", oQueryResult.Item("OrderNumber").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$2", oQueryResult.Item("NumberRange").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$3", oQueryResult.Item("TypeDesc").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$4", oQueryResult.Item("TypeInitials").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$5", oQueryResult.Item("DivisionNr").sValue)
            ' A prospect number wins over the customer or supplier number for $6.
            If oQueryResult.Item("NumberB").sValue <> "" Then
                sFileName = StringFunctions.Replace(sFileName, "$6", oQueryResult.Item("NumberB").sValue)
            Else
                sFileName = StringFunctions.Replace(sFileName, "$6", oQueryResult.Item("NumberA").sValue)
            End If
            sFileName = StringFunctions.Replace(sFileName, "$7", Date.Now.ToString("yyyyMMdd"))
            sFileName = StringFunctions.Replace(sFileName, "$8", Date.Now.ToString("HHmmss"))
            sFileName = StringFunctions.Replace(sFileName, "$9", Date.Now.ToString("dd"))
            sFileName = StringFunctions.Replace(sFileName, "$010", Date.Now.ToString("MM"))
            sFileName = StringFunctions.Replace(sFileName, "$011", Date.Now.ToString("yyyy"))

            ' These values feed the optional subdirectories below.
            iDivisionNr = oQueryResult.Item("DivisionNr").lValue
            sTypeInitialsl = oQueryResult.Item("TypeInitials").sValue
            sNumberRangel = oQueryResult.Item("NumberRange").sValue

        Else

            ' LEFT JOINs keep the reminder row even when customer, level or text is missing; those
            ' placeholders then become empty.
            sTable = "tdReminderResults r  " &
                "LEFT JOIN tdCustomers c ON r.CustomerID=c.CustomerID  " &
                "LEFT JOIN tdReminderLevels rl ON r.LevelID=rl.LevelID  " &
                "LEFT JOIN tdReminderTexts rt ON rl.LevelID=rt.LevelID AND r.Language=rt.Language "

            sFields = " c.CustomerNumber, r.ReminderLevel, rt.Title"

            oQueryResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, "r.ReminderID=" & lOrderID)

            If oQueryResult.EOF Then
                Return False
            End If

            sFileName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFileDir_FileNamesReminder")

            If sFileName = "" Then
                ' The default name is title, customer number and date separated by spaces.
                sFileName = "$3 $1 $4"
            End If
            sFileName = StringFunctions.Replace(sFileName, "$1", oQueryResult.Item("CustomerNumber").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$2", oQueryResult.Item("ReminderLevel").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$3", oQueryResult.Item("Title").sValue)
            sFileName = StringFunctions.Replace(sFileName, "$4", Date.Now.ToString("yyyyMMdd"))
            sFileName = StringFunctions.Replace(sFileName, "$5", Date.Now.ToString("HHmmss"))
            sFileName = StringFunctions.Replace(sFileName, "$9", Date.Now.ToString("dd"))
            sFileName = StringFunctions.Replace(sFileName, "$010", Date.Now.ToString("MM"))
            sFileName = StringFunctions.Replace(sFileName, "$011", Date.Now.ToString("yyyy"))

            ' Reminders have no number range or order type, so both subdirectory names are fixed
            ' to "MN".
            sTypeInitialsl = "MN"
            sNumberRangel = "MN"
            ' The division is taken from the open items behind the reminder's positions, with 0 as
            ' the default.
            iDivisionNr = DataMethods.glGetDBValue(oClientInfo, "op.DivisionNr", "tdReminderResultsPos rp INNER JOIN tdOpenItemsDebtMain op ON rp.OpenItemID=op.OpenItemID", "rp.ReminderID=" & lOrderID, 0)

        End If
        ' Colons and slashes are removed so data values cannot add path parts; the name then gets
        ' ".pdf" unless it already ends with it in any letter case.
        sFileName = StringFunctions.Replace(sFileName, ":", "")
        sFileName = StringFunctions.Replace(sFileName, "\", "")
        sFileName = StringFunctions.Replace(sFileName, "/", "")
        If StringFunctions.LCase(StringFunctions.Right(sFileName, 4)) <> ".pdf" Then
            sFileName = sFileName & ".pdf"
        End If

        ' Forward slashes become backslashes and a trailing backslash is ensured before
        ' subdirectories are appended in the fixed order division, number range, type initials.
        ' "D:/Out" with all three on, division 2, range "VK" and initials "RE" gives
        ' "D:\Out\2\VK\RE\".
        sSaveToDir = StringFunctions.Replace(sSaveToDir, "/", "\")


        If StringFunctions.Right(sSaveToDir, 1) <> "\" Then
            sSaveToDir = sSaveToDir & "\"
        End If
        If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_DivisionSubDirs") = True Then
            sSaveToDir = sSaveToDir & iDivisionNr & "\"
        End If
        If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_NumberRangeSubDirs") = True Then
            sSaveToDir = sSaveToDir & sNumberRangel & "\"
        End If
        If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_OrderTypeSubDirs") = True Then
            sSaveToDir = sSaveToDir & sTypeInitialsl & "\"
        End If

        ' The whole subdirectory chain is created if it is missing; any exception is logged with
        ' the path and ends the method with False.
        Try
            If Sys.FileObjects.FileSystem.FolderExists(sSaveToDir) = False Then
                Sys.FileObjects.FileSystem.CreateFolder(sSaveToDir)
            End If
        Catch ex As Exception
            oClientInfo.LogSysEvent("FileDirSave: no valid folder/no permissions:" & sSaveToDir)
            Return False
        End Try


        Dim sSaveToFilePath As String = ""
        Dim iCounter As Integer = 0
        Dim bOK As Boolean

        ' Looks for a free name by replacing the last four characters, the ".pdf", with "_n.pdf":
        ' if "RE_1001.pdf" exists, "RE_1001_1.pdf" is tried next. After "_999" the loop stops with
        ' bOK still False.
        Do
            sSaveToFilePath = sSaveToDir & sFileName

            If iCounter > 0 Then
                sSaveToFilePath = StringFunctions.Left(sSaveToFilePath, StringFunctions.Len(sSaveToFilePath) - 4) & "_" & iCounter & ".pdf"

            End If

            If Sys.FileObjects.FileSystem.FileExists(sSaveToFilePath) = False Then
                bOK = True
                Exit Do
            End If

            iCounter = iCounter + 1

            If iCounter > 999 Then Exit Do
        Loop

        'Schnittstelle für externe Ablage

        oExitPointEvent = New DynamicObject
        ' The info event receives the chosen path and whether a free name was found; a handler may
        ' replace Name and NameFound or finish the job by setting Return. FileName and Dir are not
        ' read back.
        oExitPointEvent.Prop("OrderType") = sOrderType
        oExitPointEvent.Prop("OrderID") = lOrderID
        oExitPointEvent.Prop("FormID") = lFormID
        oExitPointEvent.Prop("Name") = sSaveToFilePath
        oExitPointEvent.Prop("FileName") = sFileName
        oExitPointEvent.Prop("Dir") = sSaveToDir
        oExitPointEvent.Prop("SmartReportID") = lSmartReportID
        oExitPointEvent.Prop("NameFound") = bOK

        SysEvents.gsRaiseInfoEventObject(oClientInfo, "PrintFileDirFile", "SavePDFFileName", "", oExitPointEvent)

        If oExitPointEvent.bProp("Return") = True Then
            'Ergebnis vom Event erhalten
            Return oExitPointEvent.bProp("Result")
        End If

        ' The values are read back from the event object, so a handler's changes take effect and
        ' an untouched object keeps the loop's result.
        bOK = oExitPointEvent.bProp("NameFound")
        sSaveToFilePath = oExitPointEvent.sProp("Name", "")

        'Eventueller neuer Name prüfen
        If bOK = False Then
            'Kein passender Name gefunden
            oClientInfo.LogSysEvent("FileDirSave: no valid name:" & sSaveToFilePath)
            ' This covers both an exhausted counter and a handler that cleared NameFound.
            Return False
        End If

        'Datei erstellen
        Dim bOk2 As Boolean
        ' The after event is raised even when saving fails, with the same object as the info
        ' event.
        bOk2 = oPDF.bSaveToFile(sSaveToFilePath)

        SysEvents.gbRaiseAfterEventObject(oClientInfo, "PrintFileDirFile", "SavePDF", "", oExitPointEvent)

        Return bOk2

    End Function

    ''' <summary>
    ''' File-only batch entry: returns True early when PrintFileDir_SaveFiles is off, so reminders
    ''' are skipped as well even if PrintFileDir_SaveReminderFiles is on.
    ''' </summary>
    Public Shared Function gbCreatePrintFileDirFileFromBatch(ByVal oClientInfo As ClientInfo, ByVal lBatchID As Integer, ByVal lBatchDataID As Integer) As Boolean

        If GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_SaveFiles") = False Then
            Return True
        End If

        'Daten aus tsPrintBatch holen
        Dim sParameterXML As String = DataMethods.gsGetDBValue(oClientInfo, "Parameter", "tsPrintBatch", "BatchID=" & lBatchID & " AND BatchDataID=" & lBatchDataID)
        Dim sOrderType As String
        Dim lOrderID As Integer
        Dim sFormID As String
        Dim lFormID As Integer = 0
        Dim lReportID As Integer = 0
        Dim fsOrderHTML As FastString = Nothing


        If sParameterXML = "" Then
            Return False
        End If

        sOrderType = XmlFunctions.gsGetXMLText(sParameterXML, "OrderType")
        lOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParameterXML, "RecordID"))
        sFormID = XmlFunctions.gsGetXMLText(sParameterXML, "FormID")

        If sOrderType = "" OrElse lOrderID = 0 Then
            Return False
        End If

        If StringFunctions.Left(sFormID, 2) = "SR" Then
            lReportID = DataTypeFunctions.glCInt(StringFunctions.Mid(sFormID, 3))
        Else
            lFormID = DataTypeFunctions.glCInt(sFormID)
            ' Form HTML is rendered here; for "SR" IDs it stays Nothing and
            ' gbCreatePrintFileDirFile renders the smart report itself.
            fsOrderHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False, 100, 0D, 0D, 0D, 0D)


        End If

        ' Unlike the archive batch path, reminders are passed on here, and the file result becomes
        ' the batch result.
        Return gbCreatePrintFileDirFile(oClientInfo, sOrderType, lOrderID, fsOrderHTML, lFormID, lReportID)

    End Function

#End Region


End Class
