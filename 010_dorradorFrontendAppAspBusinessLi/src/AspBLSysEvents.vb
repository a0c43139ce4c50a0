' Five event listeners answer requests from the publishers "businesslink" and "businesslink2".
' They either read database tables and return XML text, or parse XML sent in and write values back
' to tables. Only OnBefore does any work in each class, and OnAfter and OnInfo are left empty.
' Each OnBefore first compares the lowercased publisher and event name and exits unless both
' match, so a listener leaves sMsg untouched for events meant for others. Results go back through
' the ByRef sMsg parameter. The writing listeners also report failure through sMsg, and
' SaveAddressMemo additionally sets bCancel.
Option Explicit On
Option Strict On


Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions

Imports dorrador.FrontendApp.SalesOrders
Imports dorrador.FrontendApp.SalesOrders.SalesOrderFunctions




''' <summary>
''' alle EventListener
''' alle Klassen die ISysEvents implementieren, werden automatisch als EventListener
''' erkannt!
''' Die Methoden dürfen nicht geändert werden
''' </summary>

#Region "EventListener"

''' <summary>
''' Answers the businesslink event getinventories with an XML list of the open inventories, each
''' listing only the warehouses that hold positions for it.
''' </summary>
Public Class GetInventories
    Implements ISysEvents


    Public Sub OnAfter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByRef bError As Boolean, _
                        ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnAfter

    End Sub

    ''' <summary>
    ''' sParams is not read, because the request needs no input. The whole reply is built in a
    ''' FastString and handed back in sMsg, and bCancel is never changed.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As Sys.Data.ClientInfo, _
                         ByVal sPublisher As String, _
                         ByVal sEventName As String, _
                         ByVal sParams As String, _
                         ByRef bCancel As Boolean, _
                         ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnBefore

        Dim oResult As New FastString
        Dim rsInventories As Sys.Data.Recordset
        Dim rsWareHouse As Sys.Data.Recordset

        ' The comparison ignores case, so "BusinessLink" and "GETINVENTORIES" also match. If
        ' either the publisher or the event name differs, the method returns before any query
        ' runs.
        If LCase(sPublisher) <> "businesslink" _
            Or LCase(sEventName) <> "getinventories" Then Exit Sub

        With oResult

            .bAppend("<Inventories>" & vbCrLf)

            'Inventories ermitteln
            rsInventories = grsGetDBRecordset(oClientInfo, "InventoryID,InventoryDesc", _
                                              "tdInventory", "IsClosed=0", _
                                              "", "InventoryDesc")

            ' The inventory query keeps only rows with IsClosed=0 and sorts them by InventoryDesc.
            ' If no inventory is open, the reply is just an empty Inventories element.
            Do Until rsInventories.EOF
                .bAppend("<Inventory>" & vbCrLf)
                ' Numeric IDs are written as they are. Descriptions pass through gsXMLEncode so
                ' that characters such as & or < in table text cannot break the XML structure.
                .bAppend("<ID>" & rsInventories.Item("InventoryID").lValue & "</ID>" & vbCrLf)
                .bAppend("<Desc>" & gsXMLEncode(rsInventories.Item("InventoryDesc").sValue) & "</Desc>" & vbCrLf)

                .bAppend("<Warehouses>" & vbCrLf)

                'Lager zu Inventur
                ' nur Lager die Artikel beinhalten
                rsWareHouse = grsGetDBRecordset(oClientInfo, "WarehouseID,WarehouseDesc", _
                    "tdWarehouses", _
                    "EXISTS(SELECT WarehouseID FROM tdInventoryPos " & _
                        " WHERE tdInventoryPos.WarehouseID=tdWarehouses.WarehouseID " & _
                        "   AND tdInventoryPos.InventoryID=" & rsInventories.Item("InventoryID").lValue & ")", _
                    "", "WarehouseDesc")

                ' The warehouse query runs once for each inventory. Its EXISTS clause keeps only
                ' warehouses that have at least one tdInventoryPos row for the current
                ' InventoryID. For example, if inventory 5 has positions only in warehouses 1 and
                ' 3, only those two are listed. An inventory without positions gets an empty
                ' Warehouses element.
                Do Until rsWareHouse.EOF
                    .bAppend("<Warehouse>" & vbCrLf)
                    .bAppend("<ID>" & rsWareHouse.Item("WarehouseID").lValue & "</ID>" & vbCrLf)
                    .bAppend("<Desc>" & gsXMLEncode(rsWareHouse.Item("WarehouseDesc").sValue) & "</Desc>" & vbCrLf)
                    .bAppend("</Warehouse>" & vbCrLf)
                    ' Both loops depend on MoveNext to reach EOF, so removing it would make the
                    ' loop never end.
                    rsWareHouse.MoveNext()
                Loop
                .bAppend("</Warehouses>" & vbCrLf)

                .bAppend("</Inventory>" & vbCrLf)

                rsInventories.MoveNext()
            Loop

            .bAppend("</Inventories>" & vbCrLf)

            ' sString holds the complete document, including the closing tag appended just before.
            sMsg = .sString

        End With
    End Sub

    Public Sub OnInfo(ByVal oClientInfo As Sys.Data.ClientInfo, _
                       ByVal sPublisher As String, _
                       ByVal sEventName As String, _
                       ByVal sParams As String, _
                       ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnInfo

    End Sub

End Class

#End Region

''' <summary>
''' alle EventListener
''' alle Klassen die ISysEvents implementieren, werden automatisch als EventListener
''' erkannt!
''' Die Methoden dürfen nicht geändert werden
''' </summary>

#Region "EventListener"
''' <summary>
''' Implements ISysEvents2, whose methods take an extra oParam object. Here oParam carries the named
''' request values instead of the sParams string.
''' </summary>
Public Class GetTransferProducts
    Implements ISysEvents2

    Public Sub OnAfter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByVal oParam As Object, _
                        ByRef bError As Boolean, _
                        ByRef sMsg As String) Implements ISysEvents2.OnAfter

    End Sub

    ''' <summary>
    ''' Only the publisher "businesslink2" with the event "gettransferproducts" is handled.
    ''' The result is the product's rows for the customer, wrapped in &lt;Info&gt;.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As Sys.Data.ClientInfo, _
                         ByVal sPublisher As String, _
                         ByVal sEventName As String, _
                         ByVal sParams As String, _
                         ByVal oParam As Object, _
                         ByRef bCancel As Boolean, _
                         ByRef sMsg As String) Implements ISysEvents2.OnBefore

        ' Both list IDs start at 0 and keep that value when the customer number is not found.
        Dim lPriceListID As Integer
        Dim lDiscountListID As Integer
        Dim oProp As DynamicObject
        Dim rs1 As Sys.Data.Recordset
        Dim rs2 As Sys.Data.Recordset
        Dim sProductID As String
        Dim sCustomerNumber As String
        Dim sCallerNumber As String
        Dim sResult As String
        Dim sSalesunit As String = ""

        ' This listener reacts only to the publisher "businesslink2", not "businesslink" like the
        ' other classes.
        If LCase(sPublisher) <> "businesslink2" _
            Or LCase(sEventName) <> "gettransferproducts" Then Exit Sub

        ' CType fails with an exception if oParam holds an object that is not a DynamicObject.
        oProp = CType(oParam, DynamicObject)

        ' Passing the "Params" value through glCInt and back to a string means sProductID holds
        ' the digits of an integer. That value is then placed unquoted into every WHERE clause
        ' below.
        sProductID = CStr(glCInt(oProp.sProp("Params", "")))
        sCustomerNumber = oProp.sProp("CustomerNumber", "")
        sCallerNumber = oProp.sProp("CallerNumber", "")

        'Debitor lesen
        rs2 = grsGetDBRecordset(oClientInfo, "*", "tdCustomers", _
                                "CustomerNumber=" & gsStr2Sql(sCustomerNumber), _
                                "", "")
        ' For an unknown customer, the price and discount queries further down search for list ID
        ' 0.
        If Not rs2.EOF Then
            lPriceListID = rs2.Item("PriceListID").lValue
            lDiscountListID = rs2.Item("DiscountListID").lValue
        End If

        ' The reply wraps five child elements in Info, in this fixed order: tdProducts, SalesUnit,
        ' tdProductDesc, tdPriceListProducts and tdDiscountListProducts. Each child holds the
        ' output of gsRecordset2XmlCData for one query.
        sResult = "<Info>"

        'Products
        rs1 = grsGetDBRecordset(oClientInfo, _
                                "ProductID as ProductERPID,ProductNumber,Matchcode,MatchcodeAdd," & _
                                     "Name1,Name2,ProductType,BaseUnit,ProductGroup," & _
                                     "BaseDecimals,Taxation,SalesUnit", _
                                "tdProducts", _
                                "ProductID=" & sProductID, _
                                "", "")
        ' The product's SalesUnit is remembered for the tdProductUnits lookup. If the product is
        ' missing, sSalesunit keeps its initial value.
        If Not rs1.EOF Then
            sSalesunit = rs1.Item("SalesUnit").sValue
        End If
        ' In this section the ProductID column appears under the alias ProductERPID, because the
        ' query renames it.
        sResult = sResult & "<tdProducts>"
        sResult = sResult & gsRecordset2XmlCData(rs1, True)
        sResult = sResult & "</tdProducts>"


        ' gsStr2Sql is used for the unit because it is text, while the numeric product ID is
        ' inserted directly. The result is the tdProductUnits row for exactly the product's sales
        ' unit.
        rs1 = grsGetDBRecordset(oClientInfo, _
                    "*", "tdProductUnits", _
                    "ProductID=" & sProductID & " AND Unit = " & gsStr2Sql(sSalesunit), _
                    "", "")
        sResult = sResult & "<SalesUnit>"
        sResult = sResult & gsRecordset2XmlCData(rs1, True)
        sResult = sResult & "</SalesUnit>"


        'tdProductDesc
        rs1 = grsGetDBRecordset(oClientInfo, _
                    "*", "tdProductDesc", _
                    "ProductID=" & sProductID, _
                    "", "")
        sResult = sResult & "<tdProductDesc>"
        sResult = sResult & gsRecordset2XmlCData(rs1, True)
        sResult = sResult & "</tdProductDesc>"

        'tdPriceListProducts
        rs1 = grsGetDBRecordset(oClientInfo, _
                    "*", "tdPriceListProducts", _
                    "ProductID=" & sProductID & " AND PriceListID = " & lPriceListID, _
                    "", "")
        ' The price rows are limited to the customer's price list, and the discount rows below to
        ' the customer's discount list, using the IDs read from tdCustomers.
        sResult = sResult & "<tdPriceListProducts>"
        sResult = sResult & gsRecordset2XmlCData(rs1, True)
        sResult = sResult & "</tdPriceListProducts>"

        'tdDiscountListProducts
        rs1 = grsGetDBRecordset(oClientInfo, _
                    "*", "tdDiscountListProducts", _
                    "ProductID=" & sProductID & " AND DiscountListID = " & lDiscountListID, _
                    "", "")
        sResult = sResult & "<tdDiscountListProducts>"
        sResult = sResult & gsRecordset2XmlCData(rs1, True)
        sResult = sResult & "</tdDiscountListProducts>"

        sResult = sResult & "</Info>"

        ' The accumulated string is the reply, and bCancel is never changed.
        sMsg = sResult

    End Sub

    Public Sub OnInfo(ByVal oClientInfo As Sys.Data.ClientInfo, _
                       ByVal sPublisher As String, _
                       ByVal sEventName As String, _
                       ByVal sParams As String, _
                       ByVal oParam As Object, _
                       ByRef sMsg As String) Implements ISysEvents2.OnInfo

    End Sub
