' Turns order HTML or smart report output into stored documents, or into raw PDF bytes for the
' caller. mlCreateOrderDocument works out the order type and number and builds the HTML, either
' from a smart report or from the order's print form. It then returns PDF bytes directly or passes
' the HTML to glString2Document. Each shorter glString2Document overload fills in one default and
' calls the next, ending in the 17-parameter version. That version writes the content to document
' storage or to a numbered file under the client document path, and inserts or updates the
' tdDocuments row. Private documents also get tsSecItemApprovals rows; the session cache carries
' the PDF mode flag and the print form ID between calls.
#Region "Imports"
Imports System.IO
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Document
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.Print.PdfDocument
Imports dorrador.FrontendSystem

#End Region

Partial Public Class ToolFunctions

#Region "Tools"

  ''' <summary>
  ''' Builds a file name by turning space, dot, colon and both slashes into "_" and deleting double
  ''' quotes, then turning any character the platform forbids in file names into "_". Example:
  ''' "Order 12.5/A" gives "Order_12_5_A". Because no dot survives, glString2Document treats the
  ''' result as having no extension and appends one.
  ''' </summary>
  Public Shared Function gsReplaceDocFileNameChars(ByVal oClientInfo As ClientInfo, ByVal sDocFileName As String) As String
    Dim sRandomizedDocFileName As String

    sRandomizedDocFileName = sDocFileName

    sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, " ", "_", True)
    sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, ".", "_", True)
    sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, ":", "_", True)
    sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, "/", "_", True)
    sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, "\", "_", True)
    ' Quotes are removed here, before the invalid-character loop, so they vanish instead of
    ' becoming "_".
    sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, Chr(34), "", True)

    For Each oChar As Char In Path.GetInvalidFileNameChars
      sRandomizedDocFileName = StringFunctions.Replace(sRandomizedDocFileName, CStr(oChar), "_", True)
    Next

    Return sRandomizedDocFileName
  End Function

  ''' <summary>
  ''' Returns the new tdDocuments ID from glString2Document, -1 when the smart report cannot be
  ''' initialised, or 0 (Return Nothing on an Integer) when only PDF bytes are wanted. In that last
  ''' case nothing is stored and the bytes come back through abPDFContent.
  ''' </summary>
  Private Shared Function mlCreateOrderDocument(ByVal oClientInfo As ClientInfo, _
                                             ByVal lOrderID As Integer, _
                                             ByVal lFormID As Integer, _
                                             ByVal lOrderType As wfEnumOrderType, _
                                             ByVal bPrivate As Boolean, _
                                             ByVal sDocumentDesc As String, _
                                             ByVal sUserGroupAll As String, _
                                             ByVal sUserGroupRead As String, _
                                             ByVal bAsPDF As Boolean, _
                                             ByVal bOnlyPDFContent As Boolean, _
                                             ByRef abPDFContent() As Byte, _
                                             ByVal bNoBackgroundDoc As Boolean, _
                                             ByVal sDocumentGroup As String, _
                                             ByVal lSmartReportID As Integer) As Integer
    Dim fsDocument As New FastString
    Dim fsTempDocument As New FastString
    Dim sOrderType As String
    Dim sOrderNR As String
    Dim sFileName As String

    ' Maps the enum to a type name; any other enum value leaves sOrderType as Nothing, so neither
    ' this nor the next Select assigns a name or number.
    Select Case lOrderType
      Case wfEnumOrderType.Purchase
        sOrderType = "Purchase"

      Case wfEnumOrderType.Sales
        sOrderType = "Sales"

      Case wfEnumOrderType.Report
        sOrderType = "Report"

      Case wfEnumOrderType.Reminder
        sOrderType = "Reminder"
    End Select

    sDocumentDesc = gsGetOrderDocumentDesc(oClientInfo, sOrderType, lOrderID, sDocumentDesc)

    ' Looks up the display number per type. For reports, lFormID is replaced by the report's
    ' FormID and the report description stands in for the number; reminders use the description
    ' with dots turned into "_".
    Select Case sOrderType
      Case "Sales", "SalesOrders"
        sOrderType = "Sales"
        sOrderNR = DataMethods.gsGetDBValue(oClientInfo, "Ordernumber", "tdSalesOrders", "OrderID=" & lOrderID)

      Case "Purchase", "PurchaseOrders"
        sOrderType = "Purchase"
        sOrderNR = DataMethods.gsGetDBValue(oClientInfo, "Ordernumber", "tdPurchaseOrders", "OrderID=" & lOrderID)

      Case "Report"
        sOrderType = "Report"
        lFormID = DataMethods.glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & lOrderID)
        sOrderNR = DataMethods.gsGetDBValue(oClientInfo, "ReportDesc", "tdCustomReports", "ReportID=" & lOrderID)

      Case "Reminder"
        sOrderNR = StringFunctions.Replace(sDocumentDesc, ".", "_", True)
    End Select


    ' The PDF flag is written to the session cache before either HTML path below runs; -1 and 0
    ' are the VB values of True and False.
    If bAsPDF Then
      oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
    Else
      oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", 0)
    End If

    ' Smart report path: the order ID is passed to every section as the fixed parameter
    ' txtOrderID, and the print language follows the order.
    If lSmartReportID <> 0 Then
      Dim oSmartReport As New AspReports.SmartReport
      If Not oSmartReport.bInitReport(oClientInfo, lSmartReportID, False) Then Return -1

      AspReports.SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oSmartReport, "txtOrderID", lOrderID.ToString)

      oSmartReport.sPrintLanguage = gsGetLanguage(oClientInfo, sOrderType, lOrderID)

      fsDocument.bAppend(oSmartReport.gsGetHTML)

    Else
      ' When lFormID is 0 here, the form actually used is read back from the session cache key
      ' Print/GetOrderHTML/FormID (default "0"), so that read must stay after this call.
      fsDocument = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False, 100)

      If lFormID = 0 Then lFormID = DataTypeFunctions.glCInt(oClientInfo.oSessionCache.gsGetValue("Print", "GetOrderHTML", "FormID", "0"))

      ' For HTML output only, a doctype and a UTF-8 charset meta tag are placed in front by
      ' building a new FastString and swapping it in; PDF input stays unchanged.
      If bAsPDF = False Then
        fsTempDocument.bAppend("<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><HTML><head>" &
                               "<meta http-equiv=""content-type"" content=""text/html;CHARSET=UTF-8"">")
        fsTempDocument.bAppend(fsDocument.sString)
        fsDocument = fsTempDocument
      End If
    End If

    If sDocumentDesc = "" Then sDocumentDesc = sOrderNR

    ' Non-PDF names keep their dots after spaces are removed: "SO 1.5" becomes "SO1.5".
    ' glString2Document then sees a dot, appends no extension and leaves the MIME type empty.
    sFileName = StringFunctions.Replace(sOrderNR, " ", "", True)
    ' For PDFs the file name is the description passed through gsReplaceDocFileNameChars, so it
    ' contains no dot and glString2Document appends the extension.
    If bAsPDF Then sFileName = gsReplaceDocFileNameChars(oClientInfo, sDocumentDesc)

    ' The PDF is built from fsDocument whatever bAsPDF is, with page size 0,0. The OnPDFCreated
    ' event gets the PDF object before its bytes are copied out.
    If bOnlyPDFContent Then
      Dim oPDF As PDFDocument = goCreatePDFDocument(oClientInfo, lFormID, fsDocument.sString, 0, 0, bNoBackgroundDoc, lOrderType, lOrderID, lSmartReportID)

      Dim oEventParams As New DynamicObject
      oEventParams.Prop("PDF") = oPDF
      oEventParams.Prop("PrintFormID") = lFormID
      oEventParams.Prop("OrderType") = lOrderType
      oEventParams.Prop("OrderID") = lOrderID
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StringToDocument", "OnPDFCreated", "", oEventParams)

      ' The stream must be read before bClear runs.
      abPDFContent = oPDF.oPDFStream
      oPDF.bClear()
      oPDF = Nothing
      Return Nothing
    Else
      ' The call resolves to the 15-parameter overload, which passes bUseFixedSize False. The 21 x
      ' 29.7 (A4 in cm) values therefore never reach PDF creation.
      Return glString2Document(oClientInfo, fsDocument, bPrivate, sDocumentDesc, sFileName, lFormID, lSmartReportID, sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, 21, 29.7, lOrderType, lOrderID)
    End If

  End Function

  ''' <summary>
  ''' Wraps the string in a FastString; it then goes through the FastString overloads, each adding
  ''' one default: print form 0, smart report 0, bUseFixedSize False, existing document 0.
  ''' </summary>
  Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal sHTML As String, ByVal bPrivate As Boolean, ByVal sDocumentDesc As String, ByVal sFileName As String, Optional ByVal sDocumentGroup As String = "", Optional ByVal sUserGroupAll As String = "", Optional ByVal sUserGroupRead As String = "", Optional ByVal bAsPDF As Boolean = False, Optional ByVal dPageWidth As Decimal = 21, Optional ByVal dPageHeight As Decimal = 29.7) As Integer
    Dim fsHTML As New FastString
    fsHTML.bAppend(sHTML)
    Return glString2Document(oClientInfo, fsHTML, bPrivate, sDocumentDesc, sFileName, sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight)
  End Function

  Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal ofsHTML As FastString, ByVal bPrivate As Boolean, ByVal sDocumentDesc As String, ByVal sFileName As String, Optional ByVal sDocumentGroup As String = "", Optional ByVal sUserGroupAll As String = "", Optional ByVal sUserGroupRead As String = "", Optional ByVal bAsPDF As Boolean = False, Optional ByVal dPageWidth As Decimal = 21, Optional ByVal dPageHeight As Decimal = 29.7) As Integer
    Return glString2Document(oClientInfo, ofsHTML, bPrivate, sDocumentDesc, sFileName, 0, sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight, 0, 0)
  End Function

  Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal ofsHTML As FastString, ByVal bPrivate As Boolean, ByVal sDocumentDesc As String, ByVal sFileName As String, ByVal lPrintFormID As Integer, Optional ByVal sDocumentGroup As String = "", Optional ByVal sUserGroupAll As String = "", Optional ByVal sUserGroupRead As String = "", Optional ByVal bAsPDF As Boolean = False, Optional ByVal dPageWidth As Decimal = 21, Optional ByVal dPageHeight As Decimal = 29.7, Optional ByVal lOrderType As Integer = 0, Optional ByVal lOrderID As Integer = 0) As Integer

    Return glString2Document(oClientInfo, ofsHTML, bPrivate, sDocumentDesc, sFileName, lPrintFormID, 0, sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight, lOrderType, lOrderID)
  End Function

  Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal ofsHTML As FastString, ByVal bPrivate As Boolean, ByVal sDocumentDesc As String, ByVal sFileName As String, ByVal lPrintFormID As Integer, ByVal lSmartReportID As Integer, Optional ByVal sDocumentGroup As String = "", Optional ByVal sUserGroupAll As String = "", Optional ByVal sUserGroupRead As String = "", Optional ByVal bAsPDF As Boolean = False, Optional ByVal dPageWidth As Decimal = 21, Optional ByVal dPageHeight As Decimal = 29.7, Optional ByVal lOrderType As Integer = 0, Optional ByVal lOrderID As Integer = 0) As Integer
    Return glString2Document(oClientInfo, ofsHTML, bPrivate, sDocumentDesc, sFileName, lPrintFormID, lSmartReportID, sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight, lOrderType, lOrderID, False)
  End Function

  Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal ofsHTML As FastString, _
                                            ByVal bPrivate As Boolean, _
                                            ByVal sDocumentDesc As String, _
                                            ByVal sFileName As String, _
                                            ByVal lPrintFormID As Integer, _
                                            ByVal lSmartReportID As Integer, _
                                            ByVal sDocumentGroup As String, _
                                            ByVal sUserGroupAll As String, _
                                            ByVal sUserGroupRead As String, _
                                            ByVal bAsPDF As Boolean, _
                                            ByVal dPageWidth As Decimal, _
                                            ByVal dPageHeight As Decimal, _
                                            ByVal lOrderType As Integer, _
                                            ByVal lOrderID As Integer, _
                                            ByVal bUseFixedSize As Boolean) As Integer
    Return glString2Document(oClientInfo, ofsHTML, bPrivate, sDocumentDesc, sFileName,
                             lPrintFormID, lSmartReportID,
                             sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight,
                             lOrderType, lOrderID, bUseFixedSize, 0)
  End Function

  ''' <summary>
  ''' Stores the content and returns the tdDocuments ID: the given lExistingDocumentID when it is
  ''' non-zero in the private branch, otherwise a freshly allocated ID.
  ''' </summary>
  Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal ofsHTML As FastString, _
                                           ByVal bPrivate As Boolean, _
                                           ByVal sDocumentDesc As String, _
                                           ByVal sFileName As String, _
                                           ByVal lPrintFormID As Integer, _
                                           ByVal lSmartReportID As Integer, _
                                           ByVal sDocumentGroup As String, _
                                           ByVal sUserGroupAll As String, _
                                           ByVal sUserGroupRead As String, _
                                           ByVal bAsPDF As Boolean, _
                                           ByVal dPageWidth As Decimal, _
                                           ByVal dPageHeight As Decimal, _
                                           ByVal lOrderType As Integer, _
                                           ByVal lOrderID As Integer, _
                                           ByVal bUseFixedSize As Boolean, _
                                           ByVal lExistingDocumentID As Integer) As Integer
    Dim lPrivateDocID As Integer
    Dim abContent() As Byte
    Dim lDocID As Integer

    Dim sSQL As String
    Dim sExtension As String = String.Empty
    Dim sDocumentMIME As String = String.Empty
    ' Chooses extension and MIME type. A name without a dot gets ".pdf" or ".htm". A PDF name with
    ' a dot gets ".pdf" unless it already ends with it. A non-PDF name with a dot gets no
    ' extension and a "text/html" MIME type only if it ends in ".txt" or contains ".htm". Example:
    ' "Invoice_42" as PDF becomes "Invoice_42.pdf".
    If StringFunctions.InStr(1, sFileName, ".", True) > 0 Then
      If bAsPDF Then
        sDocumentMIME = "application/pdf"
        If Not sFileName.EndsWith(".pdf", StringComparison.InvariantCultureIgnoreCase) Then
          sExtension = ".pdf"
        End If
      Else
        If sFileName.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) OrElse sFileName.ToLower.Contains(".htm") Then
          sDocumentMIME = "text/html"
        End If
      End If
    Else
      If bAsPDF Then
        sExtension = ".pdf"
        sDocumentMIME = "application/pdf"
      Else
        sExtension = ".htm"
        sDocumentMIME = "text/html"
      End If
    End If

    ' Private documents are kept as binary in DocStorage and referenced by PrivateDocID; the Else
    ' branch instead writes a file to disk.
    If bPrivate Then
      If bAsPDF Then
        Dim oPDF As PDFDocument = Nothing
        ' Without a smart report, the page size is passed only when bUseFixedSize is set;
        ' otherwise 0,0 goes to goCreatePDFDocument.
        If lSmartReportID = 0 Then
          If bUseFixedSize Then
            oPDF = goCreatePDFDocument(oClientInfo, lPrintFormID, ofsHTML.sString, dPageWidth, dPageHeight, False, lOrderType, lOrderID)
          Else
            oPDF = goCreatePDFDocument(oClientInfo, lPrintFormID, ofsHTML.sString, 0, 0, False, lOrderType, lOrderID)
          End If
        Else
          oPDF = goGetSmartReportPDF(oClientInfo, ofsHTML.sString, lSmartReportID, lOrderType, lOrderID)
        End If

        ' OnPDFCreated handlers receive the PDF object with the form and order context before its
        ' bytes are read.
        Dim oEventParams As New DynamicObject
        oEventParams.Prop("PDF") = oPDF
        oEventParams.Prop("PrintFormID") = lPrintFormID
        oEventParams.Prop("OrderType") = lOrderType
        oEventParams.Prop("OrderID") = lOrderID
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StringToDocument", "OnPDFCreated", "", oEventParams)

        abContent = oPDF.oPDFStream
        oPDF.bClear()
        oPDF = Nothing
      Else
        ' HTML is stored as UTF-8 bytes, matching the charset meta tag that mlCreateOrderDocument
        ' adds for non-PDF output.
        abContent = Text.Encoding.UTF8.GetBytes(ofsHTML.sString)
      End If

      lPrivateDocID = DocStorage.glStoreBinary(oClientInfo, abContent, "")

      ' VB "/" divides as floating point, so the size keeps fractions of a KB: 2560 bytes give
      ' 2.5. Both the update and the insert below write DocumentSizeKB.
      Dim gcSize As Decimal = DataTypeFunctions.gcCCur(abContent.Length / 1024)

      ' An existing document first gets a version created and then has its row repointed to the
      ' new binary, size, dates and user. DocumentDesc and DocumentPath stay as they were, and
      ' DocumentGroup changes only when a non-empty group is given.
      If lExistingDocumentID <> 0 Then
        lDocID = lExistingDocumentID
        DocDocumentsT.glCreateDocumentVersion(oClientInfo, lDocID)

        sSQL = "PrivateDocID=" & lPrivateDocID & "," &
               "DocumentSizeKB=" & gs2Sql(gcSize) & "," &
               "VersionDate=" & gs2Sql(Date.Now) & "," &
               "ChangeDate=" & gs2Sql(Date.Now) & "," &
               "ChangeUser=" & gs2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," &
               "VersionUser=" & gs2Sql(oClientInfo.oClientProperties.sCurrentUser)

        If sDocumentGroup <> "" Then
          sSQL &= ",DocumentGroup=" & DataTools.gsStr2Sql(sDocumentGroup)
        End If

        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", sSQL, "DocumentID=" & lDocID)

      Else
        ' A new row gets DocumentType 4 for PDF and 1 otherwise, the MIME type as
        ' DocumentTypeDesc, DivisionNR 0, and only the file name plus extension as DocumentPath.
        lDocID = RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")

        sSQL = "INSERT tdDocuments (DocumentID, UserName,CreationDate,DocumentType,DocumentTypeDesc,DocumentDesc,DivisionNR,DocumentPath,PrivateDocID,DocumentGroup,DocumentSizeKB) VALUES( " & lDocID & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & DataTools.gsDateTime2Sql(Now) & "," & BasicFunctions.IIf(bAsPDF, "4", "1") & "," & DataTools.gsStr2Sql(sDocumentMIME) & "," & DataTools.gsStr2Sql(sDocumentDesc, 100) & ",0," & DataTools.gsStr2Sql(sFileName & sExtension) & "," & lPrivateDocID & "," & DataTools.gsStr2Sql(sDocumentGroup) & "," & gs2Sql(gcSize) & ")"
        DataMethods2.glDBExecute(oClientInfo, sSQL)
      End If

      Dim sWhere As String

      ' Permission rows for entity 6000 and this document: the "all" group gets Permission 1 and
      ' the read group Permission 3, both with UserType -1. Each insert runs only if no row with
      ' the same entity, item, user type and name exists, so a new version does not duplicate
      ' them.
      sSQL = "INSERT tsSecItemApprovals (EntityID,ItemID,UserName,UserType,Permission) VALUES ($1$,$2$,$3$,$4$,$5$)"

      If sUserGroupAll <> "" Then
        sSQL = StringFunctions.Replace(sSQL, "$1$", "6000", True)
        sSQL = StringFunctions.Replace(sSQL, "$2$", lDocID, True)
        sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql(sUserGroupAll), True)
        sSQL = StringFunctions.Replace(sSQL, "$4$", "-1", True)
        sSQL = StringFunctions.Replace(sSQL, "$5$", "1", True)

        sWhere = "EntityID=6000 AND ItemID=" & lDocID & " AND UserType=-1 AND UserName=" & DataTools.gsStr2Sql(sUserGroupAll)

        If Not DataMethods.gbDBExists(oClientInfo, "ItemID", "tsSecItemApprovals", sWhere, wfEnumDataSources.wfDataSourceData) Then
          DataMethods2.glDBExecute(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceData)
        End If
      End If

      ' The template is reset because the previous block replaced its placeholders in place.
      sSQL = "INSERT tsSecItemApprovals (EntityID,ItemID,UserName,UserType,Permission) VALUES ($1$,$2$,$3$,$4$,$5$)"
      If sUserGroupRead <> "" Then
        sSQL = StringFunctions.Replace(sSQL, "$1$", "6000", True)
        sSQL = StringFunctions.Replace(sSQL, "$2$", lDocID, True)
        sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql(sUserGroupRead), True)
        sSQL = StringFunctions.Replace(sSQL, "$4$", "-1", True)
        sSQL = StringFunctions.Replace(sSQL, "$5$", "3", True)
        sWhere = "EntityID=6000 AND ItemID=" & lDocID & " AND UserType=-1 AND UserName=" & DataTools.gsStr2Sql(sUserGroupRead)

        If Not DataMethods.gbDBExists(oClientInfo, "ItemID", "tsSecItemApprovals", sWhere, wfEnumDataSources.wfDataSourceData) Then
          DataMethods2.glDBExecute(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceData)
        End If
      End If

      ' The current user gets Permission 1 with UserType 0; any exception here is discarded, and
      ' the document ID is still returned.
      Try
        sSQL = "INSERT tsSecItemApprovals (EntityID,ItemID,UserName,UserType,Permission) VALUES ($1$,$2$,$3$,$4$,$5$)"

        sSQL = StringFunctions.Replace(sSQL, "$1$", "6000", True)
        sSQL = StringFunctions.Replace(sSQL, "$2$", lDocID, True)
        sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
        sSQL = StringFunctions.Replace(sSQL, "$4$", "0", True)
        sSQL = StringFunctions.Replace(sSQL, "$5$", "1", True)

        sWhere = "EntityID=6000 AND ItemID=" & lDocID & " AND UserType=0 AND UserName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)

        If Not DataMethods.gbDBExists(oClientInfo, "ItemID", "tsSecItemApprovals", sWhere, wfEnumDataSources.wfDataSourceData) Then
          DataMethods2.glDBExecute(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceData)
        End If
      Catch ex As Exception

      End Try

    Else
      ' The file path is sDocPath\database\name with spaces removed plus the extension. An empty
      ' name becomes Order.htm, and the extension is forced to ".htm" even when bAsPDF is set.
      Dim oFS As FileSystem
      oFS = New FileSystem

      Dim oFile As FileWriter
      Dim sDocFilePath As String

      sDocFilePath = oClientInfo.sDocPath & "\" & oClientInfo.oClientProperties.sCurrentDatabase

      If sFileName <> "" Then
        sDocFilePath = sDocFilePath & "\" & StringFunctions.Replace(sFileName, " ", "", True) & sExtension
      Else
        sDocFilePath = sDocFilePath & "\Order.htm"
        sExtension = ".htm"
        sFileName = "Order"
      End If

      ' sFileName gets the same "_n" suffix as the path, so the DocumentPath stored later matches
      ' the file on disk. When no extension was appended, the suffix goes after the whole name: an
      ' existing "report.txt" leads to "report.txt_1".
      Dim iCount As Integer = 0

      ' The base for numbering drops the appended extension (".pdf", ".htm" or none).
      ' Example: ...\Order.htm gives ...\Order, then ...\Order_1.htm, ...\Order_2.htm
      ' until a free name is found.
      Dim sTempFilePath As String = StringFunctions.Left(sDocFilePath, StringFunctions.Len(sDocFilePath) - StringFunctions.Len(sExtension))
      Dim sTempFileName As String = sFileName

      ' Loops while the candidate path exists, counting up from 1.
      Do Until Not dorrador.Sys.FileObjects.FileSystem.FileExists(sDocFilePath)
        iCount = iCount + 1
        sDocFilePath = sTempFilePath & "_" & iCount & sExtension
        sFileName = sTempFileName & "_" & iCount
      Loop

      If bAsPDF Then
        ' PDFs mit CDATA Tags für characters lassen sich nicht aufrufen.
        Dim cleanHTML As String = StringFunctions.Replace(ofsHTML.sString, "€", "&euro;", True)

        Dim oPDF As PDFDocument = Nothing
        If lSmartReportID = 0 Then
          ' Only the form-based PDF gets the euro replacement; the smart report PDF is built from
          ' the unchanged HTML.
          oPDF = goCreatePDFDocument(oClientInfo, lPrintFormID, cleanHTML, 0, 0, False, lOrderType, lOrderID)
        Else
          oPDF = goGetSmartReportPDF(oClientInfo, ofsHTML.sString, lSmartReportID, lOrderType, lOrderID)
        End If

        Dim oEventParams As New DynamicObject
        oEventParams.Prop("PDF") = oPDF
        oEventParams.Prop("PrintFormID") = lPrintFormID
        oEventParams.Prop("OrderType") = lOrderType
        oEventParams.Prop("OrderID") = lOrderID
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StringToDocument", "OnPDFCreated", "", oEventParams)

        ' Asterisks are replaced only in the path used for saving, not in the name written to
        ' tdDocuments.
        oPDF.bSaveToFile(StringFunctions.Replace(sDocFilePath, "*", "_", True))
        oPDF.bClear()
        oPDF = Nothing
      Else
        oFile = oFS.CreateTextFile(sDocFilePath, True)
        ' The HTML file gets the same euro-to-entity replacement as the form-based PDF.
        oFile.Write(StringFunctions.Replace(ofsHTML.sString, "€", "&euro;", True))
        oFile.Close()
      End If

      ' The row is inserted after the file is written and, unlike the private branch, stores
      ' neither PrivateDocID nor DocumentSizeKB.
      lDocID = RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")

      sSQL = "INSERT tdDocuments (DocumentID, UserName,CreationDate,DocumentType,DocumentTypeDesc,DocumentDesc,DivisionNR,DocumentPath,DocumentGroup) VALUES( " & lDocID & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & DataTools.gsDateTime2Sql(Now) & "," & BasicFunctions.IIf(bAsPDF, "4", "1") & "," & DataTools.gsStr2Sql(sDocumentMIME) & "," & DataTools.gsStr2Sql(sDocumentDesc, 100) & ",0," & DataTools.gsStr2Sql(StringFunctions.Replace(sFileName, " ", "", True) & sExtension) & "," & DataTools.gsStr2Sql(sDocumentGroup) & ")"
      DataMethods2.glDBExecute(oClientInfo, sSQL)
    End If

    Return lDocID
  End Function

  Public Shared Function myVal(ByVal sVal As String) As Double
    Return DataTypeFunctions.Val(sVal)
  End Function

  ''' <summary>
  ''' Concatenates sChar l times; multi-character strings repeat whole, and l of 0 or less yields
  ''' "". Example: ("-", 3) gives "---".
  ''' </summary>
  Public Shared Function gsCharToString(ByVal sChar As String, ByVal l As Integer) As String
    Dim i As Integer
    Dim sOut As String

    sOut = ""

    For i = 1 To l
      sOut = sOut & sChar
    Next

    Return sOut
  End Function

  ''' <summary>
  ''' Returns a GroupID/GroupDesc recordset for choosing a report data source group, or Nothing for
  ''' the None and StoredProcedure source types or after a logged error.
  ''' </summary>
  Public Shared Function grsGetDataSourceGroupNames(ByVal oClientInfo As ClientInfo, _
                                             ByVal sReportID As String, Optional ByVal lCurrGroupID As Integer = Nothing, Optional ByVal sParams As String = "") As Recordset

    Try
      Dim i As Integer
      Dim rsOut As Recordset = Nothing
      Dim sSQL As String
      Dim lUserDataViewID As Integer
      Dim oDataView As New DataViews.DataView
      Dim oDataViewField As New DataViews.DataViewField
      Dim oDataViewMeths As New DataViews.DataViewMethods
      Dim oDataViewTools As New DataViews.DataViewTools
      grsGetDataSourceGroupNames = Nothing

      Dim oViewTables As Collection
      Dim oViewTable As DataViews.DataViewTable

      ' "WHERE 0=1" returns no rows; the query only supplies an empty recordset with both columns,
      ' which is then filled by AddNew.
      sSQL = "SELECT GroupID,GroupDesc FROM tdPrintFormsActionGroups " & _
             "WHERE 0=1"

      ' The report's DataSourceType picks how rows are built; sReportID is converted with glCInt
      ' before the lookup.
      Select Case CType(DataMethods.glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", "ReportID=" & DataTypeFunctions.glCInt(sReportID)), wfEnumSmartReportDataSource)
        Case wfEnumSmartReportDataSource.None

        ' Dataset sources offer only the translated "Alle" entry with ID 0.
        Case wfEnumSmartReportDataSource.Datasets
          rsOut = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
          rsOut.AddNew()

          rsOut("GroupID").Value = 0
          rsOut("GroupDesc").Value = Dictionary.gsTranslate(oClientInfo, "Alle")
          rsOut.MoveFirst()

        Case wfEnumSmartReportDataSource.Form
          lUserDataViewID = DataMethods.glGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", "ReportID=" & DataTypeFunctions.glCInt(sReportID))


          oDataView.bInit(oClientInfo, lUserDataViewID)
          oViewTables = oDataView.DataViewTables

          rsOut = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
          i = 1

          ' An Integer compared with Nothing compares with 0, so the current group is listed first
          ' only when it is non-zero. Its name comes from the 1-based collection index, which
          ' matches the numbering used below.
          If lCurrGroupID <> Nothing Then
            rsOut.AddNew()
            rsOut("GroupID").Value = lCurrGroupID
            rsOut("GroupDesc").Value = oViewTables(lCurrGroupID).sDataViewName
          End If

          ' Example with three view tables and current group 2: rows (2, name 2), (0, Alle), (1,
          ' name 1), (3, name 3).
          rsOut.AddNew()
          rsOut("GroupID").Value = 0
          rsOut("GroupDesc").Value = Dictionary.gsTranslate(oClientInfo, "Alle")

          ' A missing table collection gets a placeholder row with ID 1. An empty collection adds
          ' nothing beyond "Alle" and the current group.
          If Not oViewTables Is Nothing Then
            If oViewTables.Count() > 0 Then
              For Each oViewTable In oViewTables
                If lCurrGroupID <> i Then
                  rsOut.AddNew()
                  rsOut("GroupID").Value = i
                  rsOut("GroupDesc").Value = oViewTable.sDataViewName
                End If
                i = i + 1
              Next
            End If
          Else
            rsOut.AddNew()
            rsOut("GroupID").Value = 1
            rsOut("GroupDesc").Value = Dictionary.gsTranslate(oClientInfo, "Keine Felder in aktueller Datenquelle gefunden")
          End If
          
          ' Positions the recordset on its first row before it is returned.
          rsOut.MoveFirst()

        Case wfEnumSmartReportDataSource.StoredProcedure

      End Select

      Return rsOut

    Catch ex As Exception
      ' The error is logged with the function name, and the Nothing assigned at the start becomes
      ' the return value.
      oClientInfo.LogSysEvent("grsGetDataSourceGroupNames:" & StringFunctions.vbCrLf() & ex.Message)
    End Try
  End Function

#End Region


End Class
