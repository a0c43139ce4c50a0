' Answers a system after-event by appending the smart reports linked to an entity to two
' semicolon-separated lists carried in the event's DynamicObject. Desc receives report
' descriptions and Data receives matching "SmartReportPrint_<ReportID>" commands, so entries line
' up by position. The Type property picks which menu flag filters the linked reports.
Imports dorrador.Sys
Imports dorrador.Sys.Data

Public Class EntityMethodEvent
	Implements dorrador.Sys.Main.ISysEvents2

	Public Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter
		Dim oDyn As Tools.DynamicObject = CType(oParam, Tools.DynamicObject)
		Dim sDesc As String = oDyn.sProp("Desc", "")
		Dim sData As String = oDyn.sProp("Data", "")
		Dim lType As Int32 = oDyn.lProp("Type", 0)
		Dim sEntityName As String = oDyn.sProp("EntityName", "")
		' Without an entity name there is nothing to join on, so the lists are left untouched.
		If String.IsNullOrEmpty(sEntityName) Then Exit Sub
		Dim sWhere As String = String.Empty
		Select Case lType
			Case -1
				sWhere = "c.ShowInContextMenu=-1"
			Case 0
				sWhere = "c.ShowInDataMenu=-1"
			Case 1
				sWhere = "c.ShowInInfoMenu=-1"
			' Any other type gets the always-false filter 1=2, so no rows are read and both lists
			' come back unchanged.
			Case Else
				sWhere = "1=2"
		End Select
		Dim oRS As FastRecordset = DataMethods.gfrsGetFastRecordsetCache(oClientInfo, "r.ReportID, r.ReportDesc", "tdSmartReports r INNER JOIN tdSmartReportAppCalls c on c.ReportID=r.reportID and c.EntityName=" & gs2Sql(sEntityName), sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
		Do While Not oRS.EOF
			' A separator is added only when the list already has content that does not end in
			' ";". This lets the handler extend lists filled by earlier subscribers without
			' producing doubled or leading semicolons.
			If Not String.IsNullOrEmpty(sDesc) AndAlso Not sDesc.EndsWith(";") Then sDesc &= ";"
			If Not String.IsNullOrEmpty(sData) AndAlso Not sData.EndsWith(";") Then sData &= ";"
			sDesc &= oRS.Item(1).sValue
			sData = sData & "SmartReportPrint_" & oRS.Item(0).sValue
			oRS.MoveNext()
		Loop
		oRS.Close()
		oDyn.Prop("Data") = sData
		oDyn.Prop("Desc") = sDesc
	End Sub

	Public Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
	End Sub

	Public Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo
	End Sub
End Class
