' Picks the printer for a print form and hands JavaScript back to the client that makes that
' printer the Windows default through the WScript.Network ActiveX object. msGetPrinterPath walks a
' fallback chain in tdPrintFormPrinters from the most specific entry to the default entries. Every
' result passes through a system after-event, so subscribers can change the final path. The
' "PrintForm" after-event resolves the path on the server, while the "PrintFormDirect"
' before-event returns script that asks the server for it.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class PrintFormPrinter
	Implements ISysEvents

	Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter
		If sEventName = "PrintForm" Then
			Dim sCurrentUser As String = oClientInfo.oClientProperties.sCurrentUser
			Dim sPrintFormPrintPath As String
			sCurrentUser = oClientInfo.oClientProperties.sCurrentUser
			sPrintFormPrintPath = msGetPrinterPath(oClientInfo, 0, sCurrentUser)

			' Backslashes are doubled because the path is embedded in a single-quoted JavaScript
			' string. \\srv\p becomes \\\\srv\\p in the script, which the browser reads back as
			' \\srv\p.
			sPrintFormPrintPath = Replace(sPrintFormPrintPath, "\", "\\", True)
			Dim sMyJavaScriptCode As String
			sMyJavaScriptCode = "try " & vbCrLf & _
					"{ " & vbCrLf & _
					"       var oWshNetwork=new ActiveXObject('WScript.Network');" & vbCrLf & _
					"       oWshNetwork.SetDefaultPrinter('" & sPrintFormPrintPath & "');" & vbCrLf & _
					"} " & vbCrLf & _
					"catch(e) {}"
			sMsg = sMyJavaScriptCode
		End If
	End Sub

	''' <summary>
	''' The returned script reads sFormID from the client page and asks the server for the path. A
	''' reply of ";" alone means no printer, and otherwise the first character of the reply is cut
	''' off before the printer is set.
	''' </summary>
	Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
		'D.h. es wird hier "Druck Direkt" ausgeführt!!!
		If sEventName = "PrintFormDirect" Then
			Dim sCurrentUser As String = oClientInfo.oClientProperties.sCurrentUser
			Dim sMyJavaScriptCode As String
			sMyJavaScriptCode = "try " & vbCrLf & _
					"{ " & vbCrLf & _
					"    var sURL = '" & oClientInfo.sWebPageRoot & "/ie50/system/printvariants/printformprinters/printformprintersdetailsprocess.aspx?Cmd=GetPrinterPath' + " & vbCrLf & _
					"               '&FormID=' + sFormID;" & vbCrLf & _
					"    var sPrinterPath=gsCallServerMethod(sURL,'');" & vbCrLf & _
					"    if (sPrinterPath!=';')" & vbCrLf & _
					"    { " & vbCrLf & _
					"       sPrinterPath = sPrinterPath.substr(1);  " & vbCrLf & _
					"       var oWshNetwork=new ActiveXObject('WScript.Network');" & vbCrLf & _
					"       oWshNetwork.SetDefaultPrinter(sPrinterPath);" & vbCrLf & _
					"    } " & vbCrLf & _
					"} " & vbCrLf & _
					"catch(e) {}"
			sMsg = sMyJavaScriptCode
		End If
	End Sub

	Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo
	End Sub

	''' <summary>
	''' An empty sUser means the current user, and FormID -1 means the client value
	''' CurrentPrintForm. An exact match on form and user wins first. For form 0 it then tries the
	''' user's groups and the default row (UserName '*' with empty UserGroups). For any other form
	''' it tries the form by group, then the form default, then the same three form-0 lookups. The
	''' result is "" when nothing matches.
	''' </summary>
	Public Shared Function msGetPrinterPath(ByVal oClientInfo As ClientInfo, ByVal lFormID As Int32, Optional ByVal sUser As String = "") As String
		msGetPrinterPath = ""
		Dim sPrinterPath As String = ""
		Dim sPrinterPathName As String = ""
		Dim sFrom As String
		Dim sUserGroups As String
		Dim I As Int32
		Dim oRS As Recordset
		Dim sArrUG() As String
		Dim sSearchUG As String = ""
		'Wenn kein User mitgegeben ist, dann den aktuell angemeldeten User nehmen
		If sUser = "" Then
			sUser = oClientInfo.oClientProperties.sCurrentUser
		End If
		'Wenn die aktuelle PrintFormID benötigt wird, dann die Variable lesen ("CurrentPrintForm")
		If lFormID = -1 Then
			lFormID = ClientValues.glGetClientValue(oClientInfo, "CurrentPrintForm")
		End If

		'Datenbestand ohne Berücksichtigung der UserGroups lesen
		'Jetzt wird wirklich nach einem UserName gesucht
		sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=" & lFormID & " AND UserName=" & DataTools.gsStr2Sql(sUser))
		If sPrinterPath <> "" Then
			Return msGetPrinterPathBySysEvent(oClientInfo, lFormID, sUser, sPrinterPath)
		End If

		'Gruppen des Users lesen und nach Gruppen suchen in der tdPrintFormPrinters
		sUserGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser)
		' A group list of "Admin;Sales" becomes two escaped literals joined by a comma, and this
		' list fills the IN (...) filters below.
		sArrUG = Split(sUserGroups, ";")
		For I = 0 To sArrUG.Length - 1
			If sSearchUG <> "" Then
				sSearchUG = sSearchUG & ","
			End If
			sSearchUG = sSearchUG & DataTools.gsStr2Sql(sArrUG(I))
		Next

		sFrom = " WHERE FormID=" & lFormID & " AND UserGroups IN (" & sSearchUG & ")"

		'Default Nehmen, wenn bisher noch nichts gefunden wurde. 
		If lFormID = 0 Then
			'Nur nach User suchen
			sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=0 AND UserName=" & DataTools.gsStr2Sql(sUser))
			If sPrinterPath = "" Then
				sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=0  AND UserGroups IN (" & sSearchUG & ")")

			End If
			If sPrinterPath = "" Then
				sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=0 AND UserName='*' AND UserGroups='' ")
			End If
			Return msGetPrinterPathBySysEvent(oClientInfo, lFormID, sUser, sPrinterPath)
		Else
			sFrom = " WHERE FormID=" & lFormID & " AND UserGroups IN (" & sSearchUG & ")"

			oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT TOP 1 * FROM tdPrintFormPrinters " & sFrom)

			' With TOP 1 at most one row is read, so the first matching group entry supplies the
			' path.
			Do While Not oRS.EOF
				sPrinterPath = oRS.Item("PrinterPath").sValue
				oRS.MoveNext()
			Loop

			If sPrinterPath = "" Then
				'Default für PrintForm lesen
				sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=" & lFormID & " AND UserName='*' AND UserGroups='' ")
			End If

			If sPrinterPath = "" Then
				'Nur für den User lesen unabhängig von der FormID
				sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=0 AND UserName=" & DataTools.gsStr2Sql(sUser))
			End If
			If sPrinterPath = "" Then
				sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=0  AND UserGroups IN (" & sSearchUG & ")")
			End If
			If sPrinterPath = "" Then
				sPrinterPath = DataMethods.gsGetDBValue(oClientInfo, "PrinterPath", "tdPrintFormPrinters", "FormID=0 AND UserName='*' AND UserGroups='' ")
			End If
			Return msGetPrinterPathBySysEvent(oClientInfo, lFormID, sUser, sPrinterPath)
		End If

	End Function

	''' <summary>
	''' Raises the AspPrintPrintFormPrinter / GetPrinterPath after-event with the form, user and
	''' found path. Any subscriber may overwrite PrinterPath, and whatever value the object holds
	''' afterwards is returned.
	''' </summary>
	Private Shared Function msGetPrinterPathBySysEvent(ByVal oClientInfo As ClientInfo, ByVal lFormID As Int32, Optional ByVal sUser As String = "", Optional ByVal sPrinterPath As String = "") As String
		Dim oDYN As New DynamicObject
		oDYN.Prop("PrinterPath") = sPrinterPath
		oDYN.Prop("FormID") = lFormID
		oDYN.Prop("UserName") = sUser
		SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspPrintPrintFormPrinter", "GetPrinterPath", "", oDYN)
		Return oDYN.sProp("PrinterPath")
	End Function
End Class