End Class
#End Region

''' <summary>
''' alle EventListener
''' alle Klassen die ISysEvents implementieren, werden automatisch als EventListener
''' erkannt!
''' Die Methoden dürfen nicht geändert werden
''' </summary>

#Region "EventListener"
''' <summary>
''' Answers the businesslink event readinventory with the counted positions of one inventory in one
''' warehouse.
''' </summary>
Public Class ReadInventory
    Implements ISysEvents


    Public Sub OnAfter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByRef bError As Boolean, _
                        ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnAfter

    End Sub

    Public Sub OnBefore(ByVal oClientInfo As Sys.Data.ClientInfo, _
                         ByVal sPublisher As String, _
                         ByVal sEventName As String, _
                         ByVal sParams As String, _
                         ByRef bCancel As Boolean, _
                         ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnBefore

        Dim oResult As New FastString
        Dim sArray() As String
        Dim lInventoryID As Integer
        Dim lWarehouseID As Integer
        Dim rsInventoryPos As Sys.Data.Recordset

        If LCase(sPublisher) <> "businesslink" _
            Or LCase(sEventName) <> "readinventory" Then Exit Sub

        ' sParams must contain two values separated by a semicolon, the inventory ID first and
        ' then the warehouse ID. For example, "12;3" gives inventory 12 and warehouse 3. Input
        ' without a semicolon yields a one-element array, and reading sArray(1) then raises an
        ' index exception.
        sArray = Split(sParams, ";")

        lInventoryID = glCInt(sArray(0))
        lWarehouseID = glCInt(sArray(1))

        With oResult

            ' The two requested IDs are echoed in the header so the receiver can match the reply
            ' to its request.
            .bAppend("<Inventory>" & vbCrLf)
            .bAppend("<ID>" & lInventoryID & "</ID>" & vbCrLf)
            .bAppend("<WarehouseID>" & lWarehouseID & "</WarehouseID>" & vbCrLf)

            'Inventurpositionen ermitteln
            rsInventoryPos = grsGetDBRecordset(oClientInfo, _
                                               "i.PosID, p.ProductNumber, p.Matchcode, i.BalanceCount AS Quantity, i.Unit", _
                                               "tdInventoryPos i INNER JOIN tdProducts p " & _
                                               " ON i.ProductID=p.ProductID", _
                                              "InventoryID=" & lInventoryID & " AND WarehouseID=" & lWarehouseID, _
                                              "", "p.ProductNumber")
            ' Positions are joined to tdProducts to get the product number and matchcode, and
            ' sorted by product number. Quantity is the BalanceCount column under an alias.
            Do Until rsInventoryPos.EOF
                .bAppend("<InventoryPos>" & vbCrLf)
                .bAppend("<PosID>" & rsInventoryPos.Item("PosID").lValue & "</PosID>" & vbCrLf)
                .bAppend("<ProductNumber>" & gsXMLEncode(rsInventoryPos.Item("ProductNumber").sValue) & "</ProductNumber>" & vbCrLf)
                .bAppend("<Matchcode>" & gsXMLEncode(rsInventoryPos.Item("Matchcode").sValue) & "</Matchcode>" & vbCrLf)
                ' CStr formats the decimal with the current culture's decimal separator.
                .bAppend("<Quantity>" & gsXMLEncode(CStr(rsInventoryPos.Item("Quantity").cValue)) & "</Quantity>" & vbCrLf)
                .bAppend("<Unit>" & gsXMLEncode(rsInventoryPos.Item("Unit").sValue) & "</Unit>" & vbCrLf)
                .bAppend("</InventoryPos>" & vbCrLf)
                rsInventoryPos.MoveNext()
            Loop

            .bAppend("</Inventory>" & vbCrLf)

            sMsg = .sString

        End With
    End Sub

    Public Sub OnInfo(ByVal oClientInfo As Sys.Data.ClientInfo, _
                       ByVal sPublisher As String, _
                       ByVal sEventName As String, _
                       ByVal sParams As String, _
                       ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnInfo

    End Sub

End Class
#End Region

''' <summary>
''' alle EventListener
''' alle Klassen die ISysEvents implementieren, werden automatisch als EventListener
''' erkannt!
''' Die Methoden dürfen nicht geändert werden
''' </summary>

#Region "EventListener"
''' <summary>
''' Saves the memo text of one address, sent by the businesslink event saveaddressmemo.
''' </summary>
Public Class SaveAddressMemo
    Implements ISysEvents

    Public Sub OnAfter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByRef bError As Boolean, _
                        ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnAfter

    End Sub

    Public Sub OnBefore(ByVal oClientInfo As Sys.Data.ClientInfo, _
                         ByVal sPublisher As String, _
                         ByVal sEventName As String, _
                         ByVal sParams As String, _
                         ByRef bCancel As Boolean, _
                         ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnBefore

        Dim oXml As New XmlDocument
        Dim sWhere As String
        Dim sMemoText As String
        Dim lAddressID As Integer

        If LCase(sPublisher) <> "businesslink" _
            Or LCase(sEventName) <> "saveaddressmemo" Then Exit Sub


        ' sParams must be an XML document whose root holds AddressID and MemoText child elements.
        ' If it cannot be parsed, a translated message is returned and bCancel is set.
        If Not oXml.loadXML(sParams) Then
            sMsg = gsTranslate(oClientInfo, "Fehler beim Lesen der Übergabewerte")
            bCancel = True
            Exit Sub
        End If

        With oXml
            lAddressID = glCInt(.documentElement.selectSingleNode("AddressID").text)
            ' lAddressID comes from glCInt, so the WHERE clause holds a plain number.
            sWhere = "AddressID=" & lAddressID
            sMemoText = .documentElement.selectSingleNode("MemoText").text
        End With

        ' gbUpdateMemo writes the text into the MemoText column of the tdAddresses row that
        ' matches sWhere. A False result yields a translated error and sets bCancel.
        If Not gbUpdateMemo(oClientInfo, "tdAddresses", "MemoText", sMemoText, sWhere) Then
            sMsg = gsTranslate(oClientInfo, "Fehler beim Speichern des Memos")
            bCancel = True
        End If

    End Sub

    Public Sub OnInfo(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnInfo

    End Sub

End Class
#End Region

''' <summary>
''' alle EventListener
''' alle Klassen die ISysEvents implementieren, werden automatisch als EventListener
''' erkannt!
''' Die Methoden dürfen nicht geändert werden
''' </summary>

#Region "EventListener"
''' <summary>
''' Writes counted quantities sent by the businesslink event saveinventory into
''' tdInventoryPos.BalanceCount, one row per position.
''' </summary>
Public Class SaveInventory
    Implements ISysEvents


    Public Sub OnAfter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByRef bError As Boolean, _
                        ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnAfter

    End Sub

    Public Sub OnBefore(ByVal oClientInfo As Sys.Data.ClientInfo, _
                         ByVal sPublisher As String, _
                         ByVal sEventName As String, _
                         ByVal sParams As String, _
                         ByRef bCancel As Boolean, _
                         ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnBefore

        Dim oXml As New XmlDocument
        Dim oPosNode As XmlNode
        Dim lPosID As Integer
        Dim cQuantity As Decimal

        If LCase(sPublisher) <> "businesslink" _
            Or LCase(sEventName) <> "saveinventory" Then Exit Sub


        ' Here only a translated message is returned on a parse failure, and bCancel stays as
        ' passed in.
        If Not oXml.loadXML(sParams) Then
            sMsg = gsTranslate(oClientInfo, "Fehler beim Lesen der Parameter")
            Exit Sub
        End If

        With oXml

            ' Each InventoryPos element under the root must hold PosID and Quantity. Each element
            ' issues its own update, processed in document order.
            For Each oPosNode In .documentElement.selectNodes("InventoryPos")
                With oPosNode
                    lPosID = glCInt(.selectSingleNode("PosID").text)
                    cQuantity = gcCCur(.selectSingleNode("Quantity").text)

                    ' Str always writes a period as the decimal separator and adds a leading space
                    ' for positive numbers. For example, a quantity of 12.5 becomes " 12.5", which
                    ' the SQL text accepts.
                    glDBUpdate(oClientInfo, "tdInventoryPos", "BalanceCount=" & Str(cQuantity), "PosID=" & lPosID)

                End With

            Next
            ' The confirmation is set once after the loop, and it is also set when the XML holds
            ' no InventoryPos elements.
            sMsg = gsTranslate(oClientInfo, "Die Inventurzählung wurde korrekt übermittelt")
        End With

    End Sub

    Public Sub OnInfo(ByVal oClientInfo As Sys.Data.ClientInfo, _
                       ByVal sPublisher As String, _
                       ByVal sEventName As String, _
                       ByVal sParams As String, _
                       ByRef sMsg As String) _
                    Implements dorrador.Sys.Main.ISysEvents.OnInfo

    End Sub

End Class
#End Region
