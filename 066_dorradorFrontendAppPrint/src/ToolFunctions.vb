' Turns printable HTML content into print jobs, written either as files in a folder or as stored
' documents queued in the tsServerPrintWeb table, and builds the PDF documents used for print
' forms. Each gsCreateServerPrintFile overload fills in defaults and ends in the
' thirteen-parameter version, which writes HTML or, through goCreatePDFDocument, a PDF.
' gsCreateServerPrintInfoFile then builds a companion XML job description with printer, copy count
' and parameters, and applies the same split between folder and web queue. goCreatePDFDocument
' applies fonts, protection, page settings, background and appended documents, and ZUGFeRD
' content. Before events let handlers change names, user names, XML and background IDs before they
' are used, and an after event receives the finished PDF.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.Xml.XmlFunctions
Imports wfTools.PrintTools.WordTools
Imports dorrador.Sys.Tools.FastStringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.Sales.OrderTools
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Print.PdfDocument
Imports dorrador.Sys.Reports

Partial Public Class ToolFunctions

    ''' <summary>
    ''' Row and column defaults are kept as strings, not numbers.
    ''' </summary>
    Private Const csDefRow As String = "1", csDefCol As String = "1"
    Private Const csDefContent As String = ""
    Private Const csDefActionID As Integer = 0
    Private Const csDefActionText As String = ""
    ''' <summary>
    ''' Alignment default holds two values separated by a semicolon.
    ''' </summary>
    Private Const csDefAlign As String = "0;0"
    ''' <summary>
    ''' Print-mode parameters use Key:Value; pairs. Only ColWidth (100) and RowHeight (0.5) have
    ''' values here, and every other key is present but empty.
    ''' </summary>
    Private Const csDefParamsPrintMode As String = "ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;"
    Private Const csDefParamsElse As String = "ColWidth:;RowHeight:;"

    ''' <summary>
    ''' Standard form parameters, in the same Key:Value; pair layout as the print-mode defaults.
    ''' </summary>
    Private Const csStdFormParams As String = "AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;"


    ''' <summary>
    ''' Shortest overload: calls the XPS-flag overload with bAsXPS set to False. The X in the
    ''' default name is the placeholder that the time stamp replaces.
    ''' </summary>
    Public Shared Function gsCreateServerPrintFile(oClientInfo As  _
        ClientInfo, sContent As FastString, Optional sName As String = "ServerPrintX.htm", Optional sPath As String = "",
        Optional bAppendTimeStamp As Boolean = True, Optional bASPDF As Boolean = False, Optional dPDFPageHeightCm As Decimal = 0, Optional dPDFPageWidthCm As Decimal = 0) _
        As String
        'create fileserverprintfile and return the path to it
        Return gsCreateServerPrintFile(oClientInfo, sContent, False, sName, sPath, bAppendTimeStamp, bASPDF, dPDFPageHeightCm, dPDFPageWidthCm)
    End Function


    Public Shared Function gsCreateServerPrintFile(oClientInfo As  _
         ClientInfo, sContent As FastString, bAsXPS As Boolean, Optional sName As _
String = "ServerPrintX.htm", Optional sPath As String = "",
         Optional bAppendTimeStamp As Boolean = True, Optional bAsPDF As Boolean = False, Optional dPDFPageHeightCm As Decimal = 0, Optional dPDFPageWidthCm As Decimal = 0) _
         As String
        ' Passes print form 0 when no form is given.
        Return gsCreateServerPrintFile(oClientInfo, sContent, bAsXPS, 0, sName, sPath, bAppendTimeStamp, bAsPDF, dPDFPageHeightCm, dPDFPageWidthCm)
    End Function
    Public Shared Function gsCreateServerPrintFile(oClientInfo As  _
ClientInfo, sContent As FastString, bAsXPS As Boolean, lPrintFormID As Integer, Optional sName As _
String = "ServerPrintX.htm", Optional sPath As String = "",
Optional bAppendTimeStamp As Boolean = True, Optional bAsPDF As Boolean = False, Optional dPDFPageHeightCm As Decimal = 0, Optional dPDFPageWidthCm As Decimal = 0) _
As String
        ' Passes an empty printer path.
        Return gsCreateServerPrintFile(oClientInfo, sContent, bAsXPS, lPrintFormID, sName, sPath, bAppendTimeStamp, bAsPDF, dPDFPageHeightCm, dPDFPageWidthCm, "")
    End Function
    Public Shared Function gsCreateServerPrintFile(oClientInfo As  _
ClientInfo, sContent As FastString, bAsXPS As Boolean, lPrintFormID As Integer, sName As _
String, sPath As String,
bAppendTimeStamp As Boolean, bAsPDF As Boolean, dPDFPageHeightCm As Decimal, dPDFPageWidthCm As Decimal, sPrinterPath As String) _
As String
        ' Passes order type and order ID 0, so no order-specific division, background or ZUGFeRD
        ' data is found further down.
        Return gsCreateServerPrintFile(oClientInfo, sContent, bAsXPS, lPrintFormID, sName, sPath, bAppendTimeStamp, bAsPDF, dPDFPageHeightCm, dPDFPageWidthCm, sPrinterPath, 0, 0)
    End Function
    ''' <summary>
    ''' Returns the full file path in folder mode, only the stored name in web mode, and an empty
    ''' string when creating the folder or the PDF fails.
    ''' </summary>
    Public Shared Function gsCreateServerPrintFile(oClientInfo As  _
ClientInfo, sContent As FastString, bAsXPS As Boolean, lPrintFormID As Integer, sName As _
String, sPath As String, bAppendTimeStamp As Boolean, bAsPDF As Boolean, dPDFPageHeightCm As Decimal, dPDFPageWidthCm As Decimal, sPrinterPath As String, lOrderType As Integer, lOrderID As Integer) _
As String
        'create fileserverprintfile and return the path to it
        Dim hTW As FileWriter
        Dim sStamp As String
        Dim oData As DynamicObject
        Dim bPrintServerWeb As Boolean

        ' An empty name falls back to the default so that the X placeholder is still there for the
        ' time stamp.
        If sName = "" Then sName = "ServerPrintX.htm"
        ' The path "web" is compared case-insensitively. It is not a folder: it switches output to
        ' the document table and tsServerPrintWeb.
        If LCase(sPath) = "web" Then
            bPrintServerWeb = True
        End If


        Dim oFS As New FileSystem

        ' The default folder is per database under CustomUpload/ServerPrint. Errors from
        ' CreateFolder are ignored here, so a folder that cannot be created only shows up later
        ' when the file is written.
        If sPath = "" Then
            sPath = oClientInfo.sAppPath & "/CustomUpload" & "/" & oClientInfo.oClientProperties.sCurrentDatabase &
                    "/ServerPrint"
            Try
                FileSystem.CreateFolder(sPath)
            Catch ex As Exception
            End Try
        Else
            ' A folder the caller gives is created only if it does not exist. If that fails, the
            ' error is logged and the method returns an empty string before anything is written.
            If Not bPrintServerWeb Then
                If Not FileSystem.FolderExists(sPath) Then
                    Try
                        FileSystem.CreateFolder(sPath)
                    Catch ex As Exception
                        oClientInfo.LogSysEvent("file create in gsCreateServerPrintFile:" & vbCrLf & ex.Message)
                        Return ""
                    End Try
                End If
            End If

        End If

        ' The tick count makes names unique per call. For example, with 12345 ticks,
        ' "ServerPrintX.htm" becomes "ServerPrint12345.htm".
        If bAppendTimeStamp Then
            sStamp = gsCStr(DateTime.Now.Ticks)
            sName = Replace(sName, "X", sStamp, True)
        End If

        ' Handlers get the full job data, but only Name is read back afterwards. Changes to Path,
        ' Content or the other properties have no effect.
        oData = New DynamicObject
        oData.Prop("Name") = sName
        oData.Prop("Path") = sPath
        oData.Prop("Form") = lPrintFormID
        oData.Prop("AsPdf") = bAsPDF
        oData.Prop("Content") = sContent
        oData.Prop("OrderID") = lOrderID
        oData.Prop("OrderType") = lOrderType
        gbRaiseBeforeEventObject(oClientInfo, "CreateServerPrintFile", "Create", "", oData)

        sName = oData.sProp("Name", "")
        If bPrintServerWeb Then
            Dim sql As String
            Dim userName As String = oClientInfo.oClientProperties.sCurrentUser
            ' The division number comes from the order and is stored with the web job row.
            Dim divisionNr As Integer = glGetServerPrintTransferDivisionNr(oClientInfo, lOrderType, lOrderID)
            ''''Eventhandler
            Dim oWebData As New DynamicObject
            oWebData.Prop("OrderType") = lOrderType
            oWebData.Prop("OrderID") = lOrderID
            oWebData.Prop("PrintFormID") = lPrintFormID
            oWebData.Prop("UserName") = userName
            ' Handlers may replace the user name that is stored with the web job.
            gbRaiseBeforeEventObject(oClientInfo, "AspPrintTools", "CreateServerPrintFileWeb", "", oWebData)
            userName = oWebData.sProp("UserName", "")
            ''''End Eventhandler

            If bAsPDF Then
                ' In web mode only the name gets the .pdf extension. The content goes to
                ' glString2Document with bAsPDF and the page width and height, so the folder PDF
                ' branch below is not used.
                sName = Replace(sName, ".htm", ".pdf", False)
            End If
            Dim lDocID As Integer = glString2Document(oClientInfo, sContent, True, sName, sName, lPrintFormID, 0, "", "", "", bAsPDF, dPDFPageWidthCm, dPDFPageHeightCm, lOrderType, lOrderID, True)
            ' Marks the new document as a system document.
            glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=1", "DocumentID=" & lDocID)
            ' FileID comes from the record ID generator for tsServerPrintWeb. The row links the
            ' name (passed through gsStr2Sql with 150), the document, the printer path cut to 255
            ' characters, the user and the division.
            Dim lFileID As Integer = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
            sql = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID, PrinterPath, UserName, DivisionNr) VALUES(" & _
              lFileID & ", " & gsStr2Sql(sName, 150) & ", " & lDocID & _
              "," & gs2Sql(Left(sPrinterPath, 255)) & ", " & gs2Sql(userName) & "," & divisionNr & ")"
            glDBExecute(oClientInfo, sql)
            ' In web mode the result is the bare name with no folder, which callers pass on to
            ' gsCreateServerPrintInfoFile.
            gsCreateServerPrintFile = sName
        Else
            ' The function's return value doubles as the target path. The PDF branch may change it
            ' later.
            gsCreateServerPrintFile = sPath & "/" & sName
            If Not bAsPDF Then
                ' The True argument overwrites an existing file with the same name.
                hTW = FileSystem.CreateTextFile(gsCreateServerPrintFile, True)
                hTW.Write(sContent.sString)
                hTW.Close()
                hTW = Nothing
            Else
                Try
                    Dim oPDF As PDFDocument = Nothing
                    ' Builds the PDF from the HTML with the form's settings. Background documents
                    ' are included because bNoBackgroundDoc is False.
                    oPDF = goCreatePDFDocument(oClientInfo, lPrintFormID, sContent.sString, dPDFPageWidthCm, dPDFPageHeightCm, False, lOrderType, lOrderID)

                    '''' EventHandler for PDFDocument 
                    Dim oPdfData As New DynamicObject
                    oPdfData.Prop("PDF") = oPDF
                    oPdfData.Prop("PrintFormID") = lPrintFormID
                    oPdfData.Prop("OrderType") = lOrderType
                    oPdfData.Prop("OrderID") = lOrderID
                    ' Handlers receive the finished PDF object before it is saved and may change
                    ' it in place.
                    gbRaiseBeforeEventObject(oClientInfo, "CreateServerPrintFile", "OnPDFCreated", "", oPdfData)


                    ' The target path is the .htm path with .pdf, or with .xps when bAsXPS is set.
                    ' A name without .htm keeps its own extension.
                    Dim sPath_without_extension As String = Replace(gsCreateServerPrintFile, ".htm", ".pdf", False)
                    If bAsXPS Then
                        sPath_without_extension = Replace(gsCreateServerPrintFile, ".htm", ".xps", False)
                    End If
                    ' Existing files are never overwritten. An "a" is inserted before the
                    ' extension until the name is free, e.g. "job.pdf" exists, then "joba.pdf",
                    ' then "jobaa.pdf". The fallback does the same for other extensions, e.g.
                    ' "job.txt" becomes "joba.txt".
                    While FileSystem.FileExists(sPath_without_extension)
                        Sleep(1)
                        Dim sBefore As String = sPath_without_extension
                        sPath_without_extension = Replace(sPath_without_extension, ".pdf", "a.pdf", True)
                        sPath_without_extension = Replace(sPath_without_extension, ".xps", "a.xps", True)
                        If sPath_without_extension = sBefore Then
                            Dim sExt As String = System.IO.Path.GetExtension(sBefore)
                            sPath_without_extension = Left(sBefore, Len(sBefore) - Len(sExt)) & "a" & sExt
                        End If
                    End While

                    ' The free path becomes the result, then the PDF object is cleared and
                    ' released.
                    oPDF.bSaveToFile(sPath_without_extension)
                    gsCreateServerPrintFile = sPath_without_extension
                    oPDF.bClear()
                    oPDF = Nothing
                Catch ex As Exception
                    ' Any failure while building or saving the PDF is logged and gives an empty
                    ' result instead of an exception.
                    oClientInfo.LogSysEvent("pdf create in gsCreateServerPrintFile:" & vbCrLf & ex.Message)
                    Return ""
                End Try

            End If
        End If


    End Function
    ''' <summary>
    ''' Uses one copy when no count is given.
    ''' </summary>
    Public Shared Function gsCreateServerPrintInfoFile(oClientInfo As  _
ClientInfo, sServerPrintFilePath As String, Optional sPrinterPath As String = "", Optional ByVal sParamsXML As String = "") As String
        Return gsCreateServerPrintInfoFile(oClientInfo, sServerPrintFilePath, 1, sPrinterPath, sParamsXML)
    End Function
    Public Shared Function gsCreateServerPrintInfoFile(oClientInfo As  _
ClientInfo, sServerPrintFilePath As String, lCopyCount As Integer, Optional sPrinterPath As String = "", Optional ByVal sParamsXML As String = "") As String
        ' Passes order type and ID 0 to the full version.
        Return gsCreateServerPrintInfoFile(oClientInfo, sServerPrintFilePath, lCopyCount, sPrinterPath, sParamsXML, 0, 0)
    End Function
    ''' <summary>
    ''' Writes or queues the XML job description that belongs to a print file and returns its path
    ''' or name. Web mode depends on the general property ServerPrintPath, not on a parameter.
    ''' </summary>
    Public Shared Function gsCreateServerPrintInfoFile(oClientInfo As _
ClientInfo, sServerPrintFilePath As String, lCopyCount As Integer, sPrinterPath As String, ByVal sParamsXML As String, lOrderType As Integer, lOrderID As Integer) As String
        'create
        Dim sContent As String = ""
        Dim sPath As String, sFile As String
        Dim sServerPrintInfoFilePath As String


        Dim oFS As New FileSystem
        Dim hTW As FileWriter
        Dim bPrintServerWeb As Boolean
        Dim sPrintServerPath As String = gsGetGeneralProperty(oClientInfo, "ServerPrintPath", Nothing, 0, 0)
        If LCase(sPrintServerPath) = "web" Then
            bPrintServerWeb = True
        End If

        ' The printer path is XML-encoded, but sParamsXML is inserted unchanged and must already
        ' be a valid XML fragment. Example with printer "P1" and 2 copies:
        ' <ServerPrint><PrinterPath>P1</PrinterPath><CopyCount>2</CopyCount><Params>…</Params></ServerPrint>.
        sContent &= "<ServerPrint>"
        sContent &= "<PrinterPath>" & gsXMLEncode(sPrinterPath) & "</PrinterPath>"
        sContent &= "<CopyCount>" & Convert.ToString(lCopyCount) & "</CopyCount>"
        sContent &= "<Params>" & sParamsXML & "</Params>"
        sContent &= "</ServerPrint>"

        sFile = FileSystem.GetFileName(sServerPrintFilePath)
        sPath = FileSystem.GetDirectoryName(sServerPrintFilePath)
        ' The XML name is the print file name cut at its first dot, plus ".xml". If the directory
        ' part has no dot, the first dot in the whole path is in the file name, so cutting the
        ' whole path is enough; web-mode bare names always take this branch. Otherwise the file
        ' name is cut on its own and joined back with a backslash, e.g. "ServerPrint123.htm"
        ' becomes "ServerPrint123.xml". The name must contain a dot.
        If InStr(-1, sPath, ".", True) = 0 Then 'sPath is file
            sServerPrintInfoFilePath = Left(sServerPrintFilePath, InStr(1, sServerPrintFilePath, ".", True) - 1) & ".xml"
        Else
            sServerPrintInfoFilePath = sPath & "\" & Left(sFile, InStr(1, sFile, ".", True) - 1) & ".xml"
        End If

        Dim oData As New DynamicObject
        oData.Prop("OrderType") = lOrderType
        oData.Prop("OrderID") = lOrderID
        oData.Prop("XML") = sContent
        oData.Prop("PrinterPath") = sPrinterPath
        oData.Prop("ServerPrintFilePath") = sServerPrintFilePath
        ' Handlers may rewrite the XML, and only the XML is read back.
        gbRaiseBeforeEventObject(oClientInfo, "AspPrintTools", "CreateServerPrintInfoFile", "", oData)
        sContent = oData.sProp("XML", "")

        If bPrintServerWeb Then
            Dim sql As String
            Dim userName As String = oClientInfo.oClientProperties.sCurrentUser
            Dim divisionNr As Integer = glGetServerPrintTransferDivisionNr(oClientInfo, lOrderType, lOrderID)
            ''''Eventhandler
            oData = New DynamicObject
            oData.Prop("OrderType") = lOrderType
            oData.Prop("OrderID") = lOrderID
            oData.Prop("PrinterPath") = sPrinterPath
            oData.Prop("ServerPrintFilePath") = sServerPrintFilePath
            oData.Prop("UserName") = userName
            gbRaiseBeforeEventObject(oClientInfo, "AspPrintTools", "CreateServerPrintInfoFileWeb", "", oData)
            userName = oData.sProp("UserName", "")
            ''''End Eventhandler
            Dim lDocID As Integer = glString2Document(oClientInfo, sContent, True, sServerPrintInfoFilePath, sServerPrintInfoFilePath, "", "", "", False, 21D, 29.7D)
            glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=1", "DocumentID=" & lDocID)
            Dim lFileID As Integer = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
            sql = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID, PrinterPath, UserName, DivisionNr) VALUES(" & _
              lFileID & ", " & gsStr2Sql(sServerPrintInfoFilePath, 150) & ", " & lDocID & _
              "," & gs2Sql(Left(sPrinterPath, 255)) & "," & gs2Sql(userName) & "," & divisionNr & ")"
            glDBExecute(oClientInfo, sql)
            ' Returns the XML path, not the print file path.
            Return sServerPrintInfoFilePath
        Else
            ' Overwrites any existing XML file of that name.
            hTW = FileSystem.CreateTextFile(sServerPrintInfoFilePath, True)
            hTW.Write(sContent)
            hTW.Close()
            hTW = Nothing
            gsCreateServerPrintInfoFile = sServerPrintInfoFilePath
        End If

    End Function

    ''' <summary>
    ''' Overloads pass an empty HTML content, then page size 0 x 0 (keep the form's size), then
    ''' include background documents.
    ''' </summary>
    Public Shared Function goCreatePDFDocument(oClientInfo As ClientInfo, lPrintFormID As Integer) As PDFDocument
        Return goCreatePDFDocument(oClientInfo, lPrintFormID, "")
    End Function
    Public Shared Function goCreatePDFDocument(oClientInfo As ClientInfo, lPrintFormID As Integer, sHTMLContent As String) As PDFDocument
        Return goCreatePDFDocument(oClientInfo, lPrintFormID, sHTMLContent, 0, 0)
    End Function
    Public Shared Function goCreatePDFDocument(oClientInfo As ClientInfo, lPrintFormID As Integer, sHTMLContent As String, dPDFFixedWidth As Decimal, dPDFFixedHeight As Decimal) As PDFDocument
        Return goCreatePDFDocument(oClientInfo, lPrintFormID, sHTMLContent, dPDFFixedWidth, dPDFFixedHeight, False)
    End Function
    ''' <summary>
    ''' Adds lSmartReportID 0 for callers that print a form, not a smart report.
    ''' </summary>
    Public Shared Function goCreatePDFDocument(oClientInfo As ClientInfo, lPrintFormID As Integer, sHTMLContent As String, dPDFFixedWidth As Decimal, dPDFFixedHeight As Decimal, bNoBackgroundDoc As Boolean, lOrderType As Integer, lOrderID As Integer) As PDFDocument
        Return goCreatePDFDocument(oClientInfo, lPrintFormID, sHTMLContent, dPDFFixedWidth, dPDFFixedHeight, bNoBackgroundDoc, lOrderType, lOrderID, 0)
    End Function
    ''' <summary>
    ''' Steps run in a fixed order: fonts, protection, page settings, smart report size, background
    ''' documents, fixed page size, HTML, ZUGFeRD, after event. Page size and backgrounds are set
    ''' before the HTML is written.
    ''' </summary>
    Public Shared Function goCreatePDFDocument(oClientInfo As ClientInfo, lPrintFormID As Integer, sHTMLContent As String, dPDFFixedWidth As Decimal, dPDFFixedHeight As Decimal, bNoBackgroundDoc As Boolean, lOrderType As Integer, lOrderID As Integer, lSmartReportID As Integer) As PDFDocument
        Dim oPDF As New PDFDocument

        ' Fonts are embedded only when the print form asks for it.
        If gbEmbedFontsInPDF(oClientInfo, lPrintFormID) Then
            oPDF.gbEmbedSystemFonts(oClientInfo)
        End If

        'usually want to protect professional pdf
        If gbCBool(gvntGetGeneralProperty(oClientInfo, "ProtectedPDF", Nothing, 0, 0)) Then
            oPDF.bProtect = True
            oPDF.SetDefaultOwnerPassword(oClientInfo)
        End If

        oPDF.SetPageSettingsStd(oClientInfo, lPrintFormID, bNoBackgroundDoc, lSmartReportID)

        ' A smart report replaces the caller's fixed size with its stored size divided by 10 and
        ' sets all margins to zero. For example, ReportWidth 210 becomes 21, the unit of the
        ' centimetre sizes callers pass. Nothing changes if no report row exists.
        If lSmartReportID > 0 Then
            Dim oRS As FastRecordset = gfrsGetFastRecordsetPQ(oClientInfo, "R.ReportWidth,R.ReportHeight,S.BorderRight,S.BorderLeft,S.BorderTop,S.BorderBottom",
                                                           "tdSmartReports R LEFT JOIN tdSmartReportPageSettings S ON S.ReportID=R.ReportID",
                                                           "R.ReportID=@ReportID",
                                                           New QueryParams("ReportID", lSmartReportID))
            If Not oRS.EOF Then
                dPDFFixedWidth = oRS(0).cValue / 10
                dPDFFixedHeight = oRS(1).cValue / 10
                oPDF.dPageRightMargin = 0
                oPDF.dPageLeftMargin = 0
                oPDF.dPageTopMargin = 0
                oPDF.dPageBottomMargin = 0

            End If
        End If

        Dim oData As New DynamicObject
        oData.Prop("OrderType") = lOrderType
        oData.Prop("OrderID") = lOrderID
        oData.Prop("FormID") = lPrintFormID
        oData.Prop("SmartReportID") = lSmartReportID
        ' Background, first-page background and appended documents are looked up for the order and
        ' form. Handlers may change the three IDs, and 0 means that document is left out.
        If Not bNoBackgroundDoc Then
            Dim lBackgroundDocID As Integer = 0
            Dim lBackgroundDocIDFirstPage As Integer = 0
            Dim lAppendDocID As Integer = 0
            mGetBackgoundDocs(oClientInfo, lOrderType, lOrderID, lPrintFormID, lBackgroundDocID, lBackgroundDocIDFirstPage, lAppendDocID, lSmartReportID)
            oData.Prop("BackgroundDocID") = lBackgroundDocID
            oData.Prop("BackgroundDocIDFirstPage") = lBackgroundDocIDFirstPage
            oData.Prop("AppendDocID") = lAppendDocID
            gbRaiseBeforeEventObject(oClientInfo, "PDFPrint", "SetBackground", "", oData)
            lBackgroundDocID = oData.lProp("BackgroundDocID", 0)
            lBackgroundDocIDFirstPage = oData.lProp("BackgroundDocIDFirstPage", 0)
            lAppendDocID = oData.lProp("AppendDocID", 0)

            If lBackgroundDocID <> 0 Then
                oPDF.bAddDocumentDoc(oClientInfo, lBackgroundDocID)
            End If
            If lBackgroundDocIDFirstPage <> 0 Then
                oPDF.bAddDocumentDocFirstPage(oClientInfo, lBackgroundDocIDFirstPage)
            End If
            If lAppendDocID <> 0 Then
                oPDF.bAddDocumentAppend(oClientInfo, lAppendDocID)
            End If
        End If

        ' The page size is set when either value is nonzero, so one side may be passed as 0.
        If dPDFFixedHeight <> 0 Or dPDFFixedWidth <> 0 Then
            oPDF.bSetPageSize(dPDFFixedWidth, dPDFFixedHeight)
        End If

        ' A failed HTML write is recorded in oErrors, but the PDF is still returned to the caller.
        If sHTMLContent <> "" Then
            Dim bOk As Boolean = oPDF.bWriteHTML(sHTMLContent)
            If Not bOk Then
                oClientInfo.oErrors.bAdd("goCreatePDFDocument: Error in bWriteHTML")
            End If
        End If

        'Zugferd
        If lOrderID > 0 Then
            ' ZUGFeRD data is added only for sales orders with a positive order ID and only when
            ' the general property ZUGFeRD_Embedding is true.
            If lOrderType = wfEnumOrderType.Sales Then
                If gbCBool(gvntGetGeneralProperty(oClientInfo, "ZUGFeRD_Embedding", Nothing, 0, 0)) Then
                    Try
                        Dim sFrom As String = "tdSalesOrders so inner join tdSalesOrderTypes t on so.OrderType=t.OrderType"
                        Dim sWhere As String = "t.AddZugferd<>0 AND OrderID=" & lOrderID
                        ' The order's type must have AddZugferd set. The customer's AddZugferd
                        ' then picks the schema.
                        If gbDBExists(oClientInfo, "1", sFrom, sWhere) Then
                            Dim lCustomerID As Integer = glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID)
                            Dim lZugferdProfile As Integer = glGetDBValue(oClientInfo, "AddZugferd", "tdCustomers", "CustomerID=" & lCustomerID)
                            Dim lSchema As Integer = 0
                            ' -1 means no embedding. 0 takes the general ZUGFeRD_Schema property,
                            ' 1 gives schema 0, and any other value is used as the schema itself,
                            ' e.g. 3 gives schema 3.
                            If lZugferdProfile <> -1 Then
                                If lZugferdProfile = 0 Then
                                    lSchema = glGetGeneralProperty(oClientInfo, "ZUGFeRD_Schema", Nothing, 0, 0)
                                ElseIf lZugferdProfile = 1 Then
                                    lSchema = 0
                                Else
                                    lSchema = lZugferdProfile
                                End If
                                ' The exporter is created and called late-bound by name. Its
                                ' content string and the chosen schema are passed to the PDF.
                                oPDF.AddZUGFeRDContent(CallByName(CreateObject("dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1", "dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1.ZUGFeRDExport"), "gsGetZUGFeRDContent", CallType.Method, oClientInfo, lOrderID, wfEnumOrderType.Sales, lSchema), lSchema)

                            End If
                        End If
                    Catch ex As Exception
                        ' A ZUGFeRD failure is logged and added to oErrors, and the PDF is
                        ' returned without that content.
                        oClientInfo.LogSysEvent("AddZUGFeRDContent:" & ex.ToString)
                        oClientInfo.oErrors.bAdd("goCreatePDFDocument: Error in AddZUGFeRDContent")
                    End Try

                End If
            End If
        End If

        ' Handlers get the PDF under "Doc" and can change it in place. Putting a different object
        ' into "Doc" does not change what is returned.
        oData.Prop("Doc") = oPDF
        gbRaiseAfterEventObject(oClientInfo, "AspPrint", "goCreatePDFDocument", "", oData)

        Return oPDF
    End Function
    ''' <summary>
    ''' Passes order type and ID 0, so no order-specific background or ZUGFeRD content is applied.
    ''' </summary>
    Public Shared Function goCreatePDFDocument(oClientInfo As ClientInfo, lPrintFormID As Integer, sHTMLContent As String, dPDFFixedWidth As Decimal, dPDFFixedHeight As Decimal, bNoBackgroundDoc As Boolean) As PDFDocument
        Return goCreatePDFDocument(oClientInfo, lPrintFormID, sHTMLContent, dPDFFixedWidth, dPDFFixedHeight, bNoBackgroundDoc, 0, 0)
    End Function

    ''' <summary>
    ''' Writes content to a plain file and returns its full path. The default folder is the database
    ''' folder under CustomUpload and is not created here.
    ''' </summary>
    Public Shared Function gsCreateFile(oClientInfo As _
ClientInfo, sContent As FastString, Optional sName As _
String = "Temp.htm", Optional sPath As String = "",
Optional bAppendTimeStamp As Boolean = True) As String
        'create file and return the name of file
        Dim sAPPath As String
        Dim oFS As New FileSystem

        If sPath = "" Then
            sAPPath = oClientInfo.sAppPath & "/CustomUpload" & "/" & oClientInfo.oClientProperties.sCurrentDatabase
        Else
            sAPPath = sPath
        End If
        If bAppendTimeStamp Then
            ' The tick count is appended after the whole name, extension included, e.g. "Temp.htm"
            ' with 12345 ticks becomes "Temp.htm12345".
            sName = sName & CStr(DateTime.Now.Ticks)
        End If

        gsCreateFile = sAPPath & "/" & sName

        Dim hTW As FileWriter

        ' Overwrites an existing file of the same name.
        hTW = FileSystem.CreateTextFile(gsCreateFile, True)
        hTW.Write(sContent.sString)
        hTW.Close()
        hTW = Nothing

    End Function
End Class
