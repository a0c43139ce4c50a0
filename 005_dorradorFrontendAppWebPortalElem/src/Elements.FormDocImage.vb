' Renders an img tag for the document selected by the portal parameter "DocumentID", but only when
' that document's type is "Image". Element properties supply the size, CSS class, title and
' line-break options, and Toolfunctions supplies the alt text and the document URL. Each attribute
' is appended to the shared FastString only when it has a value. The function returns False only
' when bReadProps fails; every early exit returns True, so the page continues with nothing written
' for this element.
Imports dorrador.FrontendApp.WebPortal.Elements.Forms
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.WebPortal.Base

Public Class FormDocImage
	Inherits WPElement
	Public Overrides Function bDraw(ByVal osHTML As FastString) As Boolean
		Dim sName As String
		Dim sHeight As String, sWidth As String, sClass As String
		Dim bWithBR As Boolean, bShowTitle As Boolean, bAltText As Boolean
		Dim sDocumentTitle As String
		Dim sImagePath As String
		Dim lDocumentID As Integer
		Dim sType As String, sAlternativeText As String
		Dim bUseSSL As Boolean, bUseFullyQualifiedURL As Boolean
		Dim oSharedSource As Recordset

		If bReadProps() = False Then Return False

		'---Check for ElementID (eg. for Form Instance)
		lDocumentID = glGetWebPortalParam(moPortalInfo, "DocumentID")
		' A zero ID means no document is selected, so the element renders empty but still reports
		' success.
		If lDocumentID = 0 Then Return True

		sType = gsGetDBValue(moPortalInfo.oClientInfo, "DT.DocumentType",
							 "tddocuments D INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID = D.DocumentType",
							 "D.DocumentID=" & lDocumentID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
		' The comparison is exact and case-sensitive, so any other type name, including an empty
		' lookup result, renders nothing.
		If sType <> "Image" Then Return True
		'--- get values from element property
		With oProps
			bWithBR = .bProp("WithBR", False)
			bAltText = .bProp("AltText", False)
			bShowTitle = .bProp("ShowTitle", False)
			sHeight = .sProp("Height")
			sWidth = .sProp("Width")
			' WPFormatImgExt takes precedence, and ClassImg is used only when it is empty.
			sClass = oProps.sProp("WPFormatImgExt", "")
			If sClass = "" Then sClass = oProps.sProp("ClassImg")
		End With

		sAlternativeText = Toolfunctions.gsGetDocumentAltText(moPortalInfo, lDocumentID, moPortalInfo.sLanguage, bAltText)


		'---Load Image
		bUseSSL = False
		' By default the URL is requested fully qualified and without SSL; with absolute links
		' enabled, the portal's SSL flag is passed and the fully-qualified flag is cleared.
		bUseFullyQualifiedURL = True
		If moPortalInfo.bUseAbsoluteLinks Then
			bUseSSL = moPortalInfo.bSSL
			bUseFullyQualifiedURL = False
		End If
		sImagePath = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bUseSSL, lDocumentID, _
				   False, "", "", "", bUseFullyQualifiedURL)


		' When no path resolves, nothing is written, including the optional line break, because
		' that sits inside this block.
		If Not String.IsNullOrEmpty(sImagePath) Then

			osHTML.bAppend("<img src=""" & sImagePath & """ ")

			osHTML.bAppend(" id=""" & sElementName & """ ")

			If Not String.IsNullOrEmpty(sWidth) Then
				osHTML.bAppend(" width=""" & sWidth & """ ")
			End If
			If Not String.IsNullOrEmpty(sHeight) Then
				osHTML.bAppend(" height=""" & sHeight & """ ")
			End If
			If Not String.IsNullOrEmpty(sClass) Then
				osHTML.bAppend(" class=""" & sClass & """ ")
			End If

			If bShowTitle Then
				sDocumentTitle = gsGetDBValue(moPortalInfo.oClientInfo, "DocumentDesc",
											  "tdDocuments", "DocumentID=" & lDocumentID, "", _
											  PublicEnums.wfEnumDataSources.wfDataSourceData)
				If Not String.IsNullOrEmpty(sDocumentTitle) Then
					sDocumentTitle = Sys.Main.Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, sDocumentTitle, moPortalInfo.sLanguage)
					' Quotes become &quot; so the translated title cannot end the attribute
					' early.
					osHTML.bAppend(" title=""" & sDocumentTitle.Replace("""", "&quot;") & """ ")
				End If
			End If
			If Not String.IsNullOrEmpty(sAlternativeText) Then
				' Quotes are escaped here just as in the title, so the alt text stays inside its
				' attribute.
				osHTML.bAppend(" alt=""" & sAlternativeText.Replace("""", "&quot;") & """ ")
			End If
			osHTML.bAppend("/>")

			If bWithBR Then
				osHTML.bAppend("<BR>")
			End If

		End If
		Return True

	End Function

End Class
