' Produces server-print output in three ways: it copies out or queues the PDF documents attached
' to an order, it copies out or queues a single stored document, and it renders SmartReport HTML
' as an HTML or PDF print file. It also resolves the printer path for a SmartReport through a
' priority chain. Each output goes one of two ways. In "web" mode a row is inserted into
' tsServerPrintWeb with a new FileID. Otherwise the bytes are written to a file in a directory.
' Each created file is then registered through gsCreateServerPrintInfoFile together with its
' printer path. The SmartReport routine resolves the printer path when none is given and writes
' the main file. It then calls the order-document routine with that file name, so the names of the
' attached PDFs are derived from it. Before and after events let handlers cancel printing, change
' the target directory or user name, or see the result. The shorter overloads only fill in zero or
' empty defaults and forward to the longest one.
Imports System.Web
Imports wfAspPrint.wfAspPrints
Imports dorrador.Sys.Print.Reporting
Imports dorrador.BaseClass.Reporting
Imports dorrador.SalesTools.SO.Report
Imports dorrador.AspPurchaseTools.PO.Report
Imports dorrador.AspSalesTools.SO.Report
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys.Permissions

Partial Public Class ToolFunctions

#Region "CreateServerPrintOrderDocuments"

    ''' <summary>
    ''' Create ServerPrint Order Documents
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="sMainFile">FileName of the main document</param>
    ''' <param name="sPrinterPath">PrinterPath for the main document</param>
    ''' <param name="bAsPDF">Order document as PDF?</param>
    ''' <param name="lOrderType">OrderType</param>
    ''' <param name="lOrderID">OrderID</param>
    ''' <returns>List of file names</returns>
    Public Shared Function gsCreateServerPrintOrderDocuments(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sMainFile As String, ByVal sPrinterPath As String, ByVal bAsPDF As Boolean, ByVal lOrderType As Integer, ByVal lOrderID As Integer, ByVal sFilterDocumentIDs As String) As String
        ' Per-variant switch. It is read from tdPrintVariantsConfig only when the session cache
        ' holds a ServerPrint JobID above 0; otherwise it stays False.
        Dim bAddOrderDocumentsServerPrint As Boolean = False
        Dim lServerPrintVariant As Integer = oClientInfo.oSessionCache.glGetValue("PrintVariants", "ServerPrint", "JobID", 0)
        If lServerPrintVariant > 0 Then
            bAddOrderDocumentsServerPrint = gbGetDBValue(oClientInfo, "AddOrderDocumentsServerPrint", "tdPrintVariantsConfig", "JobID=" & lServerPrintVariant)
        End If
        Dim sFiles As String = ""
        Dim sTypeEntityName As String = ""
        'bAsPDF ist technisch immer True, aber Funktion nur ausführen, wenn generelle Property gesetzt bzw. Variante aktiv ist
        If bAsPDF Then
            ' Sales and Purchase orders need either the general property
            ' ServerPrint_AddOrderDocuments or the variant switch to be on, else the method
            ' returns an empty list. PPS orders and all other order types pass this gate
            ' unchecked.
            If (lOrderType = wfEnumOrderType.Sales Or lOrderType = wfEnumOrderType.Purchase) AndAlso Not GeneralProperties.gbGetGeneralProperty(oClientInfo, "ServerPrint_AddOrderDocuments", False, 0, 0) Then
                If Not bAddOrderDocumentsServerPrint Then
                    Return ""
                End If
            End If
            ' Maps the order type to the EntityName used in tsDocumentReferenceTypes. For any
            ' other order type the name stays empty, and the query is still run with it.
            If lOrderType = wfEnumOrderType.Sales Then sTypeEntityName = "SalesOrders"
            If lOrderType = wfEnumOrderType.Purchase Then sTypeEntityName = "PurchaseOrders"
            If lOrderType = wfEnumOrderType.PPSOrder Then sTypeEntityName = "PPSOrders"

            ' The directory part of the main file decides later whether document copies are
            ' written beside the main file or queued in the web table instead.
            Dim sMainFileName As String = FileObjects.FileSystem.GetFileName(sMainFile)
            Dim sDirectory As String = FileObjects.FileSystem.GetDirectoryName(sMainFile)
            'DocumentFilter nach jobvariant füllen
            Dim sDocumentFilter As String = ""
            ' Filter IDs may be separated by commas or semicolons. Each entry goes through glCInt,
            ' and entries that convert to 0 are dropped. For example, "12,0;7" becomes " AND
            ' d.DocumentID IN (12,7)".
            If Not sFilterDocumentIDs = "" Then
                Dim sValidDocumentIDs As String = ""
                Dim asDocIDs As String() = sFilterDocumentIDs.Replace(",", ";").Split(CChar(";"))
                For Each sDocID As String In asDocIDs
                    Dim lDocumentID As Integer = glCInt(sDocID)
                    If Not lDocumentID = 0 Then
                        If sValidDocumentIDs <> "" Then
                            sValidDocumentIDs &= ","
                        End If
                        sValidDocumentIDs &= lDocumentID
                    End If
                Next
                ' If no entry survives, no filter is added and every PDF document referenced by
                ' the order qualifies.
                If Not sValidDocumentIDs = "" Then
                    sDocumentFilter = " AND d.DocumentID IN (" & sValidDocumentIDs & ")"
                End If
            End If
            ' Selects PDF-type documents that reference this order ID under the entity name of its
            ' order type, narrowed by the optional ID filter.
            Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "d.DocumentID",
                "tdDocuments d " &
                " INNER JOIN tsDocumentTypes dt ON d.DocumentType=dt.DocumentTypeID " &
                " INNER JOIN tdDocumentReferences dr ON d.DocumentID=dr.DocumentID " &
                " INNER JOIN tsDocumentReferenceTypes drt ON dr.TypeID=drt.TypeID ",
                "dr.ReferenceID=" & lOrderID & "  " &
                " AND drt.EntityName=" & gs2Sql(sTypeEntityName) & "  " &
                " AND dt.TypeDescription='PDF' " & sDocumentFilter)
            While Not rs.EOF
                Dim lDocumentID As Integer = rs("DocumentID").lValue
                ' Documents the current user cannot read are skipped silently. They add no file
                ' name and no info file.
                If gbCheckDocPermission(oClientInfo, lDocumentID, Document.DocPermissions.AccessRightsEnum.PermRead) Then
                    ' Builds the per-document name from the main file name: ".pdf" and ".htm" are
                    ' removed wherever they occur, the remaining dots become underscores, and
                    ' "_<DocumentID>.pdf" is appended. Example: "Order.123.pdf" with document 45
                    ' gives "Order_123_45.pdf". Replace compares case-sensitively here, so ".PDF"
                    ' is not removed and its dot turns into an underscore.
                    Dim sFileNameNew As String = Replace(sMainFileName, ".pdf", "")
                    sFileNameNew = Replace(sFileNameNew, ".htm", "")
                    sFileNameNew = Replace(sFileNameNew, ".", "_")
                    sFileNameNew &= "_" & lDocumentID & ".pdf"
                    ' Web mode is chosen when the main file has no directory or when
                    ' ServerPrintPath is "web" in any letter case. The document is not copied but
                    ' referenced by its DocumentID, and the name added to the result is the bare
                    ' file name.
                    If String.IsNullOrEmpty(sDirectory) OrElse LCase(GeneralProperties.gsGetGeneralProperty(oClientInfo, "ServerPrintPath")) = "web" Then
                        Dim sCurrentUser As String = oClientInfo.oClientProperties.sCurrentUser
                        Dim lDivisionNr As Integer = glGetServerPrintTransferDivisionNr(oClientInfo, lOrderType, lOrderID)
                        Dim lNewFileID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
                        ' PrinterPath is cut to 255 characters with Left before quoting. These
                        ' order-document rows set DoNotDelete to -1.
                        Dim sCode As String = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID, PrinterPath, UserName, DivisionNr, DoNotDelete) VALUES(" & lNewFileID & ", " & Sys.Data.DataTools.gsStr2Sql(sFileNameNew, 150) & ", " & lDocumentID & "," & gs2Sql(Left(sPrinterPath, 255)) & "," & gs2Sql(sCurrentUser) & "," & lDivisionNr & ",-1)"
                        DataMethods2.glDBExecute(oClientInfo, sCode)
                    Else
                        ' File mode: the stored binary content of the document is written into the
                        ' main file's directory, joined with a backslash.
                        sFileNameNew = sDirectory & "\" & sFileNameNew
                        Dim bvtPDFContent As Byte() = galGetDocumentBinaryData(oClientInfo, lDocumentID)
                        Dim bwNewFile As BinWriter = FileObjects.FileSystem.CreateBinaryFile(sFileNameNew, True)
                        bwNewFile.Write(bvtPDFContent)
                        bwNewFile.Close()
                    End If
                    ' The result is a semicolon-separated list in recordset order: full paths in
                    ' file mode, bare names in web mode.
                    If sFiles <> "" Then
                        sFiles &= ";"
                    End If
                    sFiles &= sFileNameNew
                    ' Each document gets its own info file, passing the fixed value 6 and the
                    ' DocumentID where the SmartReport routine passes order type and order ID.
                    gsCreateServerPrintInfoFile(oClientInfo, sFileNameNew, 1, sPrinterPath, "", 6, lDocumentID)
                End If
                rs.MoveNext()
            End While
        End If
        ' The result is empty when bAsPDF is False, when the Sales/Purchase gate stops the method,
        ' or when no readable document matches.
        Return sFiles
    End Function

#End Region

#Region "CreateServerPrintDocument"

    ''' <summary>
    ''' Create ServerPrint Document
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="lDocumentID">DocumentID</param>
    ''' <param name="sFileName">FileName</param>
    ''' <param name="sPrinterPath">PrinterPath</param>
    ''' <returns>True or False</returns>
    Public Shared Function gbCreateServerPrintDocument(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo,
                                                       ByVal lDocumentID As Integer, ByVal sFileName As String, ByVal sPrinterPath As String) As Boolean
        ' The permission check comes first, so an unreadable document returns False before any row
        ' or file is created.
        If Not dorrador.Sys.Document.DocPermissions.gbCheckDocPermission(oClientInfo, lDocumentID, Document.DocPermissions.AccessRightsEnum.PermRead) Then
            Return False
        End If
        Dim sServerPrintPath As String = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ServerPrintPath")
        If sFileName = "" Then
            ' The tick count makes the default name unique per call. For example, document 45
            ' gives "ServerPrint_Doc45_<ticks>.pdf".
            sFileName = "ServerPrint_Doc" & lDocumentID & "_" & gsCStr(Date.Now.Ticks) & ".pdf"
        End If
        ' Unlike the order-document routine, the mode here depends only on ServerPrintPath. "web"
        ' queues a row with a division number looked up for order type 0 and order ID 0. Any other
        ' value is used as the target directory.
        If LCase(sServerPrintPath) = "web" Then
            Dim sCurrentUser As String = oClientInfo.oClientProperties.sCurrentUser
            Dim lDivisionNr As Integer = glGetServerPrintTransferDivisionNr(oClientInfo, 0, 0)
            Dim lNewFileID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
            Dim sCode As String = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID, PrinterPath, UserName, DivisionNr, DoNotDelete) VALUES(" & lNewFileID & ", " & Sys.Data.DataTools.gsStr2Sql(sFileName, 150) & ", " & lDocumentID & "," & gs2Sql(Left(sPrinterPath, 255)) & "," & gs2Sql(sCurrentUser) & "," & lDivisionNr & ",-1)"
            DataMethods2.glDBExecute(oClientInfo, sCode)
        Else
            sFileName = sServerPrintPath & "\" & sFileName
            Dim bvtPDFContent As Byte() = galGetDocumentBinaryData(oClientInfo, lDocumentID)
            Dim bwNewFile As BinWriter = FileObjects.FileSystem.CreateBinaryFile(sFileName, True)
            bwNewFile.Write(bvtPDFContent)
            bwNewFile.Close()
        End If
        ' The info file is registered in both modes, with the full path in file mode. After the
        ' permission check passes, True is always returned.
        gsCreateServerPrintInfoFile(oClientInfo, sFileName, 1, sPrinterPath, "", 6, lDocumentID)
        Return True
    End Function

