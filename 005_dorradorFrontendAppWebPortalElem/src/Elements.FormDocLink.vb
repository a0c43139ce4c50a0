' Writes a label followed by an anchor linking to the document selected by the "DocumentID" portal
' parameter. The label text and the default anchor text come from element texts. When a text-field
' property is set, the anchor text is read from form data instead and HTML-encoded. The text can
' be cut to a maximum length, and the target attribute depends on LinkInSameWindow and on the
' document's type. The function returns False only when bReadProps fails.
Imports dorrador.FrontendApp.WebPortal.Elements.Forms
Imports dorrador.FrontendApp.WebPortal.Elements.Forms.EditFields
Imports dorrador.FrontendApp.WebPortal.Elements.Forms.GroupTools
Imports dorrador.FrontendApp.WebPortal.Elements.Forms.FormTools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.WebPortal.Base

Public Class FormDocLink
	Inherits WPElement

	Public Overrides Function bDraw(ByVal osHTML As Sys.Tools.FastString) As Boolean
		Dim sName As String, sCaption As String
		Dim lShowMode As Integer
		Dim sHref As String
		Dim lNotHTMLparsed As Integer
		Dim bReadOnly As Boolean
		Dim sEditClassName As String, sReadOnlyClass As String
		Dim bShowImages As Boolean
		Dim sLabelText As String, lMediaWidth As Integer
		Dim bAddBR As Boolean
		Dim lTextLength As Integer
		Dim bAddDots As Boolean, bLinkInSameWindow As Boolean
		Dim bUseSSL As Boolean, bUseFullyQualifiedURL As Boolean
		Dim oFormParam As DynamicObject
		Dim sClass As String
		Dim sLinkClass As String
		Dim lDocumentID As Integer
		Dim sTextField As String
		Dim sText As String = ""
		Dim bNoValueLookup As Boolean = False

		If bReadProps() = False Then Return False

		With oProps
			' Each *Ext property overrides its plain counterpart, and TextFieldExp overrides
			' TextField in the same way.
			sClass = .sProp("WPFormatExt")
			If sClass = "" Then sClass = .sProp("Class")
			sLinkClass = .sProp("WPFormatLinkExt")
			If sLinkClass = "" Then sLinkClass = .sProp("ClassLink")
			sTextField = .sProp("TextFieldExp")
			If sTextField = "" Then sTextField = .sProp("TextField")
			bAddBR = .bProp("AddBR", False)
			lTextLength = .lProp("MaxTextLength", 0)
			bAddDots = .bProp("MaxTextLengthAddDots", False)
			bLinkInSameWindow = .bProp("LinkInSameWindow")
		End With

		lDocumentID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "DocumentID")

		If lDocumentID = 0 Then Return True 'Document not selected

		'Label
		sLabelText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "LabelText", False)

		' The label tag name comes from the portal info, so the markup follows the portal's
		' configured tag.
		osHTML.bAppend("<" & moPortalInfo.sLabelTag)

		osHTML.bAppend(" id=""" & sElementName & "_Label""")

		If sClass <> "" Then osHTML.bAppend(" class=""" & sClass & """")
		osHTML.bAppend(">")
		osHTML.bAppend(sLabelText)
		osHTML.bAppend("</" & moPortalInfo.sLabelTag & ">" & vbCrLf())

		'Link
		Dim sURL As String
		bUseSSL = False
		bUseFullyQualifiedURL = True
		If moPortalInfo.bUseAbsoluteLinks Then
			bUseSSL = moPortalInfo.bSSL
			bUseFullyQualifiedURL = False
		End If
		sURL = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bUseSSL, lDocumentID, _
			False, "", "", "", bUseFullyQualifiedURL)

		If sTextField = "" Then
			sText = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "Text", False)
		Else
			sText = gsGetFormDataValue(moPortalInfo, sTextField, bNoValueLookup)

		End If
		' A limit of 0 turns truncation off, and text at or under the limit is left as is. For
		' example, with a limit of 10 and 15 characters of text, AddDots keeps 7 characters plus
		' "..." for 10 in total; without it, the first 10 are kept. A limit below 3 with dots
		' clamps to 0 and leaves only "...".
		If lTextLength > 0 Then
			If Len(sText) > lTextLength Then
				If bAddDots Then
					lTextLength = lTextLength - 3
					If lTextLength < 0 Then lTextLength = 0
					sText = Left(sText, lTextLength) & "..."
				Else
					sText = Left(sText, lTextLength)
				End If
			End If
		End If

		osHTML.bAppend("<a")
		osHTML.bAppend(" id=""" & sElementName & """ ")
		If sLinkClass <> "" Then
			osHTML.bAppend(" class=""" & sLinkClass & """")
		End If
		If sURL <> "" Then
			osHTML.bAppend(" href=""" & sURL & """")
		End If
		' With LinkInSameWindow set, only documents of type "Link" open in the same window and
		' every other type still gets target _blank. Without it, every link opens in a new window.
		If bLinkInSameWindow Then
			If "Link" <> gsGetDBValue(moPortalInfo.oClientInfo, "DT.DocumentType", "tdDocuments D INNER JOIN tsDocumentTypes DT ON D.DocumentType=DT.DocumentTypeID",
					  "D.DocumentID=" & lDocumentID, "", PublicEnums.wfEnumDataSources.wfDataSourceData) Then
				osHTML.bAppend(" target=""_blank"" ")
			End If
		Else
			osHTML.bAppend(" target=""_blank"" ")
		End If
		osHTML.bAppend(">")
		' Element text is written as stored, so it may carry markup; form data values are
		' HTML-encoded.
		If sTextField = "" Then
			osHTML.bAppend(sText)
		Else
			osHTML.bAppend(System.Net.WebUtility.HtmlEncode(sText))
		End If
		osHTML.bAppend("</a>" & vbCrLf())

		' AddBR appends a line break after the anchor whether or not a URL was found.
		If bAddBR Then
			osHTML.bAppend("<br />" & vbCrLf())
		End If

		Return True

	End Function

End Class
