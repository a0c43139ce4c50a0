' Builds the HTML address block for order prints and reads two supporting values.
' msGetAddressAction chooses one of three address field sets from oDynOrderMember by address type
' and lays them out as an HTML table. The font size comes from the caller's parameter tags, and
' layout switches come from client general properties. The finished HTML can then go to an
' after-event handler, which may replace it. msGetXmlNode reads one node's text out of sOrderXML,
' and gsGetActionBGColor turns a print-form cell's stored parameters into a BGCOLOR attribute
' fragment.
#If DEBUG Then
#Const dbg = 1

#End If

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml
Imports System.Xml.XPath
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.Sys.FileSystem

#Region "Class DataFunctions"

Partial Public Class DataFunctions


#Region "GetAddressBlock"
	''' <summary>
	''' Returns the address table for "SA" (fields prefixed SA), "PA" (prefixed PA) or any other
	''' type (unprefixed fields). The result is "" when Name1, Name2 and Street of the chosen set
	''' are all empty. Each branch emits rows in a fixed order: optional header, optional address
	''' line, Name1 with title, Name2, contact, Street, Street2, postal code and city, then the
	''' country unless bShortMode is set.
	''' </summary>
	Private Function msGetAddressAction(ByRef sAddressType As String, ByRef sAktParams As String, ByRef sHeader As String, ByRef bWithAddressLine As Boolean, Optional ByVal bShortMode As Boolean = False) As String
		Dim sAction As String
		Dim sCountry As String
		Dim sTmp As String
		Dim sAddressLine As String
		Dim sHTMLFontSize As String
		Dim sHTMLSmallerFontSize As String
		Dim b As Boolean
		Dim b2 As Boolean

		sAction = ""
		sCountry = ""
		sAddressLine = ""
		sHTMLFontSize = ""
		sHTMLSmallerFontSize = ""

		' FontHeight defaults to 10 and the header size is one point smaller. For example, a tag
		' value of 12 yields "FONT-SIZE: 12pt;'" and "FONT-SIZE: 11pt;'". The trailing single
		' quote closes the STYLE=' attribute opened in each row, so both fragments must keep it.
		sHTMLFontSize = ToolFunctions.gsGetTagValue(sAktParams, "FontHeight")
		If sHTMLFontSize = "" Then sHTMLFontSize = "10"
		sHTMLSmallerFontSize = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sHTMLFontSize) - 1)
		sHTMLFontSize = "FONT-SIZE: " & sHTMLFontSize & "pt;'"
		sHTMLSmallerFontSize = "FONT-SIZE: " & sHTMLSmallerFontSize & "pt;'"

		' When set, contact rows are left out in every branch, and so is the department row of the
		' default branch.
		Dim bHideContact As Boolean = gbGetGeneralProperty(moClientInfo, "SalesOrderPrint_HideContactInAllOrderTypes", False)

		' The sender line is looked up per division and is only printed when bWithAddressLine is
		' true.
		sAddressLine = gsGetGeneralPropertyDefault(moClientInfo, "AddressLine", "", oDynOrderMember.lProp("DivisionNr"))

		' b selects the layout where postal code and city share one cell. Requesting a full-width
		' block forces that layout on, whatever the short-format property says.
		b = gbGetGeneralProperty(moClientInfo, "OrderPrintShortPostalCodeFormat", False)
		b2 = gbGetGeneralProperty(moClientInfo, "OrderPrintSetAddressBlockWidth", False)
		Dim sBlockWidth As String = ""
		If b2 Then
			sBlockWidth = "width:100%;"
			b = True
		End If
		' Name2 and Street2 rows are emitted even when empty, unless UseHTMLLinksInPDF is on. In
		' that case empty ones are dropped just below.
		Dim bShowName2 As Boolean = True
		Dim bShowStreet2 As Boolean = True

		Dim bUseHTMLLinksInPDF As Boolean = gbGetGeneralProperty(moClientInfo, "UseHTMLLinksInPDF", False)

		' The three branches differ only in field prefix, title index, the ids on the header and
		' sender-line cells, and the department row, which only the default branch has.
		Select Case sAddressType
			Case "SA"
				sCountry = msGetCountryPostal(moClientInfo, oDynOrderMember.sProp("SACountry"), oDynOrderMember.lProp("DivisionNr"))

				' Returning here leaves the method before the after-event, so no handler sees an
				' empty block.
				If msAddNodeProp("SAName1", oDynOrderMember) = "" AndAlso msAddNodeProp("SAName2", oDynOrderMember) = "" AndAlso msAddNodeProp("SAStreet", oDynOrderMember) = "" Then
					Return ""
				Else
					If bUseHTMLLinksInPDF = True Then
						If msAddNodeProp("SAName2", oDynOrderMember) = "" Then bShowName2 = False
						If msAddNodeProp("SAStreet2", oDynOrderMember) = "" Then bShowStreet2 = False
					End If
				End If

				sTmp = "<TABLE CELLSPACING='0' CELLPADDING='0' style='" & sBlockWidth & "'>"
				If sHeader <> "" Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLSmallerFontSize & "><TD colspan=2 valign=top width='100%' id='Header'><EM>" & sHeader & "</EM></TD></TR>"
				End If

				If bWithAddressLine Then
					sTmp = sTmp & "<TR><TD colspan=2 width=250px  align=center STYLE='FONT-FAMILY: arial,sans-serif;FONT-SIZE:6pt; border-bottom:1px solid black;' id='AddressLine'>" & sAddressLine & "</TD></TR>"
				End If

				' The title index depends on the branch: 2 for SA, 1 for PA and 0 for the default.
				sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2 valign=top width='100%' id='Name1'>" & msBlockAddressTitle(2) & msAddNodeProp("SAName1", oDynOrderMember) & "</TD></TR>"
				If bShowName2 Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Name2'>" & msAddNodeProp("SAName2", oDynOrderMember) & "</TD></TR>"
				End If

				' The test reads the raw property, but the row prints the value through
				' msAddNodeProp, like the other rows.
				If oDynOrderMember.sProp("SAContactName") <> "" AndAlso bHideContact = False Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='ContactName'>" & msAddNodeProp("SAContactName", oDynOrderMember) & "</TD></TR>"
				End If

				sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Street'>" & msAddNodeProp("SAStreet", oDynOrderMember) & "</TD></TR>"
				If bShowStreet2 Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Street2'>" & msAddNodeProp("SAStreet2", oDynOrderMember) & "</TD></TR>"
				End If

				' With a postal code there are two layouts: one cell holding code, a non-breaking
				' space and city, or a 20%/80% split. Without a code, the city alone fills the
				' row.
				If msAddNodeProp("SAPostalCode", oDynOrderMember) <> "" Then
					If b Then
						sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("SAPostalCode", oDynOrderMember) & "&nbsp;" & msAddNodeProp("SACity", oDynOrderMember) & "</nobr></TD></TR>"
					Else
						sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD valign=top width='20%' id='PostalCode'><nobr>" & msAddNodeProp("SAPostalCode", oDynOrderMember) & "&nbsp;</nobr></TD><TD width='80%' valign=top id='City'>" & msAddNodeProp("SACity", oDynOrderMember) & "</TD></TR>"
					End If
				Else
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("SACity", oDynOrderMember) & "</nobr></TD></TR>"
				End If
				' Short mode omits only the country row. The country was still resolved through
				' msGetCountryPostal at the top of the branch.
				If Not bShortMode Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Country'>" & sCountry & "</TD></TR>"
				End If

				sTmp = sTmp & "</TABLE>"

			Case "PA"
				' Same layout as the SA branch, built from the PA-prefixed fields with title index
				' 1.
				sCountry = msGetCountryPostal(moClientInfo, oDynOrderMember.sProp("PACountry"), oDynOrderMember.lProp("DivisionNr"))

				If msAddNodeProp("PAName1", oDynOrderMember) = "" AndAlso msAddNodeProp("PAName2", oDynOrderMember) = "" AndAlso msAddNodeProp("PAStreet", oDynOrderMember) = "" Then
					Return ""
				Else
					If bUseHTMLLinksInPDF = True Then
						If msAddNodeProp("PAName2", oDynOrderMember) = "" Then bShowName2 = False
						If msAddNodeProp("PAStreet2", oDynOrderMember) = "" Then bShowStreet2 = False
					End If
				End If

				sTmp = "<TABLE CELLSPACING='0' CELLPADDING='0' style='" & sBlockWidth & "'>"
				If sHeader <> "" Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLSmallerFontSize & "><TD colspan=2 valign=top width='100%' id='Header'><EM>" & sHeader & "</EM></TD></TR>"
				End If

				If bWithAddressLine Then
					sTmp = sTmp & "<TR><TD colspan=2 width=250px  align=center STYLE='FONT-FAMILY: arial,sans-serif;FONT-SIZE:6pt; border-bottom:1px solid black;' id='AddressLine'>" & sAddressLine & "</TD></TR>"
				End If

				sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2 valign=top width='100%' id='Name1'>" & msBlockAddressTitle(1) & msAddNodeProp("PAName1", oDynOrderMember) & "</TD></TR>"
				If bShowName2 Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Name2'>" & msAddNodeProp("PAName2", oDynOrderMember) & "</TD></TR>"
				End If


				If oDynOrderMember.sProp("PAContactName") <> "" AndAlso bHideContact = False Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='ContactName'>" & msAddNodeProp("PAContactName", oDynOrderMember) & "</TD></TR>"
				End If
				sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Street'>" & msAddNodeProp("PAStreet", oDynOrderMember) & "</TD></TR>"
				If bShowStreet2 Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Street2'>" & msAddNodeProp("PAStreet2", oDynOrderMember) & "</TD></TR>"
				End If

				If msAddNodeProp("PAPostalCode", oDynOrderMember) <> "" Then
					If b Then
						sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("PAPostalCode", oDynOrderMember) & "&nbsp;" & msAddNodeProp("PACity", oDynOrderMember) & "</nobr></TD></TR>"
					Else
						sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD valign=top width='20%' id='PostalCode'><nobr>" & msAddNodeProp("PAPostalCode", oDynOrderMember) & "&nbsp;</nobr></TD><TD width='80%' valign=top id='City'>" & msAddNodeProp("PACity", oDynOrderMember) & "</TD></TR>"
					End If
				Else
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("PACity", oDynOrderMember) & "</nobr></TD></TR>"
				End If

				If Not bShortMode Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Country'>" & sCountry & "</TD></TR>"
				End If
				sTmp = sTmp & "</TABLE>"

			Case Else
				' Default branch, used for any type other than SA or PA.
				sCountry = msGetCountryPostal(moClientInfo, oDynOrderMember.sProp("Country"), oDynOrderMember.lProp("DivisionNr"))

				If msAddNodeProp("Name1", oDynOrderMember) = "" AndAlso msAddNodeProp("Name2", oDynOrderMember) = "" AndAlso msAddNodeProp("Street", oDynOrderMember) = "" Then
					Return ""
				Else
					If bUseHTMLLinksInPDF = True Then
						If msAddNodeProp("Name2", oDynOrderMember) = "" Then bShowName2 = False
						If msAddNodeProp("Street2", oDynOrderMember) = "" Then bShowStreet2 = False
					End If
				End If

				sTmp = "<TABLE CELLSPACING='0' CELLPADDING='0' style='" & sBlockWidth & "'>"
				If sHeader <> "" Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLSmallerFontSize & "><TD colspan=2 valign=top width='100%' id='AddressLine'><EM>" & sHeader & "</EM></TD></TR>"
				End If

				If bWithAddressLine Then
					sTmp = sTmp & "<TR><TD colspan=2 width=250px  align=center STYLE='FONT-FAMILY: arial,sans-serif;FONT-SIZE:6pt; border-bottom:1px solid black;'>" & sAddressLine & "</TD></TR>"
				End If

				sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2 valign=top width='100%' id='Name1'>" & msBlockAddressTitle(0) & msAddNodeProp("Name1", oDynOrderMember) & "</TD></TR>"
				If bShowName2 Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Name2'>" & msAddNodeProp("Name2", oDynOrderMember) & "</TD></TR>"
				End If


				'Add ContactDepartment depending on property SalesOrderPrint_ShowContactDepartment
				If gbGetGeneralProperty(moClientInfo, "SalesOrderPrint_ShowContactDepartment") Then
					' The department is looked up only when the property is on and the member has
					' a positive ContactID. The query joins contacts to their department
					' descriptions by ContactID.
					If oDynOrderMember.lProp("ContactID") > 0 Then
						Dim sContactDepartment As String = dorrador.Sys.Data.DataMethods.gsGetDBValue(moClientInfo, "cd.ContactDepartmentDesc", "tdContacts c  INNER JOIN tdContactDepartments cd on c.Department=cd.ContactDepartmentName", "ContactID=" & oDynOrderMember.lProp("ContactID"))

						' The lookup has already run at this point, but the row appears only when
						' contacts are not hidden and a description was found.
						If Not bHideContact AndAlso sContactDepartment.bIsNotNullOrEmpty Then
							Dim sContactDepartmentPrefix As String = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "SalesOrderPrint_ContactDepartmentPrefix", Nothing)
							' The configured prefix is translated into the order's language. When
							' non-empty it gets a trailing non-breaking space, so "Dept." plus
							' "Sales" prints as "Dept.&nbsp;Sales".
							sContactDepartmentPrefix = dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(moClientInfo, sContactDepartmentPrefix, oDynOrderMember.sProp("Language"))
							If sContactDepartmentPrefix.Length > 0 Then sContactDepartmentPrefix = sContactDepartmentPrefix & "&nbsp;"
							sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='ContactDepartment'>" & sContactDepartmentPrefix & sContactDepartment & "</TD></TR>"
						End If
					End If
				End If

				If oDynOrderMember.sProp("ContactName") <> "" AndAlso bHideContact = False Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='ContactName'>" & msAddNodeProp("ContactName", oDynOrderMember) & "</TD></TR>"
				End If
				sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Street'>" & msAddNodeProp("Street", oDynOrderMember) & "</TD></TR>"
				If bShowStreet2 Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Street2'>" & msAddNodeProp("Street2", oDynOrderMember) & "</TD></TR>"
				End If
				If msAddNodeProp("PostalCode", oDynOrderMember) <> "" Then
					If b Then
						sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("PostalCode", oDynOrderMember) & "&nbsp;" & msAddNodeProp("City", oDynOrderMember) & "</nobr></TD></TR>"
					Else
						sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD valign=top width='20%' id='PostalCode'><nobr>" & msAddNodeProp("PostalCode", oDynOrderMember) & "&nbsp;</nobr></TD><TD width='80%' valign=top>" & msAddNodeProp("City", oDynOrderMember) & "</TD></TR>"
					End If
				Else
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("City", oDynOrderMember) & "</nobr></TD></TR>"
				End If
				If Not bShortMode Then
					sTmp = sTmp & "<TR STYLE='" & sHTMLFontSize & "><TD colspan=2  valign=top width='100%' id='Country'>" & sCountry & "</TD></TR>"
				End If
				sTmp = sTmp & "</TABLE>"
		End Select
		' Handlers get a chance to rewrite the block only when data-code events are enabled and
		' the data source is an order.
		If mbSendDataCodeEvents Then
			If glDataSourceMode = wfDesignModeEnum.Order Then
				Dim colArgs As Collection
				Dim fs As New FastString
				Dim sError As String = ""
				colArgs = New Collection
				colArgs.Add(lOrderDataType, "lOrderDataType")
				' The collection carries the order type and the matching sales or purchase order.
				' When the order has positions, it also carries the position at lOrderPosCounter.
				If lOrderDataType = wfEnOderDataType.Sales Then
					colArgs.Add(oSalesOrder, "SalesOrder")
					If oSalesOrder.Positions.lCount > 0 Then
						colArgs.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
					End If
				Else
					colArgs.Add(oPurchaseOrder, "PurchaseOrder")
					If oPurchaseOrder.Positions.lCount > 0 Then
						colArgs.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "PurchaseOrderPos")
					End If
				End If

				' The address type is added under two keys, so handlers that read either spelling
				' receive it.
				colArgs.Add(sAddressType, "AdressType")
				colArgs.Add(sAddressType, "AddressType")
				fs.bClear()
				' The HTML travels inside a FastString so the handler can change it in place. It
				' is compared with sTmp after the event.
				fs.bAppend((sTmp))
				colArgs.Add(fs, "fsCustomAddressBlockHTML")
				colArgs.Add(sHTMLFontSize, "AddressFontSize")
				colArgs.Add(sHTMLSmallerFontSize, "AddressLabelFontSize")

				' sError is filled by the event call but not checked here. Only a changed
				' FastString affects the result.
				gbRaiseAfterEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "GetAddressHTML", "", colArgs, sError)
				' Any difference means a handler rewrote the block, and the rewritten HTML
				' replaces sTmp.
				If fs.sString <> sTmp Then
					sTmp = fs.sString
				End If
				fs.bClear()

				colArgs = Nothing
			End If
		End If


		' Every branch of the Select assigns sTmp, so the value returned is the built or
		' handler-replaced table.
		Return sTmp

	End Function
#End Region

#Region "XML functions"
	''' <summary>
	''' Parses the whole sOrderXML on every call and selects the first element with that name
	''' anywhere in the document via the "//" XPath prefix. It returns that element's text, or ""
	''' when no such element exists.
	''' </summary>
	Private Function msGetXmlNode(ByRef sNodeName As String) As String
		Dim oXml As New dorrador.Sys.Xml.XmlDocument()
		Dim oNode As dorrador.Sys.Xml.XmlNode
		Dim sReturn As String
		sReturn = ""
		oXml.load(sOrderXML)
		oNode = oXml.selectSingleNode("//" & sNodeName)
		If oNode IsNot Nothing Then sReturn = oNode.text

		Return sReturn
	End Function
