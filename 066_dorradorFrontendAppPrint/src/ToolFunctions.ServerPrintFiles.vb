' Shared helpers for server-side printing: thin wrappers that hand print-form and section import,
' export and XML work to Section and Form, plus the flow that passes queued print files to a
' transfer client. gbGetNewPrintFile takes one unsubmitted row from tsServerPrintWeb, writes a
' per-user, per-division lock pair into tdGeneralProperties and returns the document bytes.
' gSetFileSubmitted must follow to mark or delete that row, release the lock and remove the
' document. gsCreateServerPrint renders an order to HTML, writes the print file and an optional
' info file, creates order documents and raises before and after events. The PPS overloads build a
' PDF file name and hand it to gsCreateServerPrintOrderDocuments.
Imports dorrador.BusinessTasks.PrintServices.Report
Imports dorrador.Sys.Document.DocDocumentsT
Imports dorrador.BusinessTasks.PrintServices
Imports dorrador.BusinessTasks.SalesOrders
Imports dorrador.BusinessTasks.PurchaseOrders
Imports dorrador.Sys.Construction
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.SmartTagsTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Print
Imports dorrador.Sys.File
Imports dorrador.Sys.Document
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Reporting
Imports dorrador.Sys.Main.SysConst

Partial Public Class ToolFunctions
    Public Shared Function gbSectionSave(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, ByVal sMemberID As String, ByVal oXML As XmlDocument) As Boolean
        Return Section.gbSectionSave(oClientInfo, sFormID, sMemberID, oXML)
    End Function

    Public Shared Function gbSectionImport(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal oXML As XmlDocument) As Boolean
        Return Section.gbSectionImport(oClientInfo, sMemberID, oXML)
    End Function

    Public Shared Function gsSectionExport(ByVal oClientInfo As ClientInfo, ByVal lMemberID As Integer) As String
        Return Section.gsSectionExport(oClientInfo, lMemberID)
    End Function

    Public Shared Function gsFormExport(ByVal oClientInfo As ClientInfo, ByVal lFormID As Integer) As String
        Return Form.gsFormExport(oClientInfo, lFormID)
    End Function

    Public Shared Function gsGetSectionXML(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, ByVal sMemberID As String) As String
        Return Section.gsGetSectionXML(oClientInfo, sFormID, sMemberID)
    End Function

    ''' <summary>
    ''' The two Friend span helpers differ only in result type: this one returns the span sum as a
    ''' string, the next as a Decimal.
    ''' </summary>
    Friend Shared Function mnGetSpanSum(ByVal sSpanString As String) As String
        Return Section.gsGetSpanSumString(sSpanString)
    End Function

    Friend Shared Function mdGetSpanSumValue(ByVal sSpanString As String) As Decimal
        Return Section.gdGetSpanSumValue(sSpanString)
    End Function

    ''' <summary>
    ''' The optional defaults (form ID 0, no override, empty description) are passed through
    ''' unchanged, so Form.gbFormImport decides what they mean.
    ''' </summary>
    Public Shared Function gbFormImport(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument, Optional ByVal lFormID As Integer = 0, Optional ByVal bOverride As Boolean = False, Optional ByVal sNewFormDesc As String = "") As Boolean
        Return Form.gbFormImport(oClientInfo, oXML, lFormID, bOverride, sNewFormDesc)
    End Function

    ''' <summary>
    ''' The short overloads pass empty printer, user and division strings, and the main overload
    ''' adds no filter for an empty string.
    ''' </summary>
    Public Shared Function gbGetNewPrintFile(ByVal oClientInfo As ClientInfo, ByRef sFileName As String, ByRef abyFileContent As Byte(), ByRef lFileID As Integer) As Boolean
        Return gbGetNewPrintFile(oClientInfo, sFileName, abyFileContent, lFileID, "")
    End Function

    Public Shared Function gbGetNewPrintFile(ByVal oClientInfo As ClientInfo, ByRef sFileName As String, ByRef abyFileContent As Byte(), ByRef lFileID As Integer, ByVal sPrinters As String) As Boolean
        Return gbGetNewPrintFile(oClientInfo, sFileName, abyFileContent, lFileID, sPrinters, "", "")
    End Function

    Public Shared Function gbGetNewPrintFile(ByVal oClientInfo As ClientInfo, ByRef sFileName As String, ByRef abyFileContent As Byte(), ByRef lFileID As Integer, ByVal sPrinters As String, ByVal sUserNames As String, ByVal sDivisions As String) As Boolean
        ' Stays False on every early exit; only a fetched, locked and read row sets it to True.
        Dim bReturn As Boolean = False
        Dim sDel As String = ""
        Dim oRs As Recordset
        Dim lDocumentID As Integer
        Dim sWhere As String
        ' Submitted is 0 for waiting files, 1 once gSetFileSubmitted confirms a transfer and 2 for
        ' files rejected as too large further down, so only waiting rows match.
        sWhere = "Submitted=0"
        Dim sSql As String
        ' A ServPrintTrans<user> row for this division means an earlier transfer was handed out
        ' but not yet confirmed through gSetFileSubmitted, so no second file is issued while it is
        ' fresh.
        If gbDBExists(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName=" & gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr) Then
            Try
                ' The start row holds DateTime ticks written as text below; a missing or
                ' non-numeric value makes CLng throw, the catch returns False and the lock stays
                ' in place.
                Dim sTicks As String = gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName=" & gsStr2Sql("ServPrintTransStart" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
                Dim oCheckTicks As New DateTime(CLng(sTicks))
                Dim lMinutes As Integer = glCInt(gsGetSetting(oClientInfo, "ServerPrintTransWaitMin", ""))
                ' A missing, zero or negative ServerPrintTransWaitMin setting falls back to a
                ' 15-minute timeout.
                If lMinutes < 1 Then lMinutes = 15
                ' Example: a lock started at 10:00 with a 15-minute wait is removed from 10:15
                ' onward and the fetch goes on; at 10:14 the method returns False.
                If oCheckTicks.AddMinutes(lMinutes) <= DateTime.Now Then
                    glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName=" & gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
                    glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName=" & gsStr2Sql("ServPrintTransStart" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End If
        ' Filter strings are lists split on "$;$"; entries starting with "NOT-" lose those four
        ' characters and go into an exclusion list. "P1$;$NOT-P2" adds PrinterPath IN (P1) and
        ' PrinterPath NOT IN (P2), each value passed through gs2Sql.
        If sPrinters <> "" Then
            Dim aPrinters() As String = {}
            Dim sPrinterList As String = ""
            Dim sPrinterListNot As String = ""
            aPrinters = Split(sPrinters, "$;$")
            For lRec As Integer = 0 To UBound(aPrinters)
                If Left(aPrinters(lRec), 4) = "NOT-" Then
                    If sPrinterListNot <> "" Then
                        sPrinterListNot = sPrinterListNot & ","
                    End If
                    sPrinterListNot = sPrinterListNot & Mid(aPrinters(lRec), 5).gs2Sql
                Else
                    If sPrinterList <> "" Then sPrinterList = sPrinterList & ","
                    sPrinterList = sPrinterList & aPrinters(lRec).gs2Sql
                End If
            Next

            If sPrinterList <> "" Then sWhere = sWhere.gsClauseAnd("PrinterPath IN (" & sPrinterList & ")")
            If sPrinterListNot <> "" Then sWhere = sWhere.gsClauseAnd("PrinterPath NOT IN (" & sPrinterListNot & ")")
        End If
        ' User names follow the same "$;$" and "NOT-" scheme, giving UserName IN and NOT IN
        ' clauses.
        If sUserNames <> "" Then
            Dim aNames() As String = {}
            Dim sNameList As String = ""
            Dim sNameListNot As String = ""
            aNames = Split(sUserNames, "$;$")
            For lRec As Integer = 0 To UBound(aNames)
                If Left(aNames(lRec), 4) = "NOT-" Then
                    If sNameListNot <> "" Then
                        sNameListNot = sNameListNot & ","
                    End If
                    sNameListNot = sNameListNot & Mid(aNames(lRec), 5).gs2Sql
                Else
                    If sNameList <> "" Then sNameList = sNameList & ","
                    sNameList = sNameList & aNames(lRec).gs2Sql
                End If
            Next
            If sNameList <> "" Then sWhere = sWhere.gsClauseAnd("UserName IN (" & sNameList & ")")
            If sNameListNot <> "" Then sWhere = sWhere.gsClauseAnd("UserName NOT IN (" & sNameListNot & ")")
        End If
        ' Division numbers use the same scheme; they also pass through gs2Sql, so they are added
        ' as SQL literals like the other lists.
        If sDivisions <> "" Then
            Dim aDivisions() As String = {}
            Dim sDivList As String = ""
            Dim sDivListNot As String = ""
            aDivisions = Split(sDivisions, "$;$")
            For lRec As Integer = 0 To UBound(aDivisions)
                If Left(aDivisions(lRec), 4) = "NOT-" Then
                    If sDivListNot <> "" Then
                        sDivListNot = sDivListNot & ","
                    End If
                    sDivListNot = sDivListNot & Mid(aDivisions(lRec), 5).gs2Sql
                Else
                    If sDivList <> "" Then sDivList = sDivList & ","
                    sDivList = sDivList & aDivisions(lRec).gs2Sql
                End If
            Next
            If sDivList <> "" Then sWhere = sWhere.gsClauseAnd("DivisionNr IN (" & sDivList & ")")
            If sDivListNot <> "" Then sWhere = sWhere.gsClauseAnd("DivisionNr NOT IN (" & sDivListNot & ")")
        End If

        ' Reads a single row from the web documents database; when nothing matches, the method
        ' skips to the close and returns False.
        oRs = grsGetDBRecordset(oClientInfo, "TOP 1 *", "tsServerPrintWeb", sWhere, "", "FileID", wfWebDocuments)
        If Not oRs.EOF Then
            sFileName = gsCStr(oRs.Fields("FileName").sValue)
            lFileID = glCInt(oRs.Fields("FileID").lValue)
            lDocumentID = glCInt(oRs.Fields("DocumentID").lValue)
            ' A missing or zero ServerPrintTransMaxSize turns the size check off.
            Dim lMaxFileSize As Integer = glCInt(gvntGetSetting(oClientInfo, "ServerPrintTransMaxSize"))
            If lMaxFileSize > 0 Then
                Dim lSize As Integer = glGetDocumentSize(oClientInfo, lDocumentID)
                ' An oversized document is set to Submitted=2, so the Submitted=0 filter skips it
                ' from then on, and no lock is written for it.
                If lSize > lMaxFileSize Then
                    Call glDBUpdate(oClientInfo, "tsServerPrintWeb", "Submitted=2", "FileID=" & lFileID)
                    Return False
                End If
            End If
            Try
                ' Writes the lock pair that the check above reads: ServPrintTrans<user> holds the
                ' FileID and ServPrintTransStart<user> holds the current ticks, both with fiscal
                ' year 0 and the current division.
                sDel = "INSERT INTO tdGeneralProperties(PropertyName,FiscalYear,DivisionNr,PropertyValue)" &
                       "VALUES (" & gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & ",0," &
                       oClientInfo.oClientProperties.lDivisionNr & "," & lFileID & ")"
                glDBExecute(oClientInfo, sDel)
                Dim sNowTicks As String = DateTime.Now.Ticks.ToString
                sDel = "INSERT INTO tdGeneralProperties(PropertyName,FiscalYear,DivisionNr,PropertyValue)" &
                       "VALUES (" & gsStr2Sql("ServPrintTransStart" & oClientInfo.oClientProperties.sCurrentUser) & ",0," &
                       oClientInfo.oClientProperties.lDivisionNr & "," & sNowTicks & ")"
                glDBExecute(oClientInfo, sDel)
            Catch ex As Exception
                ' If either insert fails, the failing statement is logged and nothing is returned,
                ' so no file leaves without a lock.
                oClientInfo.LogSysEvent("ServerPrintTransfer-Error writing tdGeneralProperties:" & sDel)
                Return False
            End Try
            ' Grants allowed permission on the document before its binary data is read for the
            ' caller.
            Call gbAddDocPermission(oClientInfo, lDocumentID, Permissions.wfEnumPermissions.wfPermissionAllowed)
            abyFileContent = galGetDocumentBinaryData(oClientInfo, lDocumentID)
            ' Success is fixed here, so the throttling and logging below can delay the return but
            ' never turn it into a failure.
            bReturn = True

            ' Throttling: counts transfer-log entries from the last two minutes across the running
            ' database. Above ServerPrintTransferLimit1 (default 40) it also counts distinct
            ' databases; above ServerPrintTransferLimit (default 100) hits, or with more than two
            ' databases, it sleeps 250 ms per hit.
            Dim oParam As New QueryParams
            oParam.AddParamDateTime("TransferDate", DateTime.Now.AddMinutes(-2))
            sWhere = "TransferDate>@TransferDate"
            Dim lCheckHits As Integer = glGetDBCountPQ(oClientInfo, "tsServerPrintTransferLog WITH (NOLOCK)", sWhere, oParam, , wfRunningDatabase)
            Dim lCheckLimit As Integer = glCInt(gsGetSetting(oClientInfo, "ServerPrintTransferLimit1", ""))
            If lCheckLimit = 0 Then lCheckLimit = 40
            If lCheckHits > lCheckLimit Then
                Dim lCheckDBs As Integer = glGetDBCountPQ(oClientInfo, "tsServerPrintTransferLog WITH (NOLOCK)", sWhere, oParam, "DISTINCT DatabaseName", wfRunningDatabase)
                Dim lLimit As Integer = glCInt(gsGetSetting(oClientInfo, "ServerPrintTransferLimit", ""))
                If lLimit = 0 Then lLimit = 100
                If lCheckHits > lLimit Or lCheckDBs > 2 Then
                    ' Example: 50 hits from 3 databases exceed 40 and the database limit, so the
                    ' thread sleeps 50 × 250 = 12,500 ms.
                    Threading.Thread.Sleep(250 * lCheckHits)
                End If
            End If
            ' The log entry for this transfer is written after the throttle, so it counts toward
            ' the next caller's window.
            Dim lLogID As Integer = glGetNextRecordID(oClientInfo, "tsServerPrintTransferLog", wfRunningDatabase)
            sSql = "INSERT INTO tsServerPrintTransferLog(LogID,TransferDate,DatabaseName,FileName) " &
                   "VALUES(@LogID,@TransferDate,@DatabaseName,@FileName)"
            oParam = New QueryParams
            oParam.AddParamInt("LogID", lLogID)
            oParam.AddParamDateTime("TransferDate", Date.Now)
            oParam.AddParamString("DatabaseName", oClientInfo.oClientProperties.sCurrentDatabase)
            oParam.AddParamString("FileName", sFileName)
            glDBExecutePQ(oClientInfo, sSql, oParam, wfRunningDatabase)
        End If
        Call oRs.Close()
        Return bReturn
    End Function

    ''' <summary>
    ''' Finishes a transfer from gbGetNewPrintFile: reads the row's document data first, because the
    ''' row may be deleted before the document is removed.
    ''' </summary>
    Public Shared Sub gSetFileSubmitted(ByVal oClientInfo As ClientInfo, ByVal lFileID As Integer)
        Dim sWhere As String
        sWhere = "FileID=" & lFileID
        Dim lDocumentID As Integer = glGetDBValue(oClientInfo, "DocumentID", "tsServerPrintWeb", sWhere, 0, wfWebDocuments)
        Dim bDoNotDelDoc As Boolean
        If lDocumentID > 0 Then
            Try
                ' A failed DoNotDelete read is swallowed and leaves the flag False, so the
                ' document is then deleted.
                bDoNotDelDoc = gbGetDBValue(oClientInfo, "DoNotDelete", "tsServerPrintWeb", sWhere, False, wfWebDocuments)
            Catch ex As Exception
            End Try
        End If
        ' With DeleteServerPrintWeb set to "-1" the queue row is removed; otherwise it is kept and
        ' marked Submitted=1.
        If gsGetSetting(oClientInfo, "DeleteServerPrintWeb") = "-1" Then
            Call glDBDelete(oClientInfo, "tsServerPrintWeb", sWhere)
        Else
            Call glDBUpdate(oClientInfo, "tsServerPrintWeb", "Submitted=1", sWhere)
        End If
        Dim sDel As String
        ' Releases the lock pair under the same user and division keys that gbGetNewPrintFile
        ' wrote, allowing the next fetch at once.
        sDel = "PropertyName=" & gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
        Call glDBDelete(oClientInfo, "tdGeneralProperties", sDel)
        sDel = "PropertyName=" & gsStr2Sql("ServPrintTransStart" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
        Call glDBDelete(oClientInfo, "tdGeneralProperties", sDel)
        If lDocumentID > 0 AndAlso Not bDoNotDelDoc Then
            Call gbDeleteDocument(oClientInfo, lDocumentID)
        End If
    End Sub

    ''' <summary>
    ''' Any exception from the PDF library falls back to version 5, below the 7 that
    ''' gsCreateServerPrint needs for its X15 output.
    ''' </summary>
    Public Shared Function glGetPDFVersion() As Integer
        Try
            Return dorrador.Sys.Print.PdfDocument.PDFDocument.lGetPDFVersion()
        Catch ex As Exception
            Return 5
        End Try
    End Function

    ''' <summary>
    ''' -2 means the format is read from the ServerPrintPDF general property, the empty path
    ''' triggers the configured path and the before event, and True adds the info file.
    ''' </summary>
    Public Shared Function gsCreateServerPrint(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal sOrderType As String) As String
        Return gsCreateServerPrint(oClientInfo, lOrderID, lFormID, sOrderType, -2, "", True)
    End Function

    Public Shared Function gsCreateServerPrint(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal sOrderType As String, ByVal lServerPrintFormat As Integer, ByVal sServerPrintPath As String, ByVal bCreateInfoFile As Boolean) As String
        Dim bPDF As Boolean
        Dim bPDFX15 As Boolean
        Dim sFiles As String = ""

        ' Format 0 means HTML (session Mode Pdf = 0), -1 means PDF, and 2 means PDF with the X15
        ' option when the library version is 7 or higher; any other value leaves bPDF False and
        ' the session cache unchanged.
        If lServerPrintFormat = -2 Then
            lServerPrintFormat = glGetGeneralProperty(oClientInfo, "ServerPrintPDF")
        End If
        If lServerPrintFormat = 0 Then
            bPDF = False
            Call oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", 0)
        ElseIf lServerPrintFormat = -1 Then
            bPDF = True
            Call oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
        ElseIf lServerPrintFormat = 2 Then
            If glGetPDFVersion() < 7 Then bPDFX15 = False Else bPDFX15 = True
            bPDF = True
            Call oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
        End If
        Dim oFastString As FastString
        oFastString = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False)
        ' When rendering yields no HTML, an empty string is returned and no file, document or
        ' event is produced.
        If oFastString Is Nothing Then Return ""
        Dim sMultiPage As String = ""
        If lFormID <> 0 Then
            sMultiPage = gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & lFormID)
        End If
        ' PageDisplayParams ">1" means printing from the second page; without the main-table
        ' marker a translated message is returned instead of file names, so callers get text that
        ' is not a path.
        If InStr(1, oFastString.sString, "<!--  ######## Open Main Table ####### -->", vbTextCompare) = 0 And sMultiPage = ">1" Then
            Return gsTranslate(oClientInfo, "Einseitiger Beleg bei Druck ab 2ter Seite")
        End If
        Dim sTemp As String
        ' lPos points at the "s" of "style='", so Left keeps up to the "A" of "PAGE" and Mid
        ' resumes after the "G". The first page-break property becomes "PAE-BREAK-...", which no
        ' longer applies, so that break is dropped.
        If InStr(1, oFastString.sString, "<!--  ######## Open Main Table ####### -->", vbTextCompare) > 0 And sMultiPage = ">1" Then
            sTemp = oFastString.sString
            oFastString.bClear()
            Dim lPos As Integer = InStr(1, sTemp, "style='PAGE-BREAK-BEFORE", vbTextCompare)
            If lPos <= 0 Then
                lPos = InStr(1, sTemp, "style='PAGE-BREAK-AFTER", vbTextCompare)
            End If
            Call oFastString.bAppend(Left(sTemp, lPos + 8))
            Call oFastString.bAppend(Mid(sTemp, lPos + 10))
        End If

        Dim oEventArg As DynamicObject
        ' Only when no path is passed does the method load ServerPrintPath and raise the before
        ' event, where a handler may cancel (empty result) or replace the path.
        If sServerPrintPath = "" Then
            sServerPrintPath = gsCStr(gvntGetGeneralProperty(oClientInfo, "ServerPrintPath"))
            oEventArg = New DynamicObject
            oEventArg.Prop("OrderHTML") = oFastString
            oEventArg.Prop("OrderType") = sOrderType
            oEventArg.Prop("OrderID") = lOrderID
            oEventArg.Prop("FormID") = lFormID
            oEventArg.Prop("ServerPrintPath") = sServerPrintPath
            Call gbRaiseBeforeEventObject(oClientInfo, "BatchPrintProcess", "ServerPrint", "", oEventArg)
            If oEventArg.bProp("CancelPrint", False) Then
                Return ""
            End If
            sServerPrintPath = oEventArg.sProp("ServerPrintPath")
        End If

        Dim sPrinterPath As String
        Dim lOrderType As wfEnumOrderType
        ' A form without its own printer falls back to the printer for form 0.
        sPrinterPath = PrintFormPrinter.msGetPrinterPath(oClientInfo, lFormID, "")
        If sPrinterPath = "" Then sPrinterPath = PrintFormPrinter.msGetPrinterPath(oClientInfo, 0, "")
        ' Order type strings other than these four leave lOrderType at the enum's default value.
        Select Case sOrderType
            Case "Sales", "SalesOrders"
                lOrderType = wfEnumOrderType.Sales
            Case "Purchase", "PurchaseOrders"
                lOrderType = wfEnumOrderType.Purchase
        End Select
        sFiles = gsCreateServerPrintFile(oClientInfo, oFastString, bPDFX15, lFormID, "", sServerPrintPath, True, bPDF, 0, 0, sPrinterPath, lOrderType, lOrderID)
        ' The main file name is kept apart because sFiles gets the info file added after a ";".
        Dim sMainFile As String = sFiles
        If bCreateInfoFile Then
            sFiles = sFiles & ";" & gsCreateServerPrintInfoFile(oClientInfo, sFiles, 1, sPrinterPath, "", lOrderType, lOrderID)
        End If
        ' Order documents are always built from the main file, while the archive document depends
        ' on MakeOrderDocuments being on and NoServerPrint_MakeOrderDocuments being off.
        gsCreateServerPrintOrderDocuments(oClientInfo, sMainFile, sPrinterPath, bPDF, lOrderType, lOrderID)
        If GeneralProperties.gbGetGeneralProperty(oClientInfo, "MakeOrderDocuments") And Not GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoServerPrint_MakeOrderDocuments") Then
            Call gbCreateOrderArchiveDocument(oClientInfo, sOrderType, lOrderID, oFastString, lFormID)
        End If
        Call gbCreatePrintFileDirFile(oClientInfo, sOrderType, lOrderID, oFastString, lFormID)

        ' The after event receives both the main file name and the full ";"-separated list that is
        ' returned.
        oEventArg = New DynamicObject
        oEventArg.Prop("MainFileName") = sMainFile
        oEventArg.Prop("FileNames") = sFiles
        oEventArg.Prop("OrderType") = sOrderType
        oEventArg.Prop("OrderID") = lOrderID
        oEventArg.Prop("FormID") = lFormID
        oEventArg.Prop("ServerPrintPath") = sServerPrintPath
        oEventArg.Prop("PrinterPath") = sPrinterPath
        Call gbRaiseAfterEventObject(oClientInfo, "AspPrintToolFunctions", "CreateServerPrint", "", oEventArg)

        Return sFiles
    End Function

    Public Shared Function gsCreateServerPrintPPSOrderDocuments(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, Optional ByVal sServerPrintPath As String = "", Optional ByVal sFilterDocumentID As String = "") As String
        Return gsCreateServerPrintPPSOrderDocuments(oClientInfo, lPPSOrderID, sServerPrintPath, sFilterDocumentID, "")
    End Function

    ''' <summary>
    ''' With no path passed, the configured ServerPrintPath goes through the ServerPrintPathDocument
    ''' before event, which can cancel or change it; an empty printer path uses the printer for form
    ''' 0.
    ''' </summary>
    Public Shared Function gsCreateServerPrintPPSOrderDocuments(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal sServerPrintPath As String, ByVal sFilterDocumentID As String, ByVal sPrinterPath As String) As String
        Dim sPPSOrderNumber As String
        Dim sFileName As String
        Dim oEventArg As DynamicObject
        If sServerPrintPath = "" Then
            sServerPrintPath = gsCStr(gvntGetGeneralProperty(oClientInfo, "ServerPrintPath"))
            oEventArg = New DynamicObject()
            oEventArg.Prop("PPSOrderID") = lPPSOrderID
            oEventArg.Prop("ServerPrintPath") = sServerPrintPath
            Call gbRaiseBeforeEventObject(oClientInfo, "BatchPrintProcess", "ServerPrintPathDocument", "", oEventArg)
            If oEventArg.bProp("CancelPrint", False) Then
                Return ""
            End If
            sServerPrintPath = oEventArg.sProp("ServerPrintPath")
        End If
        If sPrinterPath = "" Then
            sPrinterPath = PrintFormPrinter.msGetPrinterPath(oClientInfo, 0, "")
        End If

        sPPSOrderNumber = gsGetDBValue(oClientInfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=" & lPPSOrderID)
        ' Example: path C:\Out, ticks 638000 and order number A42 give
        ' C:\Out\ServerPrint638000_A42.pdf; the ticks keep repeated prints of one order apart.
        sFileName = sServerPrintPath & "\" & "ServerPrint" & gsCStr(DateTime.Now.Ticks) & "_" & sPPSOrderNumber & ".pdf"
        ' Always requests PDF output and passes the order type value 5 with the PPS order ID and
        ' document filter.
        Return gsCreateServerPrintOrderDocuments(oClientInfo, sFileName, sPrinterPath, True, 5, lPPSOrderID, sFilterDocumentID)
    End Function

    ''' <summary>
    ''' Passes an empty document filter to the full overload.
    ''' </summary>
    Public Shared Function gsCreateServerPrintOrderDocuments(ByVal oClientInfo As ClientInfo, ByVal sMainFile As String, ByVal sPrinterPath As String, ByVal bAsPDF As Boolean, ByVal lOrderType As Integer, ByVal lOrderID As Integer) As String
        Return gsCreateServerPrintOrderDocuments(oClientInfo, sMainFile, sPrinterPath, bAsPDF, lOrderType, lOrderID, "")
    End Function
End Class
