' Builds the document description used as a file or mail document name for a sales order, purchase
' order, custom report or reminder. A before-event and an after-event, each carrying a
' DynamicObject with CurrType, OrderID and DocumentDesc, let handlers replace the description, and
' the value they leave is read back. For sales and purchase orders, an empty description is built
' from a template in the general properties. Each $ token in the template is replaced with a value
' read from the order row or from related tables, passed through gsReplaceDocFileNameChars.
' Doubled and edge underscores left by empty values are then removed. Reminders use their own
' template from the reminder texts, and every branch falls back to a translated word when nothing
' else is produced.
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.FileTools
Imports System.Text.RegularExpressions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Partial Public Class ToolFunctions
    ''' <summary>
    ''' wfDBSh and wfCnDeffinition both resolve to wfDataSourceData; every lookup in the method
    ''' below goes through wfDBSh.
    ''' </summary>
    Private Const wfDBSh As dorrador.Sys.Data.PublicEnums.wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData
    Private Const wfWebDocuments As dorrador.Sys.Data.PublicEnums.wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDocuments
    Private Const wfRunningDatabase As dorrador.Sys.Data.PublicEnums.wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem
    Private Const wfCnDeffinition As dorrador.Sys.Data.PublicEnums.wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData

#Region "Documents"

    ''' <summary>
    ''' lOrderID is read as an OrderID for Sales/Purchase, a ReportID for Report and a ReminderID
    ''' for Reminder; sDocumentDesc is ByVal, so only the returned string carries the result.
    ''' </summary>
    Public Shared Function gsGetOrderDocumentDesc(oClientInfo As Sys.Data.ClientInfo, sCurrType As String, lOrderID As Integer, ByVal sDocumentDesc As String) As String

        Dim lAddressID As Integer
        Dim sAddressLanguage As String = ""
        Dim sOrderTypeDesc As String
        Dim sOrderNumber As String = ""
        ' Handlers of the before-event may preset DocumentDesc; a non-empty value makes the
        ' branches below skip their template.
        Dim oEvent As New dorrador.Sys.Tools.DynamicObject
        oEvent.Prop("CurrType") = sCurrType
        oEvent.Prop("OrderID") = lOrderID
        oEvent.Prop("DocumentDesc") = sDocumentDesc
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspPrintTools", "GetOrderDocumentDesc", "", oEvent)
        ' Only DocumentDesc is taken back from the event object; changes a handler makes to
        ' CurrType or OrderID are ignored.
        sDocumentDesc = oEvent.sProp("DocumentDesc")

        ' A type outside these cases matches no branch, so the description passes between the two
        ' events unchanged.
        Select Case sCurrType
            Case "Sales", "SalesOrders"

                ' Folding "SalesOrders" into "Sales" means after-event handlers only ever see the
                ' short type name for this branch.
                sCurrType = "Sales"
                ' Order number and address language are read even when a description was supplied,
                ' because the fallback below and the $7 translation use them.
                sOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "Ordernumber",
                 "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)

                sAddressLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language",
                         "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)

                lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID",
                 "tdSalesOrders", "OrderID=" & lOrderID, 0, wfDBSh)

                ' A description supplied by the caller or a before-handler is kept as is; tokens
                ' are filled only in the configured template.
                If sDocumentDesc = "" Then

                    ' Each token is checked with InStr before its lookup, so a template pays only
                    ' for the database reads it uses.
                    sDocumentDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesOrderMailDocumentName")

                    If InStr(sDocumentDesc, "$1") > 0 Then
                        sDocumentDesc = Replace(sDocumentDesc, "$1", gsReplaceDocFileNameChars(oClientInfo, sOrderNumber))
                    End If

                    If InStr(sDocumentDesc, "$2") > 0 Then
                        sOrderTypeDesc = DataMethods.gsGetDBValue(oClientInfo, "OrderTypeDesc", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$2", gsReplaceDocFileNameChars(oClientInfo, sOrderTypeDesc))
                    End If

                    If InStr(sDocumentDesc, "$3") > 0 Then
                        Dim sReference As String = DataMethods.gsGetDBValue(oClientInfo, "ReferenceText", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$3", gsReplaceDocFileNameChars(oClientInfo, sReference))
                    End If

                    ' Date tokens are replaced without a check because they need no lookup; $4 is
                    ' the four-digit year, $011 two digits, $5 and $6 zero-padded month and day,
                    ' so month 3 becomes "03". Single-digit tokens never touch $010–$018, since
                    ' those have a 0 right after the $.
                    sDocumentDesc = Replace(sDocumentDesc, "$4", Date.Today.Year)
                    sDocumentDesc = Replace(sDocumentDesc, "$011", Date.Today.ToString("yy"))
                    sDocumentDesc = Replace(sDocumentDesc, "$5", Date.Today.ToString("MM"))
                    sDocumentDesc = Replace(sDocumentDesc, "$6", Date.Today.ToString("dd"))

                    ' Unlike $2, $7 runs the order type through the dictionary into the order's
                    ' address language, so the name follows the recipient's language.
                    If InStr(sDocumentDesc, "$7") > 0 Then
                        sOrderTypeDesc = DataMethods.gsGetDBValue(oClientInfo, "OrderTypeDesc", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sOrderTypeDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, sOrderTypeDesc, sAddressLanguage)
                        sDocumentDesc = Replace(sDocumentDesc, "$7", gsReplaceDocFileNameChars(oClientInfo, sOrderTypeDesc))
                    End If

                    ' For sales orders $8 is the customer number; the purchase branch uses the
                    ' same token for the supplier number.
                    If InStr(sDocumentDesc, "$8") > 0 Then
                        Dim lCustomerNumber As String = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$8", gsReplaceDocFileNameChars(oClientInfo, lCustomerNumber))
                    End If

                    If InStr(sDocumentDesc, "$9") > 0 Then
                        Dim sDivisionNr As String = DataMethods.gsGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$9", gsReplaceDocFileNameChars(oClientInfo, sDivisionNr))
                    End If

                    ' The order stores only the division number, so a second lookup in tdDivisions
                    ' is needed to reach its initials.
                    If InStr(sDocumentDesc, "$010") > 0 Then
                        Dim sDivisionNr As String = DataMethods.gsGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        Dim sDivisionInitials As String = DataMethods.gsGetDBValue(oClientInfo, "DivisionInitials", "tdDivisions", "DivisionID=" & sDivisionNr.gs2Sql, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$010", gsReplaceDocFileNameChars(oClientInfo, sDivisionInitials))
                    End If

                    ' $012 gives the user's description from User.gsGetUserDesc, while $013
                    ' inserts the raw user name stored on the order.
                    If InStr(sDocumentDesc, "$012") > 0 Then
                        Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "Username", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        Dim sUserDesc As String = User.gsGetUserDesc(oClientInfo, sUserName)
                        sDocumentDesc = Replace(sDocumentDesc, "$012", gsReplaceDocFileNameChars(oClientInfo, sUserDesc))
                    End If

                    If InStr(sDocumentDesc, "$013") > 0 Then
                        Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "Username", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$013", gsReplaceDocFileNameChars(oClientInfo, sUserName))
                    End If

                    ' One ProjectID read serves both $014 and $015. An order without a project
                    ' yields 0, and both lookups then run against ProjectID=0.
                    If InStr(sDocumentDesc, "$014") > 0 Or InStr(sDocumentDesc, "$015") > 0 Then

                        Dim lProjectID As Integer = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdSalesOrders", "OrderID=" & lOrderID, 0, wfDBSh)

                        If InStr(sDocumentDesc, "$014") > 0 Then
                            Dim sProjectNumber As String = DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" & lProjectID, "", wfDBSh)
                            sDocumentDesc = Replace(sDocumentDesc, "$014", gsReplaceDocFileNameChars(oClientInfo, sProjectNumber))
                        End If

                        If InStr(sDocumentDesc, "$015") > 0 Then
                            Dim sMatchcode As String = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProjects", "ProjectID=" & lProjectID, "", wfDBSh)
                            sDocumentDesc = Replace(sDocumentDesc, "$015", gsReplaceDocFileNameChars(oClientInfo, sMatchcode))
                        End If

                    End If

                    ' Each pass replaces at most one attribute token, so up to five are handled.
                    ' If a token's attribute is not registered, it stays in place, and every later
                    ' pass matches it again.
                    For i = 1 To 5
                        If InStr(sDocumentDesc, "$016") > 0 Then
                            ' The lazy ".*?" stops at the first following $, so in
                            ' "A_$016_Color$_$016_Size$" the match is "$016_Color$" and not the
                            ' whole tail.
                            Dim sPattern As String = "\$016_.*?\$"
                            Dim oMatch As Match = System.Text.RegularExpressions.Regex.Match(sDocumentDesc, sPattern)
                            If oMatch.Success Then
                                ' Stripping the prefix and the closing $ leaves the attribute
                                ' name, e.g. "$016_Color$" gives "Color"; that value is read from
                                ' column Attr_Color.
                                Dim sAttributeName As String = oMatch.Value.Replace("$016_", "").Replace("$", "")
                                ' Entity 3000 marks sales orders here; a value is read only when
                                ' the attribute name is registered for that entity in
                                ' tdAttributeTargets.
                                If DataMethods.gbDBExists(oClientInfo, "AttributeName", "tdAttributeTargets", "AttributeName=" & sAttributeName.gs2Sql & " AND AttributeEntity=3000", wfDBSh) Then
                                    Dim sAttributeValue As String = DataMethods.gsGetDBValue(oClientInfo, "Attr_" & sAttributeName, "tdAttributeValues", "EntityID=3000 AND RecordID=" & lOrderID.ToString, "", wfDBSh)
                                    sDocumentDesc = Replace(sDocumentDesc, oMatch.Value, gsReplaceDocFileNameChars(oClientInfo, sAttributeValue))
                                End If
                            End If
                        End If
                    Next

                    If InStr(sDocumentDesc, "$017") > 0 Then
                        Dim sName1 As String = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$017", gsReplaceDocFileNameChars(oClientInfo, sName1))
                    End If

                    If InStr(sDocumentDesc, "$018") > 0 Then
                        ' $018 takes only the first two characters of the order's user name.
                        Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "Username", "tdSalesOrders", "OrderID=" & lOrderID, "", wfDBSh).gsLeft(2)
                        sDocumentDesc = Replace(sDocumentDesc, "$018", gsReplaceDocFileNameChars(oClientInfo, sUserName))
                    End If

                    'Doppelte Unterstriche in einzelnen Unterstrich umwandeln
                    While sDocumentDesc.Contains("__")
                        ' The loop is needed because a single Replace pass turns "___" into "__";
                        ' it repeats until no pair is left, e.g. "A____B" becomes "A_B".
                        sDocumentDesc = sDocumentDesc.Replace("__", "_")
                    End While
                    ' After the collapse, at most one underscore can sit at each end, so one trim
                    ' per side is enough, e.g. "_123_" gives "123".
                    If sDocumentDesc.StartsWith("_") Then
                        sDocumentDesc = sDocumentDesc.Substring(1)
                    End If
                    If sDocumentDesc.EndsWith("_") Then
                        sDocumentDesc = sDocumentDesc.Substring(0, sDocumentDesc.Length - 1)
                    End If

                End If

                ' Reached when the template is empty or resolved to nothing; the result is the
                ' translated word plus "_" and the order number, e.g. "Verkaufsbeleg_1001" in the
                ' source language.
                If sDocumentDesc = "" Then
                    sDocumentDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, "Verkaufsbeleg", sAddressLanguage) & "_" & sOrderNumber
                End If

            ' Mirrors the sales branch against tdPurchaseOrders, with the same tokens and cleanup.
            Case "Purchase", "PurchaseOrders"

                sCurrType = "Purchase"
                sOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "Ordernumber",
                 "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)

                sAddressLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language",
                         "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)

                lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID",
                 "tdPurchaseOrders", "OrderID=" & lOrderID, 0, wfDBSh)

                If sDocumentDesc = "" Then

                    ' The template comes from a separate general property, so sales and purchase
                    ' names can use different layouts.
                    sDocumentDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchaseOrderMailDocumentName")

                    If InStr(sDocumentDesc, "$1") > 0 Then
                        sDocumentDesc = Replace(sDocumentDesc, "$1", gsReplaceDocFileNameChars(oClientInfo, sOrderNumber))
                    End If

                    If InStr(sDocumentDesc, "$2") > 0 Then
                        sOrderTypeDesc = DataMethods.gsGetDBValue(oClientInfo, "OrderTypeDesc", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$2", gsReplaceDocFileNameChars(oClientInfo, sOrderTypeDesc))
                    End If

                    If InStr(sDocumentDesc, "$3") > 0 Then
                        Dim sReference As String = DataMethods.gsGetDBValue(oClientInfo, "ReferenceText", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$3", gsReplaceDocFileNameChars(oClientInfo, sReference))
                    End If

                    sDocumentDesc = Replace(sDocumentDesc, "$4", Date.Today.Year)
                    sDocumentDesc = Replace(sDocumentDesc, "$011", Date.Today.ToString("yy"))
                    sDocumentDesc = Replace(sDocumentDesc, "$5", Date.Today.ToString("MM"))
                    sDocumentDesc = Replace(sDocumentDesc, "$6", Date.Today.ToString("dd"))

                    If InStr(sDocumentDesc, "$7") > 0 Then
                        sOrderTypeDesc = DataMethods.gsGetDBValue(oClientInfo, "OrderTypeDesc", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sOrderTypeDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, sOrderTypeDesc, sAddressLanguage)
                        sDocumentDesc = Replace(sDocumentDesc, "$7", gsReplaceDocFileNameChars(oClientInfo, sOrderTypeDesc))
                    End If

                    If InStr(sDocumentDesc, "$8") > 0 Then
                        ' Here $8 is the supplier number of the purchase order.
                        Dim sSupplierNumber As String = DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$8", gsReplaceDocFileNameChars(oClientInfo, sSupplierNumber))
                    End If

                    If InStr(sDocumentDesc, "$9") > 0 Then
                        Dim sDivisionNr As String = DataMethods.gsGetDBValue(oClientInfo, "DivisionNr", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$9", gsReplaceDocFileNameChars(oClientInfo, sDivisionNr))
                    End If

                    If InStr(sDocumentDesc, "$010") > 0 Then
                        Dim sDivisionNr As String = DataMethods.gsGetDBValue(oClientInfo, "DivisionNr", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        Dim sDivisionInitials As String = DataMethods.gsGetDBValue(oClientInfo, "DivisionInitials", "tdDivisions", "DivisionID=" & sDivisionNr.gs2Sql, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$010", gsReplaceDocFileNameChars(oClientInfo, sDivisionInitials))
                    End If

                    If InStr(sDocumentDesc, "$012") > 0 Then
                        Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "Username", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        Dim sUserDesc As String = User.gsGetUserDesc(oClientInfo, sUserName)
                        sDocumentDesc = Replace(sDocumentDesc, "$012", gsReplaceDocFileNameChars(oClientInfo, sUserDesc))
                    End If

                    If InStr(sDocumentDesc, "$013") > 0 Then
                        Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "Username", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$013", gsReplaceDocFileNameChars(oClientInfo, sUserName))
                    End If

                    If InStr(sDocumentDesc, "$014") > 0 Or InStr(sDocumentDesc, "$015") > 0 Then

                        Dim lProjectID As Integer = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdPurchaseOrders", "OrderID=" & lOrderID, 0, wfDBSh)

                        If InStr(sDocumentDesc, "$014") > 0 Then
                            Dim sProjectNumber As String = DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" & lProjectID, "", wfDBSh)
                            sDocumentDesc = Replace(sDocumentDesc, "$014", gsReplaceDocFileNameChars(oClientInfo, sProjectNumber))
                        End If

                        If InStr(sDocumentDesc, "$015") > 0 Then
                            Dim sMatchcode As String = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProjects", "ProjectID=" & lProjectID, "", wfDBSh)
                            sDocumentDesc = Replace(sDocumentDesc, "$015", gsReplaceDocFileNameChars(oClientInfo, sMatchcode))
                        End If

                    End If

                    ' Unlike the sales branch, this runs once, so only the first $016 attribute
                    ' token is replaced for purchase orders.
                    If InStr(sDocumentDesc, "$016") > 0 Then
                        Dim sPattern As String = "\$016_.*?\$"
                        Dim oMatch As Match = System.Text.RegularExpressions.Regex.Match(sDocumentDesc, sPattern)
                        If oMatch.Success Then
                            Dim sAttributeName As String = oMatch.Value.Replace("$016_", "").Replace("$", "")
                            ' Purchase order attributes are looked up under entity 4000 rather
                            ' than 3000.
                            If DataMethods.gbDBExists(oClientInfo, "AttributeName", "tdAttributeTargets", "AttributeName=" & sAttributeName.gs2Sql & " AND AttributeEntity=4000", wfDBSh) Then
                                Dim sAttributeValue As String = DataMethods.gsGetDBValue(oClientInfo, "Attr_" & sAttributeName, "tdAttributeValues", "EntityID=4000 AND RecordID=" & lOrderID.ToString, "", wfDBSh)
                                sDocumentDesc = Replace(sDocumentDesc, oMatch.Value, gsReplaceDocFileNameChars(oClientInfo, sAttributeValue))
                            End If
                        End If
                    End If

                    If InStr(sDocumentDesc, "$017") > 0 Then
                        Dim sName1 As String = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh)
                        sDocumentDesc = Replace(sDocumentDesc, "$017", gsReplaceDocFileNameChars(oClientInfo, sName1))
                    End If

                    If InStr(sDocumentDesc, "$018") > 0 Then
                        Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "Username", "tdPurchaseOrders", "OrderID=" & lOrderID, "", wfDBSh).gsLeft(2)
                        sDocumentDesc = Replace(sDocumentDesc, "$018", gsReplaceDocFileNameChars(oClientInfo, sUserName))
                    End If

                    'Doppelte Unterstriche in einzelnen Unterstrich umwandeln
                    While sDocumentDesc.Contains("__")
                        sDocumentDesc = sDocumentDesc.Replace("__", "_")
                    End While
                    ' Same trimming as in the sales branch: one leading and one trailing
                    ' underscore are dropped after the collapse.
                    If sDocumentDesc.StartsWith("_") Then
                        sDocumentDesc = sDocumentDesc.Substring(1)
                    End If
                    If sDocumentDesc.EndsWith("_") Then
                        sDocumentDesc = sDocumentDesc.Substring(0, sDocumentDesc.Length - 1)
                    End If

                End If

                ' The purchase fallback uses "Einkaufsbeleg" translated into the address language,
                ' joined with the order number.
                If sDocumentDesc = "" Then
                    sDocumentDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, "Einkaufsbeleg", sAddressLanguage) & "_" & sOrderNumber
                End If

            Case "Report"

                sCurrType = "Report"
                ' The report description is read before the empty check, though it is used only
                ' when no description was supplied.
                Dim sReportDesc As String = DataMethods.gsGetDBValue(oClientInfo, "ReportDesc",
                 "tdCustomReports", "ReportID=" & lOrderID, "", wfDBSh)

                If sDocumentDesc = "" Then
                    ' gsTranslate takes no language argument here, unlike the order branches,
                    ' which translate into the address language.
                    sDocumentDesc = Dictionary.gsTranslate(oClientInfo, "Bericht") & "_" & sReportDesc
                End If

            Case "Reminder"

                ' The reminder row only holds the customer, so the address is reached through
                ' tdCustomers in a second lookup.
                Dim lCustomerID As Integer = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdReminderResults", "ReminderID=" & lOrderID, 0, wfDBSh)
                lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID, 0, wfDBSh)

                If sDocumentDesc = "" Then
                    Dim lLevelID As Integer = DataMethods.glGetDBValue(oClientInfo, "LevelID", "tdReminderResults", "ReminderID=" & lOrderID, 0, wfDBSh)
                    Dim sReminderLanguage As String = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdReminderResults", "ReminderID=" & lOrderID, "", wfDBSh)
                    ' The template is the reminder text title matching both the reminder's level
                    ' and its language; gsStr2Sql quotes the language for the filter.
                    sDocumentDesc = DataMethods.gsGetDBValue(oClientInfo, "Title", "tdReminderTexts", "LevelID=" & lLevelID & " AND Language=" & DataTools.gsStr2Sql(sReminderLanguage), "", wfDBSh)

                    ' With no title configured, the name is just the translated "Mahnung" in the
                    ' reminder's language, with no tokens or suffix.
                    If String.IsNullOrEmpty(sDocumentDesc) Then
                        sDocumentDesc = gsReplaceDocFileNameChars(oClientInfo, Dictionary.gsTranslateUserLanguage(oClientInfo, "Mahnung", sReminderLanguage))
                    Else
                        ' Reminder titles number their tokens differently from order templates: $1
                        ' is the customer number here.
                        If InStr(sDocumentDesc, "$1") > 0 Then
                            Dim sCustomerNumber As String = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & lCustomerID, "", wfDBSh)
                            sDocumentDesc = Replace(sDocumentDesc, "$1", gsReplaceDocFileNameChars(oClientInfo, sCustomerNumber))
                        End If

                        ' In this scheme $2 is the four-digit year, $5 the two-digit year, $3 the
                        ' month and $4 the day. The underscore cleanup of the order branches does
                        ' not run on reminder titles.
                        sDocumentDesc = Replace(sDocumentDesc, "$2", Date.Today.Year)
                        sDocumentDesc = Replace(sDocumentDesc, "$5", Date.Today.ToString("yy"))
                        sDocumentDesc = Replace(sDocumentDesc, "$3", Date.Today.ToString("MM"))
                        sDocumentDesc = Replace(sDocumentDesc, "$4", Date.Today.ToString("dd"))


                        ' The user name comes from the reminder's batch through the join on
                        ' BatchID, and is read once for both $6 and $7.
                        If InStr(sDocumentDesc, "$6") > 0 OrElse InStr(sDocumentDesc, "$7") > 0 Then
                            Dim sUserName As String = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdReminderBatches b INNER JOIN tdReminderResults r ON r.BatchID=b.BatchID", "r.ReminderId=" & lOrderID, "", wfDBSh)

                            If InStr(sDocumentDesc, "$7") > 0 Then
                                sDocumentDesc = Replace(sDocumentDesc, "$7", gsReplaceDocFileNameChars(oClientInfo, sUserName))
                            End If

                            ' $6 needs the user description from User.gsGetUserDesc, while $7
                            ' above inserts the plain user name.
                            If InStr(sDocumentDesc, "$6") > 0 Then
                                Dim sUserDesc As String = User.gsGetUserDesc(oClientInfo, sUserName)
                                sDocumentDesc = Replace(sDocumentDesc, "$6", gsReplaceDocFileNameChars(oClientInfo, sUserDesc))
                            End If
                        End If

                    End If

                End If

        End Select

        ' A fresh object carries the normalized type and the final description, so after-handlers
        ' see the computed result rather than the before-event values.
        oEvent = New dorrador.Sys.Tools.DynamicObject
        oEvent.Prop("CurrType") = sCurrType
        oEvent.Prop("OrderID") = lOrderID
        oEvent.Prop("DocumentDesc") = sDocumentDesc
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspPrintTools", "GetOrderDocumentDesc", "", oEvent)
        sDocumentDesc = oEvent.sProp("DocumentDesc")

        ' The returned value is whatever the after-event handlers left in DocumentDesc.
        Return sDocumentDesc

    End Function

#End Region

End Class
