' Prepares the data behind a print run and offers two helpers around it. gsCreateInsertFromDB
' turns the rows of a table into INSERT statements. The gbInit overloads chain down to one full
' version, which loads the data source into instance fields shared with the rest of the class.
' Depending on the source type, that data is a sales or purchase order, reminder header and body
' recordsets, or a custom report body. For orders it also merges the configured footer texts.
' mbCheckPageBreak needs gbInit to have run first, because its error logging uses the moClientInfo
' that gbInit sets.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.FrontendApp.AspTools
Imports dorrador.FrontendApp.AspDataView
Imports dorrador.FrontendApp.AspReports
Imports dorrador.Sys.xml
Imports dorrador.Sys.UI.String
Imports dorrador.BusinessTasks.Tools.ProductUnits
Imports dorrador.BusinessTasks.Numbers

Partial Public Class DataFunctions

    ' For SalesOrderData

    ' For PurchaseOrderData

    ' general form properties

    ' general properties for report-modes

    ' other properties

    Public Shared Function gsCreateInsertFromDB(ByVal oClientInfo As ClientInfo, ByVal sTableName As String, ByVal sClause As String, ByVal chkNullToString As Boolean, ByVal chkWithDBName As Boolean) As String
        Dim lPos As Integer
        Dim sSqlStr As String
        Dim oRS As Recordset
        Dim sVerIns As String
        ' sInsert holds one statement per row; the function's own result collects them all.
        Dim sInsert As String = ""
        Dim sFields As String = ""

        Try

            ' An empty sClause selects the whole table; for example, sClause "ID=5" adds " WHERE
            ' ID=5".
            sSqlStr = "Select * from " & sTableName & IIf(sClause <> "", " WHERE " & sClause, "")
            oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSqlStr)
            ' The column list is built once from the recordset's field names, in recordset order.
            ' The value loop below uses the same order, so each value lines up with its column.
            sFields = sFields & oRS.Fields.Item(0).Name
            For lPos = 1 To oRS.Fields.Count - 1
                sFields = sFields & "," & oRS.Fields.Item(lPos).Name
            Next lPos

            ' One INSERT is produced per row. If no row matches, the function's result is never
            ' assigned and stays Nothing.
            While Not oRS.EOF
                sVerIns = ""

                For lPos = 0 To oRS.Fields.Count - 1
                    ' Only text and string columns go through gsStr2Sql for quoting. Every other
                    ' type is written unquoted through gsCStr.
                    If oRS.Fields.Item(lPos).Type = DataTypeFunctions.wfEnumDataTypes.wfText Or oRS.Fields.Item(lPos).Type = DataTypeFunctions.wfEnumDataTypes.wfString Then
                        ' string
                        If mbCheckISNull(oRS.Fields.Item(lPos)) = True Then
                            ' chkNullToString affects string columns only: a null becomes ''
                            ' instead of NULL. Non-string nulls below are always written as NULL.
                            sVerIns = sVerIns & IIf(StringFunctions.Len(sVerIns) > 0, ",", "") & IIf(chkNullToString, "''", "NULL")
                        Else
                            sVerIns = sVerIns & IIf(StringFunctions.Len(sVerIns) > 0, ",", "") & Data.DataTools.gsStr2Sql(oRS.Fields.Item(lPos).sValue)
                        End If
                    Else
                        ' wert
                        If mbCheckISNull(oRS.Fields.Item(lPos)) = True Then
                            sVerIns = sVerIns & IIf(StringFunctions.Len(sVerIns) > 0, ",", "") & "NULL"
                        Else
                            sVerIns = sVerIns & IIf(StringFunctions.Len(sVerIns) > 0, ",", "") & DataTypeFunctions.gsCStr(oRS.Fields.Item(lPos).Value)
                        End If
                    End If

                Next lPos

                ' For fields "A,B" and values "1,'x'" this gives "INSERT T (A,B) VALUES ( 1,'x'
                ' )", with no INTO keyword.
                sInsert = "INSERT " & sTableName & " (" & sFields & ") VALUES ( " & sVerIns & " )"

                ' Each statement is followed by CRLF, so a non-empty result ends with a line
                ' break.
                gsCreateInsertFromDB = gsCreateInsertFromDB & sInsert & StringFunctions.vbCrLf()
                oRS.MoveNext()
            End While

            oRS.Close()

        Catch ex As Exception
            ' The error is logged with the function name and then rethrown to the caller.
            oClientInfo.LogSysEvent("Error in gsCreateInsertFromDB:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A field counts as null only when its Value is DBNull.
    ''' </summary>
    Private Shared Function mbCheckISNull(ByRef oField As Sys.Data.Field) As Boolean
        mbCheckISNull = DataTypeFunctions.IsDBNull(oField.Value)
    End Function

    ''' <summary>
    ''' The gbInit overloads each fill in one more default and call the next one. The defaults are
    ''' preview False, form 0 and batch 0.
    ''' </summary>
    Public Function gbInit(ByVal oClientInfo As ClientInfo, ByVal sDataSourceType As String, _
                           ByVal lDataSourceID As Integer, Optional ByVal oColParams As Collection = Nothing) As Boolean

        Return gbInit(oClientInfo, sDataSourceType, lDataSourceID, oColParams, False)

    End Function

    ''' <summary>
    ''' Passes form ID 0 on to the next overload.
    ''' </summary>
    Public Function gbInit(ByVal oClientInfo As ClientInfo, ByVal sDataSourceType As String, _
                           ByVal lDataSourceID As Integer, ByVal oColParams As Collection, ByVal bPreview As Boolean) As Boolean

        Return gbInit(oClientInfo, sDataSourceType, lDataSourceID, oColParams, bPreview, 0)

    End Function

    ''' <summary>
    ''' Passes batch data ID 0 on to the full overload.
    ''' </summary>
    Public Function gbInit(ByVal oClientInfo As ClientInfo, ByVal sDataSourceType As String, _
                           ByVal lDataSourceID As Integer, ByVal oColParams As Collection, _
                           ByVal bPreview As Boolean, ByVal lFormID As Integer) As Boolean

        Return gbInit(oClientInfo, sDataSourceType, lDataSourceID, oColParams, bPreview, lFormID, 0)

    End Function

    ''' <summary>
    ''' Returns True only when it reaches the end. It returns False through the early exits: a
    ''' failing report body read, a missing body recordset, or an empty body for custom reports.
    ''' Those exits also skip the shared settings made at the end. Other exceptions are logged and
    ''' rethrown.
    ''' </summary>
    Public Function gbInit(ByVal oClientInfo As ClientInfo, ByVal sDataSourceType As String, _
                           ByVal lDataSourceID As Integer, ByVal oColParams As Collection, _
                           ByVal bPreview As Boolean, ByVal lFormID As Integer, ByVal lBatchDataID As Integer) As Boolean


        Dim sReportName As String
        Dim sClassName As String
        Dim sBusPackage As String
        Dim sRemoteServerName As String
        Dim lReportFormID As Integer
        Dim sWhereClause As String = ""

        Dim sSQL As String

        ' oVarColl reads and writes the per-client values that carry report parameters between
        ' calls.
        Dim oVarColl As ClientValues = New ClientValues

        Try
            ' The source type is stored before any loading, so it is set even if a later step
            ' fails.
            gsDataSourceType = sDataSourceType

            Dim lDataViewID As Integer
            Dim lMemberID As Integer

            Select Case sDataSourceType
                ' SmartReports loads nothing here; only the common settings at the end are
                ' applied.
                Case "SmartReports"

                Case "Sales", "SalesOrders"

                    ' These tool, order and info objects are instance fields that other members of
                    ' the class use.
                    oSalesOrderTools = New BusinessTasks.Sales.Orders.SalesOrderTools
                    oSalesOrder = New BusinessTasks.Sales.Orders.SalesOrder()
                    oSalesInfo = New FrontendApp.AspSalesTools.SalesOrderInfo

                    If mbDebug Then
                        oClientInfo.LogSysEvent("OrderLoad_Start")
                    End If

                    oSalesOrder.gbLoad(oClientInfo, lDataSourceID, False)

                    ' An order without a country gets the general "Country" property, using the
                    ' given default when that property is not set.
                    If oSalesOrder.oMember.sProp("SACountry", "") = "" Then oSalesOrder.oMember.Prop("SACountry") = GeneralProperties.gvntGetGeneralProperty(oClientInfo, "Country", "D", 0, 0)

                    ' Two after-events are raised: one with the order itself, one with ID, order,
                    ' form and preview. Handlers can change the order, so the order type and
                    ' position count are read only afterwards.
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "LoadSalesOrder", lDataSourceID, oSalesOrder)
                    Dim oParams As New DynamicObject
                    oParams.Prop("OrderID") = lDataSourceID
                    oParams.Prop("Order") = oSalesOrder
                    oParams.Prop("FormID") = lFormID
                    oParams.Prop("Preview") = bPreview
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspPrint", "LoadSalesOrder", "", oParams)
                    lOrderType = oSalesOrder.oMember.lProp("OrderType", 0)

                    ' oDynOrderMember is shared by the sales and purchase paths. Footer and
                    ' currency code can then work without knowing which order type was loaded.
                    oDynOrderMember = oSalesOrder.oMember ' use that property for dynamic member access

                    ' The count is taken before internal positions are flagged below, so it still
                    ' includes them.
                    lOrderPosCount = oSalesOrder.Positions.lCount()

                    lOrderDataType = wfEnOderDataType.Sales

                    ' The currency sign is looked up by the order's CurrUnit; it is empty when no
                    ' currency row matches.
                    sCurrencySign = Data.DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" & oDynOrderMember.sProp("CurrUnit", "").gs2Sql(), "", wfEnumDataSources.wfDataSourceData)


                    For Each oSalesOrderPos As BusinessTasks.Sales.Orders.SalesOrderPos In oSalesOrder.Positions

                        ' Internal positions are only flagged PosDeleted. Nothing is removed, so
                        ' the collection is not changed while the For Each runs.
                        If oSalesOrderPos.oMember.bProp("IsInternalPos", False) = True Then
                            oSalesOrderPos.oMember.Prop("PosDeleted") = True
                        End If

                    Next

                ' Mirrors the sales path for purchase orders, with the same event pair and the
                ' same flagging of internal positions.
                Case "Purchase", "PurchaseOrders"

                    oPurchaseOrderTools = New BusinessTasks.Purchase.Orders.PurchaseOrderTools
                    oPurchaseOrder = New BusinessTasks.Purchase.Orders.PurchaseOrder()
                    oPurchaseInfo = New FrontendApp.AspPurchaseTools.PurchaseOrderInfo

                    ' Loads the purchase order by the data source ID before any of its properties
                    ' are read.
                    oPurchaseOrder.gbLoad(oClientInfo, lDataSourceID, False)

                    If oPurchaseOrder.oMember.sProp("SACountry", "") = "" Then oPurchaseOrder.oMember.Prop("SACountry") = GeneralProperties.gvntGetGeneralProperty(oClientInfo, "Country", "D", 0, 0)

                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "LoadPurchaseOrder", lDataSourceID, oPurchaseOrder)
                    Dim oParams As New DynamicObject
                    oParams.Prop("OrderID") = lDataSourceID
                    oParams.Prop("Order") = oPurchaseOrder
                    oParams.Prop("FormID") = lFormID
                    oParams.Prop("Preview") = bPreview
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspPrint", "LoadPurchaseOrder", "", oParams)
                    lOrderType = oPurchaseOrder.oMember.lProp("OrderType", 0)

                    oDynOrderMember = oPurchaseOrder.oMember ' use that property for dynamic member access

                    lOrderPosCount = oPurchaseOrder.Positions.lCount()

                    lOrderDataType = wfEnOderDataType.Purchase

                    ' oPurchaseOrder.oMember is the same object as oDynOrderMember here, so either
                    ' gives the same CurrUnit.
                    sCurrencySign = Data.DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" & oPurchaseOrder.oMember.sProp("CurrUnit", "").gs2Sql(), "", wfEnumDataSources.wfDataSourceData)

                    For Each oPurchaseOrderPos As BusinessTasks.Purchase.Orders.PurchaseOrderPos In oPurchaseOrder.Positions

                        If oPurchaseOrderPos.oMember.bProp("IsInternalPos", False) = True Then
                            oPurchaseOrderPos.oMember.Prop("PosDeleted") = True
                        End If

                    Next

                Case "Reminder"

                    ' The mode is set to Reminder so the rest of the class reads the reminder
                    ' recordsets.
                    glDataSourceMode = wfDesignModeEnum.Reminder

                    Dim lReminderID As Integer = lDataSourceID

                    ' Header
                    sSQL = "SELECT tdReminderBatches.ProcessDate, tdReminderBatches.UserName, tdCustomers.CustomerNumber, " & _
                    "c.ContactNumber, tdReminderResults.LevelID, Name1, Name2, a.Street, " & _
                    "Street2, a.Country, a.PostalCode, a.City, " & _
                    "ISNULL(c.FormOfAddress,a.FormOfAddress) AS FormOfAddress, tdReminderTexts.GeneralFormOfAddress, Title, Prolog, Epilog, " & _
                    "tdReminderResults.CurrUnit, tdReminderResults.SumInvoiced-tdReminderResults.SumPayed AS Remainder, tdReminderResults.SumInterest, tdReminderResults.ReminderFee, " & _
                    "tdReminderResults.SumInvoiced-tdReminderResults.SumPayed+tdReminderResults.SumInterest+tdReminderResults.ReminderFee AS RemainderComplete, a.Language, " & _
                    "tdReminderConditions.InterestRate,  tdReminderBatches.ProcessDate + tdReminderLevels.PaymentPeriod AS ReminderDueDate,  tdReminderBatches.IncomingPaymentsDate, " & _
                    "tdReminderResults.ReminderID, c.ContactName  FROM tdReminderResults INNER JOIN tdReminderBatches ON tdReminderResults.BatchID=tdReminderBatches.BatchID  " & _
                    "INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderResults.CustomerID  INNER JOIN tdAddresses a ON a.AddressID=tdCustomers.AddressID " & _
                    " LEFT JOIN tdReminderTexts ON (tdReminderTexts.LevelID=tdReminderResults.LevelID AND tdReminderTexts.Language=a.Language) " & _
                    "LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResults.LevelID  LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition  " & _
                     "LEFT JOIN tdContacts c ON c.ContactID=tdReminderResults.ContactID " & _
                    "WHERE tdReminderResults.ReminderID=" & lReminderID

                    ' The header query returns one row for the reminder ID. Remainder is invoiced
                    ' minus paid, and RemainderComplete adds interest and fee: invoiced 100, paid
                    ' 30, interest 2, fee 5 gives 70 and 77. The due date is ProcessDate plus the
                    ' level's PaymentPeriod. The contact's form of address wins over the address's
                    ' one. Texts are joined by level and the address language.
                    moHeaderRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

                    ' Body
                    sSQL = "SELECT CONVERT(VARCHAR, tdReminderResultsPos.ReminderLevel) AS ReminderLevel, tdReminderResultsPos.DueDate, tdReminderResultsPos.InterestDays, tdReminderResultsPos.Invoiced, tdReminderResultsPos.Payed, tdReminderResultsPos.OpenItemNr, tdReminderResultsPos.DocumentDate, tdReminderResultsPos.Invoiced-tdReminderResultsPos.Payed AS Balance, tdReminderResultsPos.Interest, tdReminderResultsPos.DocumentNr, tdReminderConditions.InterestRate as InterestRatePos  ,tdReminderResultsPos.ReminderID, tdReminderResultsPos.OpenItemID, tdReminderResultsPos.OpenItemSubID" & _
                    " FROM tdReminderResultsPos LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResultsPos.ReminderLevel " & _
                    " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " & _
                    " WHERE ReminderID=" & lReminderID & " AND (tdReminderResultsPos.Payed<>0 OR tdReminderResultsPos.Invoiced<>0 OR tdReminderResultsPos.Interest<>0) " & _
                    " ORDER BY tdReminderResultsPos.ReminderLevel DESC, tdReminderResultsPos.DueDate, OpenItemNr, tdReminderResultsPos.DocumentDate"

                    ' The body keeps only positions with a nonzero paid, invoiced or interest
                    ' amount. They are ordered by level descending, then due date, item number and
                    ' document date. Balance is Invoiced minus Payed.
                    moBodyRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

                    ' Save variables
                    Dim oParams As New DynamicObject
                    oParams.Prop("HeaderRS") = moHeaderRs
                    oParams.Prop("BodyRS") = moBodyRs
                    oParams.Prop("ReminderID") = lReminderID

                    ' A before-event lets handlers replace either recordset through oParams. Both
                    ' are read back afterwards, so any replacement is what gets printed.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "Reminder", DataTypeFunctions.gsCStr(lReminderID), oParams)

                    moBodyRs = CType(oParams.oProp("BodyRS", Nothing), Recordset)
                    moHeaderRs = CType(oParams.oProp("HeaderRS", Nothing), Recordset)

                    ' An empty body leaves lOrderPosCount unchanged. Unlike the custom report
                    ' path, the reminder path does not exit early and still returns True.
                    If Not moBodyRs.EOF Then lOrderPosCount = moBodyRs.RecordCount

                Case Else

                    ' The report's stored DataSourceType picks the branch below; it is 0 when no
                    ' report row matches.
                    glDataSourceMode = DataMethods.glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", ("ReportID=" & DataTypeFunctions.gsCStr(lDataSourceID)), 0, wfEnumDataSources.wfDataSourceData)

                    glReportID = lDataSourceID

                    Select Case glDataSourceMode

                        Case wfDesignModeEnum.Report
                            'Report from any OrderData and any databyPos

                            sReportName = DataMethods.gsGetDBValue(oClientInfo, "ReportingPage", "tdCustomReports", ("ReportID=" & DataTypeFunctions.gsCStr(lDataSourceID)), "", wfEnumDataSources.wfDataSourceData)
                            ' The package, class and remote name all come from tsReportingPage,
                            ' keyed by the report's ReportingPage name.
                            sBusPackage = DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName=" & sReportName.gs2Sql, "", wfEnumDataSources.wfDataSourceData)
                            sClassName = DataMethods.gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName=" & sReportName.gs2Sql, "", wfEnumDataSources.wfDataSourceData)
                            sRemoteServerName = DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", "ReportingName=" & sReportName.gs2Sql, "", wfEnumDataSources.wfDataSourceData)

                            ' With no package configured, the standard report class is used.
                            If sBusPackage = "" Then
                                sBusPackage = "wfRptStandard"
                                sClassName = "dorrador.BusinessTasks.Reporting.Standard.StdReport"
                            Else
                                ' A configured remote full name replaces the class name as it
                                ' stands.
                                If sRemoteServerName <> "" Then
                                    ' remote app server
                                    sClassName = sRemoteServerName
                                Else
                                    ' A package whose name starts with "wfrpt" (any case)
                                    ' loses those five characters, so package "wfRptSales"
                                    ' with class "X" resolves to
                                    ' "dorrador.BusinessTasks.Reporting.Sales.X". Other names
                                    ' are used whole, such as
                                    ' "dorrador.BusinessTasks.Reporting.MyPkg.X".
                                    If StringFunctions.LCase(StringFunctions.Left(sBusPackage, 5)) = "wfrpt" Then
                                        sClassName = "dorrador.BusinessTasks.Reporting." & StringFunctions.Mid(sBusPackage, 6) & "." & sClassName
                                    Else
                                        sClassName = "dorrador.BusinessTasks.Reporting." & sBusPackage & "." & sClassName
                                    End If

                                End If
                            End If

                            ' The component is created from package and class name and cast to
                            ' IRptInterface. A failed creation or cast falls into the outer
                            ' handler.
                            moDataComponent = CType(BasicFunctions.CreateObject(sBusPackage, sClassName), wfIRptInterface.IRptInterface)

                            ' Get the needed data from the report engine

                            If Not oColParams Is Nothing Then
                                ' Caller-supplied parameters come from the "Params" item. If that
                                ' item is empty, the problem is logged and a fixed products-list
                                ' parameter set is used.
                                sWhereClause = CType(oColParams.Item("Params"), String)
                                If sWhereClause = "" Then
                                    oClientInfo.LogSysEvent("wfPrintVarTools.DataFunctions.gbInit:" & " bad report params")
                                    sWhereClause = "<DlgParams><REPORT>ProductsList</REPORT><FilterClause></FilterClause><cboOrder>ProductNumber</cboOrder></DlgParams>"
                                End If
                            Else

                                Dim osReportClause As String
                                Dim oReportParams As DynamicObject

                                oReportParams = New DynamicObject

                                sWhereClause = ""
                                ' A batch-specific client value wins over the general one. For
                                ' example, lBatchDataID 12 reads the key "ReportParams_12" first,
                                ' then "ReportParams".
                                If lBatchDataID <> 0 Then
                                    sWhereClause = DataTypeFunctions.gsCStr(oVarColl.gvntGetClientValue(oClientInfo, "ReportParams_" & lBatchDataID, ""))
                                End If
                                If sWhereClause = "" Then
                                    sWhereClause = DataTypeFunctions.gsCStr(oVarColl.gvntGetClientValue(oClientInfo, "ReportParams", ""))
                                End If

                                ' Only when no stored parameters exist, the ReportClause
                                ' before-event runs with the report name. Handlers can then supply
                                ' parameters, and the result is saved as "ReportParams", even if
                                ' it is empty, for later calls from the same client.
                                If sWhereClause = "" Then
                                    osReportClause = "<DlgParams><REPORT>" & sReportName & "</REPORT></DlgParams>"

                                    oReportParams.Prop("ReportParams") = ""

                                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "ReportClause", osReportClause, oReportParams)

                                    sWhereClause = oReportParams.sProp("ReportParams", "")
                                    oReportParams = Nothing
                                    oVarColl.gbSetClientValue(oClientInfo, "ReportParams", sWhereClause)
                                Else
                                    ' takeover params from the active "reportings-part"
                                    ' and dont fire event in this case, its done by active report
                                End If

                                ' This is the last fallback, so the report component always
                                ' receives a non-empty parameter string.
                                If sWhereClause = "" Then sWhereClause = "<DlgParams><REPORT>ProductsList</REPORT><FilterClause></FilterClause></DlgParams>"


                            End If

                            Try
                                ' Any exception while reading the body returns False at once,
                                ' without logging or rethrowing as the outer handler would.
                                moBodyRs = moDataComponent.grsGetRptBody(oClientInfo, sWhereClause, -1)
                            Catch ex As Exception
                                ' Das durchblättern der Recordsets funktioniert öfters nicht
                                gbInit = False
                                Exit Function
                            End Try

                            ' Rewinds to the first record when there are rows; the count is set
                            ' even when it is zero.
                            If Not moBodyRs Is Nothing Then
                                If moBodyRs.RecordCount > 0 Then
                                    moBodyRs.MoveFirst()
                                End If
                                lOrderPosCount = moBodyRs.RecordCount
                            End If

                            ' Keeps the parameters that were actually used for the body.
                            msReportParams = sWhereClause

                        Case wfDesignModeEnum.DataView
                            'DataView as DataSource

                            lDataViewID = DataMethods.glGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", ("ReportID=" & DataTypeFunctions.gsCStr(lDataSourceID)), 0, wfEnumDataSources.wfDataSourceData)
                            ' The report's form and that form's body member (MemberTypeID 99, the
                            ' same type that mbCheckPageBreak treats as body) choose what the data
                            ' view returns.
                            lReportFormID = DataMethods.glGetDBValue(oClientInfo, "FormID", "tdCustomReports", ("ReportID=" & DataTypeFunctions.gsCStr(lDataSourceID)), 0, wfEnumDataSources.wfDataSourceData)
                            lMemberID = DataMethods.glGetDBValue(oClientInfo, "tdPrintFormMembers.MemberID", "tdPrintFormMembers,tdPrintFormsSettings", " tdPrintFormMembers.MemberID=tdPrintFormsSettings.MemberID  And FormID=" & DataTypeFunctions.gsCStr(lReportFormID) & " And MemberTypeID=99 ", 0, wfEnumDataSources.wfDataSourceData)

                            ' In preview, the data view is capped at mlMaxRsPreviewRows rows.
                            If Not bPreview Then
                                moBodyRs = ToolFunctions.grsGetDataViewData(oClientInfo, lDataViewID, lMemberID)
                            Else
                                moBodyRs = ToolFunctions.grsGetDataViewData(oClientInfo, lDataViewID, lMemberID, mlMaxRsPreviewRows)
                            End If

                        ' For other modes the caller passes the recordset in the "Recordset" item.
                        ' Without oColParams, moBodyRs keeps its current value.
                        Case Else
                            If Not oColParams Is Nothing Then
                                moBodyRs = CType(oColParams.Item("Recordset"), Recordset)

                            End If
                    End Select

                    ' A missing or empty body ends the call with False before the events and the
                    ' shared settings below.
                    If moBodyRs Is Nothing Then
                        Exit Function
                    Else
                        ' Für die Wiederholung:
                        If Not moBodyRs.EOF Then
                            lOrderPosCount = moBodyRs.RecordCount
                        Else
                            Exit Function
                        End If
                    End If

                    Dim oParams As New DynamicObject
                    oParams.Prop("ReportID") = glReportID
                    oParams.Prop("ColParam") = oColParams
                    oParams.Prop("Params") = sWhereClause

                    ' The ReportData after-event can set ReportLanguage in oParams;
                    ' msReportLanguage is empty when no handler sets it.
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "ReportData", "", oParams)

                    msReportLanguage = oParams.sProp("ReportLanguage", "")

            End Select


            ' Footer texts are merged only for the order types, the only paths that set
            ' oDynOrderMember.
            If sDataSourceType = "Sales" OrElse sDataSourceType = "SalesOrders" OrElse sDataSourceType = "Purchase" OrElse sDataSourceType = "PurchaseOrders" Then

                Dim sFooterTextPre As String = ""
                Dim sFooterText As String = ""

                '########################################

                ' Footer: Vorangestellt
                Dim sSqlFilter As String = "FormID=" & lFormID & " AND LanguageID=" & oDynOrderMember.sProp("Language", "").gs2Sql()

                ' A footer for the order's division is looked up first, filtered by form and the
                ' order's language. The lookup for DivisionNr=0 below is used only when that
                ' result is empty.
                sFooterTextPre = Data.DataMethods.gsGetDBValue(oClientInfo, "AddFooterTextPre", "tdPrintFormDocuments", sSqlFilter.gsClauseAnd("DivisionNr=" & oDynOrderMember.lProp("DivisionNr", 0)), "", wfEnumDataSources.wfDataSourceData)

                If sFooterTextPre.bIsNullOrEmpty Then
                    ' Check Footer for all divisions
                    sFooterTextPre = Data.DataMethods.gsGetDBValue(oClientInfo, "AddFooterTextPre", "tdPrintFormDocuments", sSqlFilter.gsClauseAnd("DivisionNr=0"), "", wfEnumDataSources.wfDataSourceData)
                End If

                ' Footer: Nachgestellt
                sFooterText = Data.DataMethods.gsGetDBValue(oClientInfo, "AddFooterText", "tdPrintFormDocuments", sSqlFilter.gsClauseAnd("DivisionNr=" & oDynOrderMember.lProp("DivisionNr", 0)), "", wfEnumDataSources.wfDataSourceData)

                ' Same division-first lookup for the text placed after the footer.
                If sFooterText.bIsNullOrEmpty Then
                    ' Check Footer for all divisions
                    sFooterText = Data.DataMethods.gsGetDBValue(oClientInfo, "AddFooterText", "tdPrintFormDocuments", sSqlFilter.gsClauseAnd("DivisionNr=0"), "", wfEnumDataSources.wfDataSourceData)
                End If

                ' Zu Text vorstellen
                If sFooterTextPre <> "" Then

                    ' The pre text goes in front, with CRLF only when a footer already exists. Pre
                    ' "A" and old "B" give "A", CRLF, "B"; with an empty old footer the result is
                    ' just "A".
                    Dim sFooterOld As String = oDynOrderMember.sProp("FooterText", "")

                    If sFooterOld <> "" Then
                        sFooterTextPre = sFooterTextPre & StringFunctions.vbCrLf()
                    End If

                    oDynOrderMember.Prop("FooterText") = sFooterTextPre & sFooterOld

                End If

                ' Zu Text nachstellen
                If sFooterText <> "" Then

                    ' FooterText is read again here, so it already includes the prepended text.
                    ' "A", CRLF, "B" plus "C" becomes "A", CRLF, "B", CRLF, "C".
                    Dim sFooterOld As String = oDynOrderMember.sProp("FooterText", "")

                    If sFooterOld <> "" Then
                        sFooterOld = sFooterOld & StringFunctions.vbCrLf()
                    End If

                    oDynOrderMember.Prop("FooterText") = sFooterOld & sFooterText

                End If

            End If

            ' These shared settings are made only on paths that reach the end; the early exits
            ' above leave them unset.
            moClientInfo = oClientInfo 'referring to the clients clientlogon info
            msCurrentDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False) 'referring to clients database

            ' SSL is forced when the ForceDocumentsSSL option equals "true" in any letter case.
            msWebPageRoot = Data.SysOptions.sWebRootName(StringFunctions.LCase(Data.SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true", oClientInfo.sAppName)

            'setting form settings
            mnPageCounter = 1

            ' The task permission decides mbDecodeSQL for this print run.
            mbDecodeSQL = Permissions.gbCheckTaskPermission(oClientInfo, "SQL-Druckausgabe", "")

            gbInit = True

        Catch ex As Exception
            ' Logs the error and rethrows it to the caller.
            oClientInfo.LogSysEvent("Error in Sys.Print.gbInit:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Returns True when the current page size has reached its limit. When mbUseAutoPB is off, the
    ''' result is never assigned and stays False. The body member (type 99) subtracts the footer
    ''' height, or the rest height for the last position, from the form height. Other members always
    ''' use the rest height.
    ''' </summary>
    Private Function mbCheckPageBreak(ByRef sFormID As String, ByRef nMemberTypeID As Integer) As Boolean
        'checking, if there must be pagebreaks
        Try
            'only if automatic pagebreak options true, parse the pagebreaks
            If mbUseAutoPB Then
                Select Case nMemberTypeID
                    Case 99 'body element
                        'only for body member, lookup if there must be a pagebreak
                        Debug.Print("------------------->" & mnCurrPageSize & "," & (myVal(msFormHeight) - mnGetCurrFooterHeight(sFormID)))
                        ' mbLastPosition picks the height to subtract. The footer height applies
                        ' before the last position, the rest height at the last one.
                        Select Case mbLastPosition
                            Case False
                                ' Form height 1000, footer 100 and current size 950 give 950 < 900
                                ' False, so a break is reported.
                                If mnCurrPageSize + 0 < myVal(msFormHeight) - mnGetCurrFooterHeight(sFormID) Then
                                    mbCheckPageBreak = False
                                Else
                                    mbCheckPageBreak = True
                                    ' The body case resets only the rest height and leaves
                                    ' mnCurrPageSize as it is, unlike the other member types
                                    ' below.
                                    mnCurrPageRestHeight = 0
                                End If
                            Case True
                                If mnCurrPageSize + 0 < myVal(msFormHeight) - mnGetCurrPageRestHeight(sFormID) Then
                                    mbCheckPageBreak = False
                                Else
                                    mbCheckPageBreak = True
                                    mnCurrPageRestHeight = 0
                                End If
                        End Select
                    Case Else
                        'automatic pagebreaks only for body member
                        'lookup if there must be a pagebreak
                        If mnCurrPageSize + 0 < myVal(msFormHeight) - mnGetCurrPageRestHeight(sFormID) Then
                            mbCheckPageBreak = False
                        Else
                            mbCheckPageBreak = True
                            ' For non-body members a break also resets the running page size to 0.
                            mnCurrPageSize = 0
                            mnCurrPageRestHeight = 0
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Uses moClientInfo, which gbInit sets, so gbInit must have run before this method.
            moClientInfo.LogSysEvent("Error in mbCheckPageBreak:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex
        End Try

    End Function


End Class
