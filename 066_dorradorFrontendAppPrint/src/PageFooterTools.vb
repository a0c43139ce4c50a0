' Builds the default page footer as an HTML table with one row whose cell count, alignment,
' vertical alignment, font, font size and cell texts all come from Print_PageFooter_* general
' properties.
Imports dorrador.Sys
Imports dorrador.FrontendSystem
Public Class PageFooterTools

	Public Shared Function gsGetDefaultPageFooterHTML(ByVal oClientInfo As Sys.Data.ClientInfo) As String
		Dim oFS As New Sys.Tools.FastString
		Dim sTable As String
		Dim sTD As String
		Dim sTDClass As String
		Dim sWidth As String
		Dim sStyle As String
		Dim lPrintCounter As Int32
		Dim lRows As Int32
		Dim sText As String
		Dim lCols As Int32
		Dim iWidth As Int32
		Dim sFont As String
		Dim sFontSize As String
		Dim sVAlign As String
		sWidth = ""
		oFS.bAppend("<table style=""width:100%;height:100%"">" & Sys.Tools.StringFunctions.vbCrLf)
		lCols = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Print_PageFooter_Columns", Nothing, 0, 0)
		sTD = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Print_PageFooter_Align", Nothing, 0, 0)
		sVAlign = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Print_PageFooter_VAlign", Nothing, 0, 0)
		sFont = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Print_PageFooter_Font", Nothing, 0, 0)
		sFontSize = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Print_PageFooter_FontSize", Nothing, 0, 0)

		sStyle = "font-family:" & sFont & ";font-size:" & sFontSize & ";"
		' Equal widths are set only for more than one column. For 3 columns, 100 / 3 = 33.33 is
		' turned into 33 by glCInt, giving width="33%".
		If lCols > 1 Then
			iWidth = Sys.Tools.DataTypeFunctions.glCInt(100 / lCols)
			sWidth = " width=""" & iWidth & "%"" "
		End If
		oFS.bAppend("<tr valign=""" & sVAlign & """>" & Sys.Tools.StringFunctions.vbCrLf)
		' Texts are read as Print_PageFooter_Text1 through Print_PageFooter_Text<lCols>. A column
		' count of 0 or less produces an empty row.
		For lPrintCounter = 1 To lCols
			sText = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Print_PageFooter_Text" & lPrintCounter, Nothing, 0, 0)
			'<br>
			sText = Sys.Tools.StringFunctions.Replace(sText, dorrador.Sys.Tools.StringFunctions.vbCrLf, "<br>", True)
			oFS.bAppend("<td align=""" & sTD & """ style=""" & sStyle & """ " & sWidth & " >" & sText & "</td>")
		Next lPrintCounter
		oFS.bAppend("</tr>" & dorrador.Sys.Tools.StringFunctions.vbCrLf)
		oFS.bAppend("</table>" & dorrador.Sys.Tools.StringFunctions.vbCrLf)
		gsGetDefaultPageFooterHTML = oFS.sString
	End Function
End Class