#End Region

#Region "CreateServerPrintSmartReport"

    ''' <summary>
    ''' Get SmartReport PDF object
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="sSmartReportHTML">Report HTML string</param>
    ''' <returns>PDFDocument.PDFDocument object</returns>
    Public Shared Function goGetSmartReportPDF(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sSmartReportHTML As String) As dorrador.Sys.Print.PdfDocument.PDFDocument
        ' Uses 0 as the report ID. The next overload in turn adds 0 for order type and order ID.
        Return goGetSmartReportPDF(oClientInfo, sSmartReportHTML, 0)
    End Function

    ''' <summary>
    ''' Get SmartReport PDF object
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="sSmartReportHTML">Report HTML string</param>
    ''' <param name="lReportID">SmartReportID</param>
    ''' <returns>PDFDocument.PDFDocument object</returns>
    Public Shared Function goGetSmartReportPDF(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sSmartReportHTML As String, ByVal lReportID As Integer) As dorrador.Sys.Print.PdfDocument.PDFDocument
        Return goGetSmartReportPDF(oClientInfo, sSmartReportHTML, lReportID, 0, 0)
    End Function

    ''' <summary>
    ''' Get SmartReport PDF object
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="sSmartReportHTML">Report HTML string</param>
    ''' <param name="lReportID">SmartReportID</param>
    ''' <param name="lOrderType">Ordertype</param>
    ''' <param name="lOrderID">OrderID</param>
    ''' <returns>PDFDocument.PDFDocument object</returns>
    Public Shared Function goGetSmartReportPDF(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sSmartReportHTML As String, ByVal lReportID As Integer, ByVal lOrderType As Integer, ByVal lOrderID As Integer) As dorrador.Sys.Print.PdfDocument.PDFDocument
        ' Rendering is delegated to goCreatePDFDocument, which receives zeros and False for its
        ' other parameters, followed by order type, order ID and report ID.
        Return goCreatePDFDocument(oClientInfo, 0, sSmartReportHTML, 0, 0, False, lOrderType, lOrderID, lReportID)
    End Function

    ''' <summary>
    ''' Get SmartReport PrinterPath
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="lSmartReportID">SmartReportID</param>
    ''' <param name="sUsername">Username</param>
    ''' <returns>PrinterPath</returns>
    Public Shared Function gsGetSmartReportPrinterPath(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lSmartReportID As Integer, Optional ByVal sUsername As String = "") As String
        Dim sCurrentUsername As String = sUsername
        Dim sPrinterPath As String = String.Empty

        'Username used in filter
        If String.IsNullOrEmpty(sCurrentUsername) Then
            sCurrentUsername = oClientInfo.oClientProperties.sCurrentUser
        End If

        'Raise Before Event for SmartReportID and Username
        Dim oEventValues As New Tools.DynamicObject
        oEventValues.Prop("SmartReportID") = lSmartReportID
        oEventValues.Prop("UserName") = sCurrentUsername

        ' A handler of this before event may set PrinterPath on the event object. Any non-empty
        ' value it leaves there wins over all table lookups.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspPrintToolFunctions", "GetSmartReportPrinterPath", "", oEventValues)

        sPrinterPath = oEventValues.sProp("PrinterPath")

        If Not String.IsNullOrEmpty(sPrinterPath) Then
            Return sPrinterPath
        End If

        'Priority 1: Username and ReportID = SmartReportID
        sPrinterPath = gsGetDBValue(oClientInfo, "PrinterPath", "tdSmartReportPrinterPaths", "ReportID=" & lSmartReportID & " AND Username=" & gs2Sql(sCurrentUsername))

        If Not String.IsNullOrEmpty(sPrinterPath) Then
            Return sPrinterPath
        End If

        'Usergroups for User
        Dim sUsergroups As String = PermissionInfos.gsGetUserGroups(oClientInfo, sCurrentUsername)
        Dim sUsergroupSql As String = String.Empty

        For Each sUsergroup In sUsergroups.Split(";"c)
            If Not String.IsNullOrEmpty(sUsergroupSql) Then
                sUsergroupSql &= ","
            End If

            sUsergroupSql &= gs2Sql(sUsergroup)
        Next

        'Rest of priorities: Only if reportID = SmartReportID

        'Priority 2: No Username, but Usergroup and ReportID = SmartReportID
        sPrinterPath = gsGetDBValue(oClientInfo, "PrinterPath", "tdSmartReportPrinterPaths", "ReportID=" & lSmartReportID & " AND Usergroup IN (" & sUsergroupSql & ")")

        If Not String.IsNullOrEmpty(sPrinterPath) Then
            Return sPrinterPath
        End If

        'Priority 3: No Usergroup and No Username and ReportID = SmartReportID
        sPrinterPath = gsGetDBValue(oClientInfo, "PrinterPath", "tdSmartReportPrinterPaths", "ReportID=" & lSmartReportID & " AND Usergroup IS NULL AND Username IS NULL")

        If Not String.IsNullOrEmpty(sPrinterPath) Then
            Return sPrinterPath
        End If

        'Priority 4: Username and ReportID = -1
        sPrinterPath = gsGetDBValue(oClientInfo, "PrinterPath", "tdSmartReportPrinterPaths", "ReportID=-1 AND Username=" & gs2Sql(sCurrentUsername))

        If Not String.IsNullOrEmpty(sPrinterPath) Then
            Return sPrinterPath
        End If

        'Priority 5: No Username, but Usergroup and ReportID = -1
        sPrinterPath = gsGetDBValue(oClientInfo, "PrinterPath", "tdSmartReportPrinterPaths", "ReportID=-1 AND Usergroup IN (" & sUsergroupSql & ")")

        If Not String.IsNullOrEmpty(sPrinterPath) Then
            Return sPrinterPath
        End If

        'Priority 6: No Usergroup and No Username and ReportID = -1
        sPrinterPath = gsGetDBValue(oClientInfo, "PrinterPath", "tdSmartReportPrinterPaths", "ReportID=-1 AND Usergroup IS NULL AND Username IS NULL")

        ' The last lookup is returned unchecked, so an empty string means no row matched at any
        ' level.
        Return sPrinterPath
    End Function

    ''' <summary>
    ''' Create ServerPrint SmartReport
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="lSmartReportID">SmartReportID</param>
    ''' <param name="sSmartReportHTML">Report HTML string</param>
    ''' <returns>File name of created ServerPrint File</returns>
    Public Shared Function gsCreateServerPrintSmartReport(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lSmartReportID As Integer, ByVal sSmartReportHTML As String) As String
        Return gsCreateServerPrintSmartReport(oClientInfo, lSmartReportID, sSmartReportHTML, 0, 0)
    End Function

    ''' <summary>
    ''' Create ServerPrint SmartReport
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="lSmartReportID">SmartReportID</param>
    ''' <param name="sSmartReportHTML">Report HTML string</param>
    ''' <param name="lOrderType">Ordertype</param>
    ''' <param name="lOrderID">OrderID</param>
    ''' <returns>File name of created ServerPrint File</returns>
    Public Shared Function gsCreateServerPrintSmartReport(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lSmartReportID As Integer, ByVal sSmartReportHTML As String, ByVal lOrderType As Integer, ByVal lOrderID As Integer) As String
        Return gsCreateServerPrintSmartReport(oClientInfo, lSmartReportID, sSmartReportHTML, lOrderType, lOrderID, "")
    End Function

    ''' <summary>
    ''' Create ServerPrint SmartReport
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="lSmartReportID">SmartReportID</param>
    ''' <param name="sSmartReportHTML">Report HTML string</param>
    ''' <param name="lOrderType">Ordertype</param>
    ''' <param name="lOrderID">OrderID</param>
    ''' <param name="sPrinterPath">PrinterPath</param>
    ''' <returns>File name of created ServerPrint File</returns>
    Public Shared Function gsCreateServerPrintSmartReport(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lSmartReportID As Integer, ByVal sSmartReportHTML As String, ByVal lOrderType As Integer, ByVal lOrderID As Integer, ByVal sPrinterPath As String) As String
        ' Without a given printer path, the priority chain of gsGetSmartReportPrinterPath is used
        ' for the current user.
        If bIsNullOrEmpty(sPrinterPath) Then
            sPrinterPath = gsGetSmartReportPrinterPath(oClientInfo, lSmartReportID, "")
        End If

        Dim sFileName As String

        Dim sServerPrintPath As String = gsCStr(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "ServerPrintPath"))

        'Raise before Event
        Dim oEventValues As New Tools.DynamicObject
        oEventValues.Prop("SmartReportHTML") = sSmartReportHTML
        oEventValues.Prop("SmartReportID") = lSmartReportID
        oEventValues.Prop("ServerPrintPath") = sServerPrintPath
        oEventValues.Prop("OrderType") = lOrderType
        oEventValues.Prop("OrderID") = lOrderID

        ' A handler can set CancelPrint to stop everything and return an empty name. No file,
        ' queue row, archive document or after event is produced in that case.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BatchPrintProcess", "ServerPrint", "", oEventValues)
        If oEventValues.bProp("CancelPrint", False) Then
            Return ""
        End If
        ' ServerPrintPath is read back from the event object, so the value a handler leaves there
        ' decides between web mode and file mode and sets the target directory.
        sServerPrintPath = oEventValues.sProp("ServerPrintPath")

        ' The name is SmartReportPrint_<ReportID>_<ticks>, and ServerPrintPDF picks the extension:
        ' 0 gives ".htm", -1 or 2 give ".pdf" with PDF output. Any other value leaves the name
        ' without an extension and writes HTML. Example: report 7 with ServerPrintPDF 2 gives
        ' "SmartReportPrint_7_<ticks>.pdf".
        sFileName = "SmartReportPrint_" & lSmartReportID & "_" & Date.Now.Ticks
        Dim lServerPrintPDF As Integer = GeneralProperties.glGetGeneralProperty(oClientInfo, "ServerPrintPDF", Nothing, 0, 0)
        Dim bAsPDF As Boolean = False
        If lServerPrintPDF = 0 Then
            sFileName &= ".htm"
        ElseIf lServerPrintPDF = -1 Then
            sFileName &= ".pdf"
            bAsPDF = True
        ElseIf lServerPrintPDF = 2 Then
            lServerPrintPDF = -1
            sFileName &= ".pdf"
            bAsPDF = True
        End If
        If LCase(sServerPrintPath) = "web" Then
            Dim sCurrentUser As String = oClientInfo.oClientProperties.sCurrentUser
            Dim lDivisionNr As Integer = glGetServerPrintTransferDivisionNr(oClientInfo, lOrderType, lOrderID)
            oEventValues = New Tools.DynamicObject
            oEventValues.Prop("OrderType") = lOrderType
            oEventValues.Prop("OrderID") = lOrderID
            oEventValues.Prop("SmartReportID") = lSmartReportID
            oEventValues.Prop("UserName") = sCurrentUser

            ' In web mode a second before event lets handlers replace the user name that is stored
            ' with the queued row.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspPrintTools", "CreateServerPrintSmartReportWeb", "", oEventValues)
            sCurrentUser = oEventValues.sProp("UserName")

            'Construct FastString
            Dim fsNewDoc As New Tools.FastString
            fsNewDoc.bAppend(sSmartReportHTML)

            ' The HTML is stored as a new document, with the file name passed for both name
            ' arguments and the page size values 21 and 29.7. The document is then flagged
            ' SystemDoc=1, and the queue row points to its DocumentID.
            Dim lDocumentID As Integer = glString2Document(oClientInfo, fsNewDoc, True, sFileName, sFileName, 0, lSmartReportID, "", "", "", bAsPDF, 21D, 29.7D, lOrderType, lOrderID)
            DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=1", "DocumentID=" & lDocumentID)
            Dim lNewFileID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
            ' Unlike the order-document inserts, this row leaves DoNotDelete out.
            Dim sCode As String = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID, PrinterPath, UserName, DivisionNr) VALUES(" & lNewFileID & ", " & Sys.Data.DataTools.gsStr2Sql(sFileName, 150) & ", " & lDocumentID & "," & gs2Sql(Left(sPrinterPath, 255)) & "," & gs2Sql(sCurrentUser) & "," & lDivisionNr & ")"
            DataMethods2.glDBExecute(oClientInfo, sCode)
        Else
            ' File mode joins the directory with a forward slash, while the other two routines in
            ' this file use a backslash.
            sFileName = sServerPrintPath & "/" & sFileName
            ' PDF output renders the HTML through goGetSmartReportPDF and writes its stream. HTML
            ' output writes the report string itself.
            If bAsPDF Then
                Dim pdfServerPrint As dorrador.Sys.Print.PdfDocument.PDFDocument = goGetSmartReportPDF(oClientInfo, sSmartReportHTML, lSmartReportID, lOrderType, lOrderID)
                Dim bwNewFile As BinWriter = FileObjects.FileSystem.CreateBinaryFile(sFileName, True)
                bwNewFile.Write(pdfServerPrint.oPDFStream())
                bwNewFile.Close()
            Else
                Dim bwNewFile As BinWriter = FileObjects.FileSystem.CreateBinaryFile(sFileName, True)
                bwNewFile.Write(sSmartReportHTML, False)
                bwNewFile.Close()
            End If
        End If

        ' Attached order PDFs are handled only after the main file exists, and their names are
        ' derived from its file name. The returned list is not used here.
        gsCreateServerPrintOrderDocuments(oClientInfo, sFileName, sPrinterPath, bAsPDF, lOrderType, lOrderID)

        'Create order archive document
        If GeneralProperties.gbGetGeneralProperty(oClientInfo, "MakeOrderDocuments") And Not GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoServerPrint_MakeOrderDocuments") Then
            Dim sOrderType As String = ""
            If lOrderType = wfEnumOrderType.Sales Then
                sOrderType = "Sales"
            ElseIf lOrderType = wfEnumOrderType.Purchase Then
                sOrderType = "Purchase"
            End If
            If sOrderType <> "" Then
                Dim fsHTML As New Tools.FastString
                fsHTML.bAppend(sSmartReportHTML)
                gbCreateOrderArchiveDocument(oClientInfo, sOrderType, lOrderID, fsHTML, 0, lSmartReportID)
            End If
        End If

        ' The main file's info file carries the real order type and order ID, unlike the
        ' per-document info files.
        gsCreateServerPrintInfoFile(oClientInfo, sFileName, 1, sPrinterPath, "", lOrderType, lOrderID)

        ' PrintFileDir_SaveFiles additionally saves the report HTML through
        ' gbCreatePrintFileDirFile, again only for Sales and Purchase orders. This step does not
        ' depend on the archive settings.
        Dim bDoSave As Boolean = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintFileDir_SaveFiles")
        If bDoSave Then
            Dim sOrderType As String = ""
            If lOrderType = wfEnumOrderType.Sales Then
                sOrderType = "Sales"
            ElseIf lOrderType = wfEnumOrderType.Purchase Then
                sOrderType = "Purchase"
            End If
            If sOrderType <> "" Then
                Dim fsHTML As New Tools.FastString
                fsHTML.bAppend(sSmartReportHTML)
                gbCreatePrintFileDirFile(oClientInfo, sOrderType, lOrderID, fsHTML, 0, lSmartReportID)
            End If
        End If

        ' The after event receives the final file name (a full path in file mode, a bare name in
        ' web mode), the resolved printer path and the ServerPrintPath as possibly changed by a
        ' handler. The same name is returned to the caller.
        oEventValues = New Tools.DynamicObject
        oEventValues.Prop("FileNames") = sFileName
        oEventValues.Prop("OrderType") = lOrderType
        oEventValues.Prop("OrderID") = lOrderID
        oEventValues.Prop("SmartReportID") = lSmartReportID
        oEventValues.Prop("ServerPrintPath") = sServerPrintPath
        oEventValues.Prop("PrinterPath") = sPrinterPath
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspPrintToolFunctions", "CreateServerPrintSmartReport", "", oEventValues)

        Return sFileName
    End Function