#End Region

#Region "gsGetBGColor"
	''' <summary>
	''' Looks up the stored Params of the print-form member cell identified by member, row and
	''' column. The lookup goes through the cached DB read, so repeated calls for the same cell
	''' avoid new queries.
	''' </summary>
	Public Function gsGetActionBGColor(ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByVal nActionID As Integer) As String

		Dim sColor As String
		sColor = ""
		Try
			Dim sWhere As String
			Dim sParams As String
			sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)

			sParams = dorrador.Sys.Data.DataMethods.gsGetDBValueCache(moClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)
			Dim sBGC As String
			' A BGColor tag of "#ff0000" becomes " BGCOLOR='#ff0000' ". The surrounding spaces let
			' the fragment be spliced directly into a TD tag.
			sBGC = ToolFunctions.gsGetTagValue(sParams, "BGColor")
			If sBGC <> "" Then
				sBGC = " BGCOLOR='" & sBGC & "' "
				sColor = sBGC
			Else
				' In debug or custom-debug mode, cells without a configured colour are shaded
				' green so they stand out.
				If mbDebug Or mbCustomDebug Then sColor = " BGCOLOR='#99ff99' "
			End If

		Catch ex As Exception

		End Try
		' Any exception during lookup or parsing is swallowed. The caller then gets whatever
		' sColor held, which is "" unless a colour had already been set.
		Return sColor
	End Function
#End Region

End Class

#End Region
