' Renders an HTML5 video element for the document selected by the "DocumentID" portal parameter.
' This happens only when the document's stored DocumentPath ends in .mp4, .webm or .ogg. The
' extension read from that path decides both whether anything is drawn and the source MIME type.
' The playable URL comes from gsGetDocumentPortalPath, and the boolean element properties map
' one-to-one to the controls, loop, muted and autoplay attributes.
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.WebPortal.Base
Imports dorrador.Sys.Data

Public Class FormDocVideo
    Inherits WPElement

    Public Overrides Function bDraw(ByVal osHTML As FastString) As Boolean
        Dim sName As String, sCaption As String
        Dim lDocumentID As Integer
        Dim bShowControls As Boolean, bAutoPlay As Boolean, bLoop As Boolean, bMuted As Boolean
        Dim bCenter As Boolean, bWithBR As Boolean
        Dim sPath As String = ""
        Dim sVideoPath As String, sVideoType As String, sCSSClass As String
        Dim oFormProps As DynamicObject
        Dim sSupportedVideoFormats As String = ""

        If bReadProps() = False Then Return False

        '---Check for ElementID (eg. for Form Instance)
        lDocumentID = glGetWebPortalParam(moPortalInfo, "DocumentID")
        If lDocumentID = 0 Then Return True

        sPath = gsGetDBValue(moPortalInfo.oClientInfo, "DocumentPath", "tddocuments", "DocumentID=" & lDocumentID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)

        'the Videoelement supports the following video-formats: .mp4, .webm, .ogg
        'in case of other formats => do NOT deliver anything
        sPath = sPath.ToLower().Trim()
        sSupportedVideoFormats = ".mp4 .webm .ogg"

        ' The path has already been lowercased and trimmed, so ".MP4" matches too; a path with no
        ' dot renders nothing.
        If sPath.LastIndexOf("."c) < 0 Then Return True
        ' The extension keeps its dot: "clips/intro.mp4" gives ".mp4". The split produces an
        ' exact-match list, so a dot only in a folder name yields text containing a slash that
        ' matches no entry.
        sVideoType = sPath.Substring(sPath.LastIndexOf("."c))

        'we only want to display supported videos; the rest is ignored (invisible)
        If Array.IndexOf(sSupportedVideoFormats.Split(" "c), sVideoType) < 0 Then
            Return True
        End If


        '--- get values from element property
        With oProps
            bShowControls = .bProp("Controls", False)
            bAutoPlay = .bProp("AutoPlay", False)
            bLoop = .bProp("Loop", False)
            bMuted = .bProp("Muted", False)
            bWithBR = .bProp("WithBR", False)
            sCSSClass = .sProp("WPFormatMainExt")
            If String.IsNullOrEmpty(sCSSClass) Then sCSSClass = .sProp("ClassMain")
        End With


        '---Load Video
        Dim bUseSSL As Boolean = False
        ' With absolute links enabled, the portal's SSL flag is used and the URL is not requested
        ' fully qualified.
        Dim bUseFullyQualifiedURL As Boolean = True

        If moPortalInfo.bUseAbsoluteLinks Then
            bUseSSL = moPortalInfo.bSSL
            bUseFullyQualifiedURL = False
        End If

        sVideoPath = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bUseSSL, lDocumentID,
                                        False, "", "", "", bUseFullyQualifiedURL)

        'only write htmltags, when there is a videopath
        If String.IsNullOrEmpty(sVideoPath) = False Then
            osHTML.bAppend("<video id=""" & sElementName & """ ")
            If Not String.IsNullOrEmpty(sCSSClass) Then osHTML.bAppend(" class=""" & sCSSClass & """ ")
            If bShowControls Then osHTML.bAppend(" controls ")
            If bLoop Then osHTML.bAppend(" loop ")
            If bMuted Then osHTML.bAppend(" muted ")
            If bAutoPlay Then osHTML.bAppend(" autoplay ")
            osHTML.bAppend(">")
            ' The MIME type drops the leading dot, so ".webm" becomes "video/webm".
            osHTML.bAppend("<source src=""" & sVideoPath & """ type=""video/" & sVideoType.Substring(1) & """ >")
            osHTML.bAppend("</video>")
        End If

        ' The line break is written even when no video path was resolved.
        If bWithBR Then
            osHTML.bAppend("<BR>")
        End If

        Return True

    End Function
End Class
