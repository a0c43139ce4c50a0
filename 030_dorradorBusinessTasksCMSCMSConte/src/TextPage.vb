' Returns the HTML of a text content item: the memo stored for the content ID in the visitor's
' language or, when that memo is empty and the internal language differs, the memo in the internal
' language. A nonzero format ID from the first lookup adds format attributes to each DIV tag.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendControls.AspControls
Imports dorrador.FrontendSystem.AspTools

Public Class TextPage
	Implements dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

	Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent

		Dim lFormatID As Integer
		Dim sContent As String = String.Empty
		Dim oSF As FastString = New FastString()
		Dim rs As FastRecordset
		Dim oCMSInfo As ASPCMSInfo

		lFormatID = 0
		rs = Nothing
		Try

			oCMSInfo = DirectCast(oInfo, ASPCMSInfo)

			rs = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, _
			"Memo,FormatID", "tdCMSMemos", "ContentID=" & lContentID _
			& " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage), "", "", wfEnumDataSources.wfDataSourceData)

			If Not rs.EOF Then
				sContent = rs(0).sValue
				lFormatID = rs(1).lValue
			End If

			rs.Close()

			' Only the memo is fetched here. lFormatID keeps the value from the first query, so it
			' stays 0 when no row existed for the display language.
			If String.IsNullOrEmpty(sContent) AndAlso oCMSInfo.sLanguage <> oCMSInfo.sLanguageInternal Then

				sContent = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Memo", "tdCMSMemos", "ContentID=" & lContentID _
				& " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal), "", wfEnumDataSources.wfDataSourceData)

			End If

			If lFormatID <> 0 Then
				sContent = StringFunctions.Replace(sContent, "<DIV", "<DIV " & oCMSInfo.oFormat.sGetFormat(oCMSInfo, lFormatID), True)
			End If

			oSF.bAppend(sContent)

			Return oSF.sString

		Catch ex As Exception
			' Any failure, including a failed cast of oInfo, is rethrown with the content ID in
			' the message.
			Throw New wfAppException("Fehler bei Content Text (" & lContentID & "):" & ex.Message)
		End Try
	End Function

	Private Sub Class_Terminate_Renamed()
	End Sub

End Class
