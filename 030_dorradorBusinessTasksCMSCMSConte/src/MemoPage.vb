''' <summary>
''' Builds the HTML TEXTAREA for one memo content item from its tdCMSTextAreas row joined to its
''' site-type field template. The control's name is derived from InternalName and NameIndividual.
''' Its initial value comes from ValueField, read from the CMS info, or else from ValueFix. The tag
''' is then assembled from size, tab index, format and script settings. Permission comment markers
''' from the CMS info wrap the whole control, choosing New or Change by whether the value is empty,
''' and wrap the disabled attribute as the read-only part. Errors are rethrown as wfAppException
''' naming the content ID, and the recordset is closed in Finally on every path.
''' </summary>
Public Class MemoPage
    Implements CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        '
        ' Modul: ContentMemoPage
        ' ----------------------
        '
        ' Content-Typ für Memo

        '
        ' Variabledefinitionen
        '
		Dim sContentName As String
		Dim sContentNameIndividual As String

		' Variablen
        Dim sMemoCols As String
        Dim sMemoRows As String

		' Objektvariablen
		Dim oCMSInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo
		Dim oContents As Sys.Data.Recordset = Nothing

		Dim sValue As String
        Dim sFormatID As String

        Dim sValueFix As String
		Dim sValueField As String

        Dim sExtension As String
		Dim sContentNameToStore As String

		Dim sScript As String
		Dim sScriptInclude As String
		Dim sTabIndex As String

		' Initialisierung
		sContentName = ""
		sMemoCols = ""
		sMemoRows = ""
		sFormatID = ""
		sValueField = ""
		sValue = ""
		sExtension = ""
		sValueFix = ""
		sContentNameIndividual = ""
		sContentNameToStore = ""
		sScriptInclude = ""
		sScript = ""
		sTabIndex = ""

		Try
			oCMSInfo = CType(oInfo, FrontendApp.CMS.ASPCMS.ASPCMSInfo)

			oContents = Sys.Data.DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tdCMSTextAreas left outer join tdCMSSiteTypeFields on tdCMSTextAreas.SiteTypeFieldID=tdCMSSiteTypeFields.SiteTypeFieldID", "ContentID=" & CStr(lContentID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			If Not oContents.EOF Then
				sContentName = oContents.Fields("InternalName").sValue
				sMemoCols = oContents.Fields("MemoCols").sValue
				sMemoRows = oContents.Fields("MemoRows").sValue
				sFormatID = oContents.Fields("FormatID").sValue 'Immer eine Formatvorlage in einer Feldvorlage abgelegt
				sValueField = oContents.Fields("ValueField").sValue

				sExtension = oContents.Fields("InternalNameExtensionStatus").sValue
				sValueFix = oContents.Fields("ValueFix").sValue
				sContentNameIndividual = oContents.Fields("NameIndividual").sValue

				sScript = oContents.Fields("Script").sValue
				sScriptInclude = oContents.Fields("ScriptInclude").sValue
				sTabIndex = oContents.Fields("TabIndex").sValue
			End If

			' Permission markers always use the original InternalName, even when the displayed
			' name is changed below.
			sContentNameToStore = sContentName 'Store InternalName (mandatory)

			'Change name if NameIndividual is given
			If sContentNameIndividual <> "" Then
				' An "@Internal@" placeholder in InternalName is replaced by the individual name,
				' so "Memo_@Internal@" with "Notes" gives "Memo_Notes". Without the placeholder,
				' the individual name replaces the whole name.
				If (Sys.Tools.StringFunctions.InStr(0, sContentName, "@Internal@", True) > 0) Then
					sContentName = Sys.Tools.StringFunctions.Replace(sContentName, "@Internal@", sContentNameIndividual, True)
				Else
					sContentName = sContentNameIndividual
				End If
			End If

			'Verarbeitung des Value-Feldes
			If (sValueField <> "") Then
				' Each UserAttribute placeholder is replaced by the tail of the content name that
				' Mid returns from position 9, or from position 19 for 2010.
				If (Sys.Tools.StringFunctions.InStr(0, sValueField, "@UserAttribute,1000@", True) > 0) Then
					sValueField = Sys.Tools.StringFunctions.Replace(sValueField, "@UserAttribute,1000@", Sys.Tools.StringFunctions.Mid(sContentName, 9), True)
				End If

				If (Sys.Tools.StringFunctions.InStr(0, sValueField, "@UserAttribute,2010@", True) > 0) Then
					sValueField = Sys.Tools.StringFunctions.Replace(sValueField, "@UserAttribute,2010@", Sys.Tools.StringFunctions.Mid(sContentName, 19), True)
				End If

				' Only a ValueField of exactly "@InternalName@" reads the raw "Temp"+name value.
				' Any other field is treated as a delimited key whose inner part, taken by Mid
				' from position 2 with two fewer characters, names a CMS info property whose value
				' is converted to plain text.
				If (sValueField = "@InternalName@") Then 'Old Internal Name value read from storage (special: nothing else)
					sValue = oCMSInfo.oCMSInfos.sProp("Temp" & sContentName, "")
				Else
					sValue = FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsConvert2Plain(oCMSInfo.oCMSInfos.sProp(Sys.Tools.StringFunctions.Mid(sValueField, 2, Sys.Tools.StringFunctions.Len(sValueField) - 2), ""))
				End If
			Else
				sValue = sValueFix
			End If

			Dim oLink As New Sys.Tools.FastString

			' New markers are used for an empty value and Change markers for a filled one, and the
			' closing markers below repeat the same test.
			If sContentNameToStore <> "" Then
				If sValue = "" Then
					oLink.bAppend(oCMSInfo.wfCommentPermissionNewStart(sContentNameToStore))
				Else
					oLink.bAppend(oCMSInfo.wfCommentPermissionChangeStart(sContentNameToStore))
				End If
			End If

			'
			' TEXTAREA-Tag zusammensetzen
			'
			oLink.bAppend("<TEXTAREA ")

			' With an extension status, the status value is appended to both ID and NAME, so the
			' markup changes with the status; that is why the no-cache flag is set.
			If (sExtension <> "") Then
				If (sContentName <> "") Then
					oLink.bAppend(" ID=""" & sContentName & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsStatusGetValue(oCMSInfo, Sys.Tools.DataTypeFunctions.glCInt(sExtension), True, True) & """ ")
					oLink.bAppend(" NAME=""" & sContentName & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsStatusGetValue(oCMSInfo, Sys.Tools.DataTypeFunctions.glCInt(sExtension), True, True) & """ ")
					oCMSInfo.oCMSInfos.Prop("TEMPNoCache" & CStr(lContentID)) = -1 'Attention: never read nor write from cache, but: rewrite
				End If
			Else
				If sContentName <> "" Then
					oLink.bAppend(" ID=""" & sContentName & """ ")
					oLink.bAppend(" NAME=""" & sContentName & """ ")
				End If
			End If

			If (sMemoCols <> "") Then
				oLink.bAppend(" COLS=""" & sMemoCols & """ ")
			End If

			If (sMemoRows <> "") Then
				oLink.bAppend(" ROWS=""" & sMemoRows & """ ")
			End If

			'Edit:Edit
			If sTabIndex <> "" Then
				oLink.bAppend(" tabindex=""" & sTabIndex & """")
			End If

			If (sFormatID <> "") Then
				' CInt on a FormatID that is not numeric throws, which ends in the wfAppException
				' below.
				oLink.bAppend(oCMSInfo.oFormat.sGetFormat(oCMSInfo, CInt(sFormatID)))
			End If

			'Edit:Show
			If sContentNameToStore <> "" Then
				oLink.bAppend(oCMSInfo.wfCommentPermissionReadOnlyStart(sContentNameToStore))
				oLink.bAppend(" disabled ")
				oLink.bAppend(oCMSInfo.wfCommentPermissionReadOnlyEnd(sContentNameToStore))
			End If

			' Script text goes inside the opening tag before its closing ">", so it acts as extra
			' attributes.
			oLink.bAppend(" " & sScript & " " & Sys.Tools.StringFunctions.vbCrLf())

			oLink.bAppend(">" & Sys.Tools.StringFunctions.vbCrLf())

			' Line breaks in the value are rewritten to wfRealCrLf before being written as the
			' textarea's content.
			sValue = Sys.Tools.StringFunctions.Replace(sValue, Sys.Tools.StringFunctions.vbCrLf(), oCMSInfo.wfRealCrLf, True)
			oLink.bAppend(sValue)

			oLink.bAppend("</TEXTAREA>" & Sys.Tools.StringFunctions.vbCrLf())

			If sContentNameToStore <> "" Then
				If sValue = "" Then
					oLink.bAppend(oCMSInfo.wfCommentPermissionNewEnd(sContentNameToStore))
				Else
					oLink.bAppend(oCMSInfo.wfCommentPermissionChangeEnd(sContentNameToStore))
				End If
			End If

			'Scripts evt. einbinden
			If sScriptInclude <> "" Then
				FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gbAddScriptInclude(oCMSInfo, sScriptInclude)
			End If
			gsGetContent = oLink.sString
		Catch oExcept As System.Exception
			gsGetContent = ""
			Throw New Sys.Tools.wfAppException("Fehler bei Content Memo (" & lContentID & "):" & oExcept.Message)
		Finally
			' oContents starts as Nothing, so Close runs only when the recordset was actually
			' opened.
			If oContents IsNot Nothing Then
				oContents.Close()
			End If
		End Try


    End Function

    Private Sub Class_Terminate_Renamed()

    End Sub


End Class 
