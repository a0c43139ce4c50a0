' Holds one print job's report id, form id and print type in a lazily created DynamicObject and
' renders it to HTML. Callers run gbNew first to fill those values, may set sReportParamsXML, and
' then call fsHTML. Until gbNew runs, the properties read 0, which for the print type is Order.
Imports dorrador.FrontendApp.SalesOrders
Imports dorrador.FrontendSystem
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTools.ProductUnits
Imports dorrador.FrontendApp.Print.DataFunctions
Imports dorrador.FrontendApp.SalesTools
Imports dorrador.BusinessTools.BaseProductUnits
Imports dorrador.BusinessTools.BaseFinancialRateCalculations
Imports dorrador.DataConnect.Interfaces
Imports dorrador.BusinessTools.BaseObject

Public Class Print
#Region "Member Variables"
	Private moDynamic As Tools.DynamicObject
	Private moClientinfo As ClientInfo
#End Region
#Region "Constructors and Destructors"
#End Region
#Region "Properties"
	Public ReadOnly Property oMember() As Tools.DynamicObject
		Get
			If moDynamic Is Nothing Then moDynamic = New Tools.DynamicObject
			Return moDynamic
		End Get
	End Property
	''' <summary>
	''' Parameters passed on to the report through the client value "ReportParams" when fsHTML runs.
	''' An empty value leaves any stored parameters as they are.
	''' </summary>
	Public sReportParamsXML As String

#End Region
#Region "Public Functions"
	'lFormID=0 -> wenn der Report benötigt wird (Report) - eine PrintID gibt es nicht
	Public Function gbNew(ByVal oClientInfo As ClientInfo, ByVal lID As Int32, Optional ByVal lFormID As Int32 = Nothing, Optional ByVal lPrintType As wfDesignModeEnum = DataFunctions.wfDesignModeEnum.Report) As Boolean
		mbClear()
		oMember.Prop("ReportID") = (lID)
		oMember.Prop("PrintType") = (lPrintType)
		If (lPrintType = wfDesignModeEnum.Report Or lPrintType = wfDesignModeEnum.DataView) And lFormID = Nothing Then
			lFormID = DataMethods.glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & lID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
		End If
		oMember.Prop("FormID") = (lFormID)
		gbNew = True
	End Function

	Public ReadOnly Property lID() As Int32
		Get
			Return oMember.lProp("ReportID", 0)
		End Get
	End Property

	Public ReadOnly Property lFormID() As Int32
		Get
			Return oMember.lProp("FormID", 0)
		End Get
	End Property

	Public ReadOnly Property lPrintType() As wfDesignModeEnum
		Get
			Return oMember.lProp("PrintType", 0)
		End Get
	End Property

	''' <summary>
	''' The client info is stored before mbSetReportParams runs, because that method writes the
	''' parameters through moClientinfo. The HTML is then produced by gfsGetOrderHTML from this
	''' object's id, form and type.
	''' </summary>
	Public Function fsHTML(ByVal oClientinfo As ClientInfo) As FastString
		Dim oPrint As Print
		Dim oResponse As New FastString
		Me.moClientinfo = oClientinfo
		Me.mbSetReportParams()
		oPrint = Me
		oResponse.bAppend(gfsGetOrderHTML(moClientinfo, oPrint.lID, oPrint.lFormID, oPrint.lPrintType, False, 100).sString)
		Return oResponse
	End Function

#End Region
#Region "Private Functions"
	Private Function mbClear() As Boolean

		If Not moDynamic Is Nothing Then
			moDynamic.gbClear()
		End If

		Return True
	End Function
	''' <summary>
	''' Returns False without touching client values when no XML was set.
	''' </summary>
	Private Function mbSetReportParams() As Boolean
		If sReportParamsXML <> "" Then
			mbSetReportParams = ClientValues.gbSetClientValue(moClientinfo, "ReportParams", sReportParamsXML)
		End If
	End Function
#End Region
End Class
