' Produces PDFs for sales and purchase orders, sends them to server print and records that orders
' were printed after an e-mail. goGetOrderPDF picks the form or smart report, either as given or
' from the order's print settings, then builds HTML and turns it into a PDF. gbCreateServerPrint
' walks every server-print entry in the same way. mGetBackgoundDocs and gbEmbedFontsInPDF resolve
' per-form PDF options from the database, and gsGetLanguage fixes the print language. Form entries
' are strings: "SR" plus a number names a smart report, and a plain number names a print form.
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Print.PdfDocument
Imports dorrador.FrontendSystem.AspReports
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.BusinessTasks.PrintServices.ToolFunctions

Partial Public Class ToolFunctions

#Region "wfEnumOrderType"
	''' <summary>
	''' These values are also used as plain integers (1 to 5), so they must not change.
	''' </summary>
	Public Enum wfEnumOrderType
		Sales = 1
		Purchase = 2
		Report = 3
		Reminder = 4
		PPSOrder = 5
		Document = 6
	End Enum
#End Region

#Region "private functions"

	''' <summary>
	''' Moves the style body of sText2 into the style attribute of sText1, so one attribute holds
	''' both. It reads the delimiter just after "style=" in sText2 and scans for its closing twin.
	''' Example: sText2 = ` style="width:5px" x`, so lPos2 = 2 and the delimiter is a double quote
	''' at 8. The closing quote is at 18, so the body is Mid(sText2, 9, 9) = "width:5px". With
	''' sText1 = `&lt;td style="color:red"&gt;`, the result is `&lt;td
	''' style="width:5px;color:red"&gt;` followed by sText2 with its style attribute replaced by a
	''' space.
	''' </summary>
	Friend Shared Function msAddStyleText(ByVal sText1 As String, ByVal sText2 As String) As String

		Dim lPos1 As Integer
		Dim lPos2 As Integer
		Dim sDel As String
		Dim lLen2 As Integer
		Dim i As Integer
		Dim bFound As Boolean

		lPos1 = InStr(-1, sText1, "style=", False)
		lPos2 = InStr(-1, sText2, "style=", False)
		' If either text has no style attribute, the texts are simply joined.
		If lPos1 <= 0 Or lPos2 <= 0 Then
			msAddStyleText = sText1 & sText2
			Exit Function
		End If

		lLen2 = Len(sText2)
		sDel = Mid(sText2, lPos2 + 6, 1)
		i = lPos2 + 7
		Do
			If Mid(sText2, i, 1) = sDel Then
				bFound = True
				Exit Do
			End If
			i = i + 1
			If i > lLen2 Then Exit Do
		Loop

		' With no closing delimiter, the style body cannot be cut out, so the texts are joined
		' unchanged.
		If Not bFound Then
			msAddStyleText = sText1 & sText2
			Exit Function
		End If

		Dim sNewStyle As String = Mid(sText2, lPos2 + 7, i - lPos2 - 7)

		sText2 = Replace(sText2, "style=" & sDel & sNewStyle & sDel, " ", False)

		msAddStyleText = Left(sText1, lPos1 + 6) & sNewStyle & ";" & _
			Mid(sText1, lPos1 + 7) & sText2

	End Function

	''' <summary>
	''' A form setting of 0 (also used when lFormID is 0) defers to the general EmbedFontsInPDF
	''' property. A setting of 1 forces embedding, and any other value turns it off.
	''' </summary>
	Public Shared Function gbEmbedFontsInPDF(ByVal oClientInfo As ClientInfo, ByVal lFormID As Integer) As Boolean

		Dim bEmbedFontsDefault As Boolean = gbCBool(gvntGetGeneralProperty(oClientInfo, "EmbedFontsInPDF"))
		Dim bEmbedFonts As Boolean
		Dim lFormSetting As Integer

		If lFormID <> 0 Then lFormSetting = glGetDBValue(oClientInfo, "EmbedFontsInPDF", "tdPrintForms", "FormID=" & lFormID)

		Select Case lFormSetting
			Case 0
				bEmbedFonts = bEmbedFontsDefault
			Case 1
				bEmbedFonts = True
			Case Else
				bEmbedFonts = False
		End Select

		Return bEmbedFonts

	End Function

	''' <summary>
	''' Fills the three ByRef document IDs in three stages. It first tries a language row for the
	''' order's division, then the same language with division 0, then the form's or smart report's
	''' own columns. If nothing matches, the caller's values stay as passed in. A smart report ID,
	''' when non-zero, takes precedence over the print form ID.
	''' </summary>
	Private Shared Sub mGetBackgoundDocs(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal lOrderID As Integer, ByVal lPrintFormID As Integer, ByRef lBackGroundDocID As Integer, ByRef lBackGroundDocIDFirstPage As Integer, ByRef lAppenDocID As Integer, ByVal lSmartReportID As Integer)

		Dim sLanguageID As String = ""
		Dim lDivisionNr As Integer = oClientInfo.oClientProperties.lDivisionNr

		' Language and division come from the order itself. Reports use the session language.
		' Other order types keep an empty language and so go straight to the form-level columns.
		If lOrderType = wfEnumOrderType.Sales Then
			sLanguageID = gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" & lOrderID)
			lDivisionNr = glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" & lOrderID, 0)
		ElseIf lOrderType = wfEnumOrderType.Purchase Then
			sLanguageID = gsGetDBValue(oClientInfo, "Language", "tdPurchaseOrders", "OrderID=" & lOrderID)
			lDivisionNr = glGetDBValue(oClientInfo, "DivisionNr", "tdPurchaseOrders", "OrderID=" & lOrderID, 0)
		ElseIf lOrderType = wfEnumOrderType.Reminder Then
			sLanguageID = gsGetDBValue(oClientInfo, "Language", "tdReminderResults", "ReminderID=" & lOrderID)
			lDivisionNr = glGetDBValue(oClientInfo, "b.DivisionNr", "tdReminderResults r INNER JOIN tdReminderBatches b ON r.BatchID=b.BatchID", "r.ReminderID=" & lOrderID, 0)
		ElseIf lOrderType = wfEnumOrderType.Report Then
			sLanguageID = oClientInfo.oClientProperties.sCurrentLanguage
		End If

		Dim sFilter As String
		Dim sTableName As String
		Dim rs As Recordset
		Dim bFound As Boolean

		If Not sLanguageID = "" Then

			Dim sAddFilter As String
			If lSmartReportID <> 0 Then
				sTableName = "tdSmartReportDocuments"
				sAddFilter = "SmartReportID=" & lSmartReportID
			Else
				sTableName = "tdPrintFormDocuments"
				sAddFilter = "FormID=" & lPrintFormID
			End If

			sFilter = sAddFilter & " AND DivisionNr=" & lDivisionNr & " AND LanguageID=" & sLanguageID.gs2Sql
			rs = grsGetDBRecordset(oClientInfo, "PDFBackGroundDoc, PDFAppendDoc, PDFBackGroundDocFirstPage", sTableName, sFilter)
			' Division 0 serves as the all-divisions fallback row for the language.
			If rs.eof Then
				sFilter = sAddFilter & " AND DivisionNr=0 AND LanguageID=" & sLanguageID.gs2Sql
				rs = grsGetDBRecordset(oClientInfo, "PDFBackGroundDoc, PDFBackGroundDocFirstPage, PDFAppendDoc", sTableName, sFilter)
			End If

			If Not rs.eof Then
				lBackGroundDocID = rs("PDFBackGroundDoc").lValue
				lBackGroundDocIDFirstPage = rs("PDFBackGroundDocFirstPage").lValue
				lAppenDocID = rs("PDFAppendDoc").lValue
				bFound = True
			End If
		End If

		If Not bFound Then
			If lSmartReportID <> 0 Then
				sTableName = "tdSmartReports"
				sFilter = "ReportID=" & lSmartReportID
			Else
				sTableName = "tdPrintForms"
				sFilter = "FormID=" & lPrintFormID
			End If
			rs = grsGetDBRecordset(oClientInfo, "PDFBackGroundDoc, PDFAppendDoc, PDFBackGroundDocFirstPage", sTableName, sFilter)
			If Not rs.eof Then
				lBackGroundDocID = rs("PDFBackGroundDoc").lValue
				lBackGroundDocIDFirstPage = rs("PDFBackGroundDocFirstPage").lValue
				lAppenDocID = rs("PDFAppendDoc").lValue
			End If
		End If

		' After-event handlers can read the context and overwrite the three document IDs, and
		' their values are what the caller receives.
		Dim oPara As New DynamicObject
		oPara.Prop("PDFBackGroundDoc") = lBackGroundDocID
		oPara.Prop("PDFBackGroundDocFirstPage") = lBackGroundDocIDFirstPage
		oPara.Prop("PDFAppendDoc") = lAppenDocID
		oPara.Prop("OrderType") = lOrderType
		oPara.Prop("OrderID") = lOrderID
		oPara.Prop("PrintFormID") = lPrintFormID
		oPara.Prop("SmartReportID") = lSmartReportID

		SysEvents.gbRaiseAfterEventObject(oClientInfo, "PrintToolFunctions", "GetBackgroundDocs", "", oPara)
		lBackGroundDocID = oPara.lProp("PDFBackGroundDoc")
		lBackGroundDocIDFirstPage = oPara.lProp("PDFBackGroundDocFirstPage")
		lAppenDocID = oPara.lProp("PDFAppendDoc")

	End Sub
#End Region

#Region " Menu Printing (salesOrders, purchaseOrders)"
	''' <summary>
	''' Both "SalesOrders" and "Sales" (in any case) map to "sales", so the event and the checks
	''' below see one spelling. Other type strings raise the event but change no state.
	''' </summary>
	Public Shared Sub gSetPrintedStateFromMail(ByVal oClientInfo As ClientInfo, ByVal sOrderType As String, ByVal lOrderID As Integer)

		sOrderType = LCase(sOrderType)
		If sOrderType = "salesorders" Then
			sOrderType = "sales"
		ElseIf sOrderType = "purchaseorders" Then
			sOrderType = "purchase"
		End If

		Dim oPara As New DynamicObject
		oPara.Prop("OrderType") = sOrderType
		oPara.Prop("OrderID") = lOrderID
		SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspPrint", "SetPrintedStateFromMail", "", oPara)

		' The before event is raised even when the OrderMailSetOrderPrinted property is off.
		If gbGetGeneralProperty(oClientInfo, "OrderMailSetOrderPrinted") = False Then Exit Sub

		If sOrderType = "sales" Then
			' Only orders in state 1 are marked printed, so orders already further along keep
			' their state.
			If glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" & lOrderID) = 1 Then
				SalesOrderMethods.gbSetPrintedState(oClientInfo, lOrderID)
			End If
		ElseIf sOrderType = "purchase" Then
			If glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" & lOrderID) = 1 Then
				PurchaseOrderMethods.gbSetPrintedState(oClientInfo, lOrderID)
			End If
		End If

	End Sub

	''' <summary>
	''' Report, PPS and document types have no order language, so they always fall back to the
	''' session language, as does an order whose language is empty.
	''' </summary>
	Public Shared Function gsGetLanguage(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal lOrderID As Integer) As String

		Dim sLanguage As String = ""
		Select Case lOrderType
			Case wfEnumOrderType.Purchase
				sLanguage = gsGetDBValue(oClientInfo, "Language", "tdPurchaseOrders", "OrderID=" & lOrderID)
			Case wfEnumOrderType.Sales
				sLanguage = gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" & lOrderID)
			Case wfEnumOrderType.Reminder
				sLanguage = gsGetDBValue(oClientInfo, "Language", "tdReminderResults", "ReminderID=" & lOrderID)
		End Select
		If sLanguage = "" Then sLanguage = oClientInfo.oClientProperties.sCurrentLanguage
		gsGetLanguage = sLanguage

	End Function

	''' <summary>
	''' Accepts several spellings of each type. Any unrecognised string is treated as a report (3)
	''' and therefore gets the session language.
	''' </summary>
	Public Shared Function gsGetLanguage(ByVal oClientInfo As ClientInfo, ByVal sOrderType As String, ByVal lOrderID As Integer) As String

		sOrderType = LCase(sOrderType)
		Select Case sOrderType
			Case "sales", "salesorder", "salesorders"
				Return gsGetLanguage(oClientInfo, wfEnumOrderType.Sales, lOrderID)
			Case "purchase", "purchaseorder", "purchaseorders"
				Return gsGetLanguage(oClientInfo, wfEnumOrderType.Purchase, lOrderID)
			Case "reminder"
				Return gsGetLanguage(oClientInfo, wfEnumOrderType.Reminder, lOrderID)
		End Select

		gsGetLanguage = gsGetLanguage(oClientInfo, 3, lOrderID)

	End Function

	Public Shared Function goGetSalesOrderPDF(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer) As PDFDocument
		Return goGetSalesOrderPDF(oClientInfo, lOrderID, 0, 0)
	End Function

	Public Shared Function goGetSalesOrderPDF(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lSmartReportID As Integer) As PDFDocument
		Return goGetOrderPDF(oClientInfo, True, lOrderID, lFormID, lSmartReportID)
	End Function

	Public Shared Function goGetPurchaseOrderPDF(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer) As PDFDocument
		Return goGetPurchaseOrderPDF(oClientInfo, lOrderID, 0, 0)
	End Function

	Public Shared Function goGetPurchaseOrderPDF(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lSmartReportID As Integer) As PDFDocument
		Return goGetOrderPDF(oClientInfo, False, lOrderID, lFormID, lSmartReportID)
	End Function

	''' <summary>
	''' Returns Nothing after adding a translated error when no form can be found or the smart
	''' report cannot be initialised. An explicit lFormID or lSmartReportID skips the print-setting
	''' lookup entirely.
	''' </summary>
	Public Shared Function goGetOrderPDF(ByVal oClientInfo As ClientInfo, ByVal bSales As Boolean, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lSmartReportID As Integer) As PDFDocument

		Dim sOrderType As String = "Sales"
		Dim lOrderType As Integer = wfEnumOrderType.Sales
		If bSales Then
			sOrderType = "Sales"
			lOrderType = wfEnumOrderType.Sales
		Else
			sOrderType = "Purchase"
			lOrderType = wfEnumOrderType.Purchase
		End If

		' With neither form nor report given, this tries the e-mail as PDF, then e-mail default,
		' then direct or server print settings. The first that yields anything wins, and only its first
		' semicolon entry is used.
		If lFormID = 0 AndAlso lSmartReportID = 0 Then
			Dim sFormsToPrint As String = gsGetFormsToPrint(oClientInfo, lOrderID.ToString, sOrderType, False, wfEnumPrintFormTypes.EMailAsPDF, True)
			If sFormsToPrint = "" Then sFormsToPrint = gsGetFormsToPrint(oClientInfo, lOrderID.ToString, sOrderType, False, wfEnumPrintFormTypes.EMailDef, True)
			If sFormsToPrint = "" Then sFormsToPrint = gsGetFormsToPrint(oClientInfo, lOrderID.ToString, sOrderType, False, wfEnumPrintFormTypes.DirectOrServer, True)
			Dim sForm As String = sFormsToPrint

			If InStr(1, sFormsToPrint, ";", True) > 0 Then
				Dim s() As String = Split(sFormsToPrint, ";")
				If s(0) <> "" Then sForm = s(0)
			End If

			If sForm = "" Then
				oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Die Formularvariante konnte nicht ermittelt werden. Bitte prüfen Sie die Druckvorgaben."))
				Return Nothing
			End If

			' Example: "SR12" selects smart report 12, while "7" selects print form 7. A
			' non-numeric rest goes through glCInt unchanged.
			If Left(sForm, 2) = "SR" Then
				lSmartReportID = glCInt(Mid(sForm, 3))
			Else
				lFormID = glCInt(sForm)
			End If
		End If

		Dim sPDFHTML As String
		Dim oPDFDoc As PDFDocument
		If lSmartReportID <> 0 Then
			Dim oReport As New SmartReport
			If oReport.bInitReport(oClientInfo, lSmartReportID, False) = False Then
				oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Der Report konnte nicht gelesen werden."))
				Return Nothing
			End If
			' The order ID is bound to the report's txtOrderID parameter in all sections before
			' the HTML is rendered.
			SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", lOrderID.ToString)
			oReport.sPrintLanguage = gsGetLanguage(oClientInfo, sOrderType, lOrderID)
			sPDFHTML = oReport.gsGetHTML()
			oPDFDoc = goGetSmartReportPDF(oClientInfo, sPDFHTML, lSmartReportID, lOrderType, lOrderID)
		Else
			' Print forms render the order HTML themselves; only smart reports need the separate
			' HTML and language steps above.
			Dim fsHTML As FastString = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False, 100, 0, 0, 0, 0)
			oPDFDoc = goCreatePDFDocument(oClientInfo, lFormID, fsHTML.sString, 0, 0, False, lOrderType, lOrderID)
		End If

		Return oPDFDoc

	End Function

	''' <summary>
	''' Prints every server-print entry of the order. It returns False only for a type other than
	''' sales or purchase, an ID of 0, or no configured entries; otherwise it returns True even if
	''' nothing was printed.
	''' </summary>
	Public Shared Function gbCreateServerPrint(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lOrderType As wfEnumOrderType) As Boolean

		Dim bServerPrint As Boolean = False
		Dim bSalesOrder As Boolean = lOrderType = wfEnumOrderType.Sales
		Dim sOrderType As String = "SalesOrders"
		If lOrderType <> wfEnumOrderType.Sales AndAlso lOrderType <> wfEnumOrderType.Purchase Then Return False
		If lOrderID = 0 Then Return False
		If bSalesOrder = False Then sOrderType = "PurchaseOrders"
		Dim sFormsToPrint As String = gsGetFormsToPrint(oClientInfo, lOrderID.ToString, sOrderType, False, wfEnumPrintFormTypes.Server, True)
		If sFormsToPrint = "" Then Return False
		' Smart reports that fail to initialise and entries that parse to form 0 are skipped
		' without an error.
		Dim aForms() As String = sFormsToPrint.Split(";"c)
		For Each sForm As String In aForms
			If Left(sForm, 2) = "SR" Then
				Dim oReport As New SmartReport
				Dim lReportID As Integer = glCInt(Mid(sForm, 3))
				If oReport.bInitReport(oClientInfo, lReportID, False) Then
					SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", lOrderID.ToString)
					oReport.sPrintLanguage = gsGetLanguage(oClientInfo, lOrderType, lOrderID)
					oReport.gsServerPrint(lOrderType, lOrderID)
				End If
			Else
				Dim lFormID As Integer = glCInt(sForm)
				If lFormID = 0 Then Continue For
				gsCreateServerPrint(oClientInfo, lOrderID, lFormID, sOrderType)
				bServerPrint = True
			End If
		Next
		' Only print-form entries set bServerPrint, so an order printed solely through smart
		' reports is not marked printed here.
		If bServerPrint Then
			If bSalesOrder Then
				SalesOrderMethods.gbSetPrintedState(oClientInfo, lOrderID)
			Else
				PurchaseOrderMethods.gbSetPrintedState(oClientInfo, lOrderID)
			End If
		End If


		Return True

	End Function

	''' <summary>
	''' Uses the order's own division only when ServerPrintTransferDivision is -1. Otherwise, and
	''' when the type is unsupported or the division read is 0, it uses the session's division, so
	''' the result is the session division whenever no order division is found.
	''' </summary>
	Public Shared Function glGetServerPrintTransferDivisionNr(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal lOrderID As Integer) As Integer

		Dim lDestDivisionNr As Integer = 0
		If glGetGeneralProperty(oClientInfo, "ServerPrintTransferDivision") = -1 Then
			If lOrderType = wfEnumOrderType.Sales Then
				lDestDivisionNr = glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" & lOrderID)
			ElseIf lOrderType = wfEnumOrderType.Purchase Then
				lDestDivisionNr = glGetDBValue(oClientInfo, "DivisionNr", "tdPurchaseOrders", "OrderID=" & lOrderID)
			ElseIf lOrderType = wfEnumOrderType.PPSOrder Then
				lDestDivisionNr = glGetDBValue(oClientInfo, "DivisionNr", "tdPPSOrders", "PPSOrderID=" & lOrderID)
			End If
		End If
		If lDestDivisionNr = 0 Then
			lDestDivisionNr = oClientInfo.oClientProperties.lDivisionNr
		End If

		Return lDestDivisionNr

	End Function

#End Region


End Class
