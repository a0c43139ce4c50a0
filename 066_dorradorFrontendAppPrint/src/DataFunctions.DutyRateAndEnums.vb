' Resolves a DutyRateNumber for a product or variant through an ordered chain of database lookups,
' counts the text length inside STRONG tags of an HTML string, and declares the mode enum that
' Print uses as its print type. The lookup returns at the first non-empty value, so the order of
' the queries sets which source wins.
Imports dorrador.BusinessTools.BaseProductUnits
Imports dorrador.FrontendSystem
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.SalesOrders

Partial Public Class DataFunctions

#Region "privateFunctions"
	''' <summary>
	''' Tries the most specific source first: for a variant above zero, the country plus variant in
	''' tdDutyRateNumbers, then the country group plus variant, then the variant's own value in
	''' tdProductVariants. After that it tries the product with VariantID = 0 by country, then by
	''' country group, then tdProducts. Group lookups are skipped when sCountryGroup is empty, and
	''' "" comes back when nothing matches.
	''' </summary>
	Private Function msGetDutyRateNumber(ByVal sCountry As String, ByVal lProductID As Int32, ByVal lVariantID As Int32, sCountryGroup As String) As String
		'sCountry kann als Parameter nicht mehr ID lauten, sonst funktioniert die Eneuerung der Zolltarif am 30.05.06 nicht mehr.
		Dim sDRN As String = ""
		If lVariantID > 0 Then
			sDRN = gsGetDBValue(moClientInfo, "DutyRateNumber", "tdDutyRateNumbers", "CountryID=" & gs2Sql(sCountry) & " AND VariantID = " & lVariantID, , PublicEnums.wfEnumDataSources.wfDataSourceData)
			If Not String.IsNullOrEmpty(sDRN) Then Return sDRN
			If Not String.IsNullOrEmpty(sCountryGroup) Then
				sDRN = gsGetDBValue(moClientInfo, "DutyRateNumber", "tdDutyRateNumbers", "CountryGroupName=" & gs2Sql(sCountryGroup) & " AND VariantID = " & lVariantID, , PublicEnums.wfEnumDataSources.wfDataSourceData)
				If Not String.IsNullOrEmpty(sDRN) Then Return sDRN
			End If
			sDRN = gsGetDBValue(moClientInfo, "DutyRateNumber", "tdProductVariants", "VariantID=" & lVariantID, , PublicEnums.wfEnumDataSources.wfDataSourceData)
			If Not String.IsNullOrEmpty(sDRN) Then Return sDRN
		End If
		sDRN = gsGetDBValue(moClientInfo, "DutyRateNumber", "tdDutyRateNumbers", "CountryID=" & gs2Sql(sCountry) & " AND VariantID = 0 AND ProductID=" & lProductID, , PublicEnums.wfEnumDataSources.wfDataSourceData)
		If Not String.IsNullOrEmpty(sDRN) Then Return sDRN
		If Not String.IsNullOrEmpty(sCountryGroup) Then
			sDRN = gsGetDBValue(moClientInfo, "DutyRateNumber", "tdDutyRateNumbers", "CountryGroupName=" & gs2Sql(sCountryGroup) & " AND VariantID = 0 AND ProductID=" & lProductID, , PublicEnums.wfEnumDataSources.wfDataSourceData)
			If Not String.IsNullOrEmpty(sDRN) Then Return sDRN
		End If
		sDRN = gsGetDBValue(moClientInfo, "DutyRateNumber", "tdProducts", "ProductID=" & lProductID, , PublicEnums.wfEnumDataSources.wfDataSourceData)
		If Not String.IsNullOrEmpty(sDRN) Then Return sDRN
		Return ""
	End Function
	''' <summary>
	''' Adds up the lengths of the text inside each &lt;STRONG&gt;…&lt;/STRONG&gt; pair after
	''' msCutHTMLFromText strips nested markup. An opening tag with no closing tag ends the scan.
	''' </summary>
	Private Function mlGetBoldChars(ByVal sText As String) As Int32
		Dim lPos As Int32 = 0
		Dim lPosEnd As Int32 = 0
		Dim lLenStrong As Int32
		Dim sStrong As String = ""
		Dim lLen As Int32 = 0
		lPos = InStr(1, sText, ("<STRONG>"))
		lPosEnd = 0
		If lPos > 0 Then
			Do
				lPos = InStr(lPosEnd, sText, ("<STRONG>"))
				If lPos = 0 Then Exit Do
				lPosEnd = InStr(lPos, sText, ("</STRONG>"))
				If lPosEnd > 0 Then
					' The 8 is the length of "<STRONG>". With an opening tag at 2 and its closing
					' tag at 12, the inner text starts at 10 and is 12 - 2 - 8 = 2 characters
					' long.
					lLenStrong = lPosEnd - lPos - 8
					If lLenStrong < 0 Then lLenStrong = 0
					sStrong = msCutHTMLFromText(Mid(sText, lPos + 8, lLenStrong))
					lLen += Len(sStrong)
					lPos = lPosEnd
				Else
					Exit Do
				End If
			Loop
		End If
		Return lLen
	End Function

#End Region
#Region "TypeDefs"

#End Region

	Public Enum wfDesignModeEnum
		Order = 0
		Report = 1
		DataView = 2
		Reminder = 3
		''' <summary>
		''' Objects shares value 0 with Order, and wfDesignMode shares value 1 with Report, so each
		''' pair compares equal.
		''' </summary>
		Objects = Order
		wfDesignMode = Report
	End Enum

	Private Enum wfEnOderDataType
		Sales = 1
		Purchase = 2
	End Enum
End Class
