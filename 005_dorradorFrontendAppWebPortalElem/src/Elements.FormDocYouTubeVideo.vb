' Embeds a YouTube video in an iframe for the document selected by the "DocumentID" portal
' parameter. The document must have type value 24 and, when CheckLanguage is set, must match the
' portal language. Its DocumentPath must be a youtube or youtu.be URL, from which the video ID is
' cut. Size or Width/Height set the frame dimensions. The embed URL switches to the no-cookie host
' under ExtendedPrivacy and adds rel=0 unless PromotedVideos is set. bOnInsertNewElement sets
' ExtendedPrivacy when an element is first inserted.
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.WebPortal.Base
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.DateMethods
Imports dorrador.FrontendApp.WebPortal.BaseUpdates

Public Class FormDocYouTubeVideo
	Inherits WPElement

	Public Overrides Function bDraw(ByVal osHTML As FastString) As Boolean
		Dim sName As String, sCaption As String
		Dim lDocumentID As Integer

		Dim bCheckLanguage As Boolean
		Dim bPromotedVideos As Boolean

		Dim bWithBR As Boolean
		Dim sVideoPath As String
		Dim sCSSClass As String
		Dim sYouTubePart As String = ""


		Dim oFormProps As DynamicObject
		Dim sVideoURL As String
		Dim sWidth As String
		Dim sHeight As String
		Dim sSize As String
		Dim bExtendedPrivacy As Boolean

		Dim sLanguage As String

		If bReadProps() = False Then Return False

		With oProps
               bCheckLanguage = .bProp("CheckLanguage", False)
               sSize = .sProp("Size")
               sWidth = .sProp("Width")
               sHeight = .sProp("Height")
               bPromotedVideos = .bProp("PromotedVideos", False)
               bExtendedPrivacy = .bProp("ExtendedPrivacy", False)
           End With


		'---Check for ElementID (eg. for Form Instance)
		lDocumentID = glGetWebPortalParam(moPortalInfo, "DocumentID")
		If lDocumentID = 0 Then Return True

		'make sure, this document is really an youtube videolink
		If glGetDBValue(moPortalInfo.oClientInfo, "documenttype", "tdDocuments", "DocumentID=" & lDocumentID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) <> 24 Then
			' A type value other than 24 renders nothing; a missing row returns the default 0 and
			' exits here too.
			Return True
		End If


           ' An empty, null or "*" showlanguage shows the video in every language; any other value
           ' must equal the portal language exactly.
           If bCheckLanguage Then
               sLanguage = gsGetDBValue(moPortalInfo.oClientInfo, "showlanguage", "tdDocuments", "DocumentID=" & lDocumentID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

               'Show only documents if they are tagged for a specific language
               If sLanguage Is Nothing = False AndAlso sLanguage <> "*" AndAlso sLanguage <> "" Then
                   If sLanguage <> moPortalInfo.sLanguage Then
                       Return True
                   End If
               End If
           End If


           '--- get the URL of the video you want to embed
           'e.g.: http://www.youtube.com/watch?v=x-zz32eQ8K8&feature=youtu.be

           sVideoPath = gsGetDBValue(moPortalInfo.oClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & lDocumentID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

           If sVideoPath.Contains("youtube") = True Then
               ' "youtube" is tested first, and the ID is everything after the last "v=":
               ' ".../watch?v=abc123" gives "abc123".
               sYouTubePart = sVideoPath.Substring(sVideoPath.LastIndexOf("v=") + 2)
           ElseIf sVideoPath.Contains("youtu.be") = True Then
               sYouTubePart = sVideoPath.Substring(sVideoPath.LastIndexOf("/") + 1)
               If sYouTubePart.Contains("?") = True Then
                   sYouTubePart = sYouTubePart.Substring(0, sYouTubePart.IndexOf("?"))
               End If
           Else
               ' Any other path renders nothing.
               Return True
           End If


           '---set width and height if not empty

		If Not String.IsNullOrEmpty(sSize) Then
               ' Size "640x360" overrides both Width and Height with 640 and 360; "640" alone
               ' replaces only the width.
               sWidth = sSize.Split("x"c)(0)
               If sSize.Split("x"c).Length > 1 Then sHeight = sSize.Split("x"c)(1)
           End If

           'create Youtube-URL
           sVideoURL = "//www.youtube$1.com/embed/" & sYouTubePart
           If bExtendedPrivacy = True Then
               sVideoURL = sVideoURL.Replace("$1", "-nocookie")
           Else
               sVideoURL = sVideoURL.Replace("$1", "")
           End If


           '--- hide RelatedVideos
           If bPromotedVideos = False Then sVideoURL = sVideoURL & "?rel=0"


           '--- generate HTML-Output
           osHTML.bAppend("<iframe id=""" & sElementName & """ ")

           ' Height and width are always written, even when empty.
           osHTML.bAppend(" height=""" & sHeight & """ ")
           osHTML.bAppend(" width=""" & sWidth & """ ")
           osHTML.bAppend(" frameborder=""0"" ")
           osHTML.bAppend(" allowfullscreen ")
           osHTML.bAppend(" src=""" & sVideoURL & """> ")
           osHTML.bAppend("</iframe>")

           Return True

       End Function

	''' <summary>
	''' Stores "-1" as the ExtendedPrivacy property when a new element is inserted, before any
	''' property is edited.
	''' </summary>
	Public Overrides Function bOnInsertNewElement(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean
		EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ExtendedPrivacy", "-1")

		Return True
	End Function
End Class
