' Renders an anchor to the document selected by the "DocumentID" portal parameter, wrapping an img
' whose source is configured on the element rather than taken from the document. The normal image
' and the mouse-over image each resolve from a direct path first, then from a file name under the
' portal image path. Alt and title text come from element texts with quotes escaped. The target
' attribute follows the same LinkInSameWindow and document-type rule as the plain document link.
' XHTML mode decides whether the img is self-closed.
Imports dorrador.FrontendApp.WebPortal.Base
Imports dorrador.FrontendApp.WebPortal.Elements.Forms
Imports dorrador.FrontendApp.WebPortal.Elements.Forms.EditFields
Imports dorrador.FrontendApp.WebPortal.Elements.Forms.GroupTools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Public Class FormDocLinkImg
    Inherits WPElement

    Public Overrides Function bDraw(ByVal osHTML As FastString) As Boolean
        Dim lShowMode As Integer, sHref As String, sCaption As String
        Dim lNotHTMLparsed As Integer = 0
        Dim bReadOnly As Boolean, sMaxSize As String = ""
        Dim sEditClassName As String, sReadOnlyClass As String
        Dim lElementID As Integer, sLabelText As String, lMediaWidth As Integer = 0
        Dim bUseSSL As Boolean, bUseFullyQualifiedURL As Boolean
        Dim sClass As String, sLinkClass As String, sImgClass As String
        Dim lDocumentID As Integer, sPic As String, sPicMO As String
        Dim sTextField As String = "", bNoValueLookup As Boolean = False
        Dim sWidth As String, sHeight As String, sDirectPath As String
        Dim sDirectPathMO As String
        Dim bLinkInSameWindow As Boolean, sAlternativeText As String
        Dim sTitleText As String, sImagePathMO As String

        'property values
        If bReadProps() = False Then Return False

        With oProps
            sClass = .sProp("WPFormatExt")
            If sClass = "" Then sClass = .sProp("Class")

            sImgClass = .sProp("WPFormatImgExt")
            If sImgClass = "" Then sImgClass = .sProp("ClassImg")

            sDirectPath = .sProp("DirectPath")
            sPic = .sProp("ImagePath")
            sWidth = .sProp("Width")
            sHeight = .sProp("Height")
            sDirectPathMO = .sProp("DirectPathMO")
            sImagePathMO = .sProp("ImagePathMO")

            bLinkInSameWindow = .bProp("LinkInSameWindow", False)
        End With

        lDocumentID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "DocumentID")

        ' With no document selected, neither the anchor nor the image is written.
        If lDocumentID = 0 Then Return True 'Document not selected

        '---link on image

        Dim sImagePath As String
        ' DirectPath is used verbatim. Otherwise ImagePath is appended to gsGetImagePath with a
        ' slash, so "btn.png" becomes "<image path>/btn.png". With neither set, the img gets no
        ' src attribute.
        If sDirectPath <> "" Then
            sImagePath = sDirectPath
        ElseIf sPic <> "" Then
            sImagePath = Toolfunctions.gsGetImagePath(moPortalInfo, True, False) & "/" & sPic
        Else
            sImagePath = ""
        End If

        ' The mouse-over image follows the same precedence. sImagePathMO first holds the property
        ' value and is then overwritten with the resolved URL, or with an empty string.
        If sDirectPathMO <> "" Then
            sImagePathMO = sDirectPathMO
        ElseIf sImagePathMO <> "" Then
            sImagePathMO = Toolfunctions.gsGetImagePath(moPortalInfo, True, False) & "/" & sImagePathMO
        Else
            sImagePathMO = ""
        End If

        sAlternativeText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "AltText", False)
        sTitleText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "TitleText", False)


        Dim sURL As String = ""

        ' By default the document URL is fully qualified and without SSL; with absolute links
        ' enabled, the portal's SSL flag is used and the fully-qualified flag is cleared.
        bUseSSL = False
        bUseFullyQualifiedURL = True
        If moPortalInfo.bUseAbsoluteLinks = True Then
            bUseSSL = moPortalInfo.bSSL
            bUseFullyQualifiedURL = False
        End If

        sURL = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bUseSSL, lDocumentID, _
            False, "", "", "", bUseFullyQualifiedURL)


        'Link
        osHTML.bAppend("<a ")


        ' The anchor gets the element name and the image gets the element name plus "Img", which
        ' keeps the two ids distinct.
        osHTML.bAppend(" id=""" & sElementName & """")

        If sClass <> "" Then osHTML.bAppend(" class=""" & sClass & """")
        If sURL <> "" Then osHTML.bAppend(" href=""" & sURL & """")

        ' Only "Link" documents open in the same window when LinkInSameWindow is set; in every
        ' other case target _blank is written.
        If bLinkInSameWindow Then
            If "Link" <> gsGetDBValue(moPortalInfo.oClientInfo, "DT.DocumentType", "tdDocuments D INNER JOIN tsDocumentTypes DT ON D.DocumentType=DT.DocumentTypeID",
                    "D.DocumentID=" & lDocumentID, "", PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                osHTML.bAppend(" target=""_blank"" ")
            End If
        Else
            osHTML.bAppend(" target=""_blank"" ")
        End If

        osHTML.bAppend(">")


        osHTML.bAppend("<img ")

        osHTML.bAppend(" id=""" & sElementName & "Img""")

        If sImgClass <> "" Then osHTML.bAppend(" class=""" & sImgClass & """")

        If sImagePath <> "" Then
            osHTML.bAppend(" src=""" & sImagePath & """")
        End If

        If sWidth <> "" Then
            osHTML.bAppend(" width=""" & sWidth & """")
        End If

        If sHeight <> "" Then
            osHTML.bAppend(" height=""" & sHeight & """")
        End If

        If sAlternativeText <> "" Then
            ' Quotes become &quot; so the text cannot end the attribute early.
            sAlternativeText = Replace(sAlternativeText, """", "&quot;", True)
            osHTML.bAppend(" alt=""" & sAlternativeText & """")
        End If

        If sTitleText <> "" Then
            sTitleText = Replace(sTitleText, """", "&quot;", True)
            osHTML.bAppend(" title=""" & sTitleText & """")
        End If

        'MouseOver function
        If sImagePathMO <> "" Then
            ' Inline handlers swap src to the mouse-over URL and write back sImagePath as resolved
            ' above. Both paths are placed inside single-quoted script strings.
            osHTML.bAppend(" onmouseover=""this.src='" & sImagePathMO & "'"" onmouseout = ""this.src='" & sImagePath & "'"" ")
        End If

        ' In XHTML mode the img is self-closed with " /"; otherwise it ends with a plain ">".
        If moPortalInfo.bXHTML Then osHTML.bAppend(" /")
        osHTML.bAppend(">")

        osHTML.bAppend("</a>" & vbCrLf())

        Return True

    End Function

End Class