#End Region
#Region "CreateOrderArchiveDocument"

    ''' <summary>
    ''' Create Order Archive Document
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="sOrderType">OrderType as String (Sales, Purchase)</param>
    ''' <param name="lOrderID">OrderID</param>
    ''' <param name="fsOrderHTML">Order HTML FastString</param>
    ''' <param name="lFormID">OrderForm Document FormID</param>
    ''' <returns>Boolean for success</returns>
    Public Shared Function gbCreateOrderArchiveDocument(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo,
        ByVal sOrderType As String, ByVal lOrderID As Integer, ByVal fsOrderHTML As Tools.FastString, ByVal lFormID As Integer) As Boolean
        ' Forwards with SmartReportID 0.
        Return gbCreateOrderArchiveDocument(oClientInfo, sOrderType, lOrderID, fsOrderHTML, lFormID, 0)
    End Function

    ''' <summary>
    ''' Create Order Archive Document
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo object</param>
    ''' <param name="sOrderType">OrderType as String (Sales, Purchase)</param>
    ''' <param name="lOrderID">OrderID</param>
    ''' <param name="fsOrderHTML">Order HTML FastString</param>
    ''' <param name="lFormID">OrderForm Document FormID</param>
    ''' <param name="lSmartReportID">SmartReportID</param>
    ''' <returns>Boolean for success</returns>
    Public Shared Function gbCreateOrderArchiveDocument(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo,
        ByVal sOrderType As String, ByVal lOrderID As Integer, ByVal fsOrderHTML As Tools.FastString, ByVal lFormID As Integer, ByVal lSmartReportID As Integer) As Boolean
        ' Forwards with an empty string as the last argument.
        Return gbCreateOrderArchiveDocument(oClientInfo, sOrderType, lOrderID, fsOrderHTML, lFormID, lSmartReportID, "")
    End Function

#End Region
End Class
