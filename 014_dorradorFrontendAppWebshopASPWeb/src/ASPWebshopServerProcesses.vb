' Implements two batch jobs on the Sys.Main.IServerProcess interface: one writes each web shop
' product's list price into a product attribute, the other mails web shop passwords to selected
' customers. In each class, bGetItemList turns the dialog's XML parameters into a
' semicolon-separated list of IDs, and bProcessItem then handles a single ID from that list. Only
' the price job passes values from bOpenBatch to bProcessItem, through the shared oParams object.
' The other open and close hooks do nothing and return True. Errors in bProcessItem are logged,
' and the method still returns True.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml

' Attributpreis erzeugen (z.B. die listenmäßige Darstellung) 
' Params:
' txtPriceListID
' txtAttributesName

Public Class CreateAttibutePrice
  Implements Sys.Main.IServerProcess

  ''' <summary>
  ''' Returns every ProductID in tdWebShopProducts with no filter and ignores sParams. The ";" is
  ''' added only after the first entry, so three products give "12;15;40".
  ''' </summary>
  Public Function bGetItemList(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements Sys.Main.IServerProcess.bGetItemList

    Dim sList As New FastString
    Dim rs As Recordset
    rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductID", "tdWebShopProducts", "", "", "", wfEnumDataSources.wfDataSourceData)
    While Not rs.EOF
      If sList.sString <> "" Then sList.bAppend(";")
      sList.bAppend(rs("ProductID").sValue)
      rs.MoveNext()
    End While
    sItemList = sList.sString
    Return True
  End Function

  ''' <summary>
  ''' Reads the price list and the attribute name from the XML parameters once per batch. It also
  ''' looks up the attribute's type, passing 0 as the default. All three values go into oParams so
  ''' each bProcessItem call can reuse them.
  ''' </summary>
  Public Function bOpenBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bOpenBatch

    Dim xDoc As New xmlDocument
    xDoc.loadXML(sParams)
    oParams.Prop("PriceListID") = xDoc.selectSingleNode("//*/txtPriceListID").text
    oParams.Prop("AttributeName") = xDoc.selectSingleNode("//*/txtAttributesName").text
    oParams.Prop("AttributeType") = DataMethods.glGetDBValue(oClientInfo, "AttributeType", "tdAttributes", "AttributeName=" & Sys.Data.DataTools.gsStr2Sql(oParams.sProp("AttributeName", "")), 0, wfEnumDataSources.wfDataSourceData)
    Return True
  End Function

  Public Function bOpenServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As Boolean Implements Sys.Main.IServerProcess.bOpenServerProcess
    Return True
  End Function

  Public Function bProcessItem(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject, ByVal sItemID As String) As Boolean Implements Sys.Main.IServerProcess.bProcessItem
    Try
      Dim lPriceList As Integer = oParams.lProp("PriceListID", 0)
      Dim sAttributeName As String = oParams.sProp("AttributeName", "")
      ' The name becomes part of the column name Attr_<name>, so only letters, digits and
      ' underscores are accepted. Any other name is logged and the item is skipped, still
      ' returning True.
      If Not System.Text.RegularExpressions.Regex.IsMatch(sAttributeName, "^\w+$") Then
        oClientInfo.LogSysEvent("Error CreateAttibutePrice:invalid attribute name")
        Return True
      End If
      ' The type was stored as a number in bOpenBatch and is cast back to the enum here. Its
      ' default of 0 is what applies when the lookup found no attribute.
      Dim wfAttrType As ASPWebShopAttrib.wfEnumAttributeTypes = oParams.lProp("AttributeType", 0)
      ' Attribute rows are keyed by the product ID together with the fixed EntityID 2000. This
      ' filter serves both the existence test and the later update.
      Dim sWhere As String = "RecordID=" & DataTypeFunctions.glCInt(sItemID) & " and EntityID=2000"
      ' Gets the price for quantity 1 on today's date from the batch's price list. All other
      ' pricing arguments are fixed.
      Dim decPrice As Decimal = BusinessTasks.Sales.Prices.SalesPrices.gcGetProductPrice2(oClientInfo, lPriceList, DataTypeFunctions.glCInt(sItemID), 1, Today, 2, "", 1, "", 0, -1, Date.MinValue)

      ' Inserts a new attribute row when the product has none, and otherwise updates only the one
      ' attribute column.
      If Not DataMethods.gbDBExists(oClientInfo, "RecordID", "tdAttributeValues", sWhere, wfEnumDataSources.wfDataSourceData) Then
        ' Here $1$ is the column suffix, $2$ the product ID and $3$ the formatted price. For
        ' attribute Color and item "17", the result is INSERT
        ' tdAttributeValues(RecordID,EntityID,Attr_Color) VALUES(17,2000,<value>).
        Dim sSql As String = "INSERT tdAttributeValues(RecordID,EntityID,Attr_$1$) VALUES($2$,2000,$3$)"
        sSql = Replace(sSql, "$1$", sAttributeName, True)
        sSql = Replace(sSql, "$2$", DataTypeFunctions.glCInt(sItemID), True)
        ' Formats the price to suit the column type. Text-like types are quoted through gsStr2Sql.
        ' Float uses Str, which always writes "." as decimal separator and a leading space for
        ' positive values, so 12.5 becomes " 12.5". Long goes through glCInt, and Bool becomes 0
        ' or 1 via gbCBool.
        Select Case wfAttrType
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfString
            sSql = Replace(sSql, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfFloat
            sSql = Replace(sSql, "$3$", Str(decPrice), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfLong
            sSql = Replace(sSql, "$3$", DataTypeFunctions.glCInt(decPrice), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfDate
            sSql = Replace(sSql, "$3$", DataTools.gsDate2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfText
            sSql = Replace(sSql, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfBool
            sSql = Replace(sSql, "$3$", DataTypeFunctions.glCInt(DataTypeFunctions.gbCBool(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfLink
            sSql = Replace(sSql, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case Else
            sSql = Replace(sSql, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
        End Select
        sSql = Replace(sSql, "$3$", sAttributeName, True)
        DataMethods2.glDBExecute(oClientInfo, sSql)
      Else
        ' Builds the SET fragment for the update, for example Attr_Color=<value>, using the same
        ' per-type formatting as the insert branch.
        Dim s As String = "Attr_" & sAttributeName & "=$3$"
        Select Case wfAttrType
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfString
            s = Replace(s, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfFloat
            s = Replace(s, "$3$", Str(decPrice), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfLong
            s = Replace(s, "$3$", DataTypeFunctions.glCInt(decPrice), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfDate
            s = Replace(s, "$3$", DataTools.gsDate2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfText
            s = Replace(s, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfBool
            s = Replace(s, "$3$", DataTypeFunctions.glCInt(DataTypeFunctions.gbCBool(decPrice)), True)
          Case ASPWebShopAttrib.wfEnumAttributeTypes.wfLink
            s = Replace(s, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
          Case Else
            s = Replace(s, "$3$", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(decPrice)), True)
        End Select
        ' Updates only the row that matched the existence test, through the same sWhere filter.
        DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", s, sWhere)
      End If


    Catch ex As Exception
      ' Any failure for this product, including a failed price lookup or SQL error, is logged with
      ' the exception message.
      oClientInfo.LogSysEvent("Error CreateAttibutePrice:" & ex.Message)
    End Try

    Return True

  End Function

  ''' <summary>
  ''' The batch holds no resources, so there is nothing to release.
  ''' </summary>
  Public Function bCloseBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bCloseBatch
    Return True 
  End Function

  Public Function bCloseServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements Sys.Main.IServerProcess.bCloseServerProcess
    Return True 
  End Function
End Class

' Kunden bekommen Ihr Webshopkennwort zugesand

Public Class SendWebshopPWDProcess
  Implements Sys.Main.IServerProcess

  ''' <summary>
  ''' Builds an AND-combined WHERE clause from the optional filters in the dialog XML. Each filter
  ''' whose field is empty adds no condition, so an empty dialog selects every web shop customer.
  ''' </summary>
  Public Function bGetItemList(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements Sys.Main.IServerProcess.bGetItemList

    Dim sList As New FastString
    Dim xDoc As New xmlDocument
    Dim sClause As String = "", sRootGroupTree As String
    xDoc.loadXML(sParams)
    Dim xNode As xmlNode

    xNode = xDoc.selectSingleNode("//*/txtCustomerFromExt")
    ' The customer number bounds are inclusive and quoted as strings through gsStr2Sql.
    If xNode.text <> "" Then sClause = DataTools.gsClauseAnd(sClause, "CustomerNumber>=" & DataTools.gsStr2Sql(xNode.text))
    xNode = xDoc.selectSingleNode("//*/txtCustomerToExt")
    If xNode.text <> "" Then sClause = DataTools.gsClauseAnd(sClause, "CustomerNumber<=" & DataTools.gsStr2Sql(xNode.text))

    Dim sCustomerGroup As String = xDoc.selectSingleNode("//*/cboCustomerGroup").text
    Dim bSubGroups As Boolean = DataTypeFunctions.gbCBool(xDoc.selectSingleNode("//*/chkSubGroups").text)
    ' Without subgroups, only the exact group matches. With subgroups, the group's
    ' CustomerGroupTree value T is looked up, and any group whose tree begins with T matches, T
    ' itself included. If no tree value is found, the filter falls back to the exact group.
    If sCustomerGroup <> "" Then
      If Not bSubGroups Then
        sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" & DataTools.gsStr2Sql(sCustomerGroup))
      Else
        sRootGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" & DataTools.gsStr2Sql(sCustomerGroup), "", wfEnumDataSources.wfDataSourceData)
        If sRootGroupTree <> "" Then
          sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " & DataTools.gsStr2Sql(sRootGroupTree & "%") & ")")
        Else
          sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" & DataTools.gsStr2Sql(sCustomerGroup))
        End If
      End If
    End If

    Dim rs As Recordset
    ' The inner join limits the list to customers that have a tdWebshopCustomers row and also pass
    ' the tdCustomers filters.
    rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWebshopCustomers.CustomerID", "tdWebshopCustomers inner join tdCustomers on tdWebshopCustomers.CustomerID = tdCustomers.CustomerID", sClause, "", "", wfEnumDataSources.wfDataSourceData)
    While Not rs.EOF
      If sList.sString <> "" Then sList.bAppend(";")
      sList.bAppend(rs("CustomerID").sValue)
      rs.MoveNext()
    End While
    sItemList = sList.sString
    Return True
  End Function

  Public Function bOpenBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bOpenBatch

    Return True 
  End Function 

  Public Function bOpenServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As Boolean Implements Sys.Main.IServerProcess.bOpenServerProcess
    Return True 
  End Function

  ''' <summary>
  ''' Sends the password for one customer. It reads the customer's address language and customer
  ''' number, then picks the shop language and calls gbSendPWD.
  ''' </summary>
  Public Function bProcessItem(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject, ByVal sItemID As String) As Boolean Implements Sys.Main.IServerProcess.bProcessItem

    Try
      Dim lCustomerID As Integer = DataTypeFunctions.glCInt(sItemID)
      Dim oShop As New ASPWebShopItem
      oShop.oClientInfo = oClientInfo
      ' The shop ID is fixed at 1 for every customer.
      oShop.lShopID = 1
      Dim sLanguage As String = ""
      Dim sCustomerNumber As String = ""

      Dim rs As RecordSet
      rs = DataMethods.grsGetDBRecordset(oClientInfo, "Language,CustomerNumber", "tdAddresses inner join tdCustomers on tdAddresses.AddressID = tdCustomers.AddressID", "tdCustomers.CustomerID=" & lCustomerID, "", "", wfEnumDataSources.wfDataSourceData)
      ' If no customer or address row is found, language and number stay empty, and the customer
      ' is skipped further down.
      If Not rs.EOF Then
        sLanguage = rs("Language").sValue
        sCustomerNumber = rs("CustomerNumber").sValue
      End If

      ' The lookup returns the language only if it appears in tdWebShopLanguages, and returns ""
      ' otherwise. In that case the shop's internal language is used instead.
      If sLanguage <> "" Then sLanguage = DataMethods.gsGetDBValue(oClientInfo, "ShopLanguage", "tdWebShopLanguages", "ShopLanguage=" & Sys.Data.DataTools.gsStr2Sql(sLanguage), "", wfEnumDataSources.wfDataSourceData)
      If sLanguage <> "" Then
        oShop.sLanguage = sLanguage
      Else
        oShop.sLanguage = oShop.sLanguageInternal
      End If

      ' No password is sent when the customer has no customer number.
      If sCustomerNumber <> "" Then
        ASPWebShopB2B.gbSendPWD(oShop, sCustomerNumber)
      End If

    Catch ex As Exception
      ' Errors are logged per customer, and the method still returns True.
      oClientInfo.LogSysEvent("Error SendWebshopPWDProcess:" & ex.Message)
    End Try

    Return True

  End Function

  Public Function bCloseBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bCloseBatch
    Return True 
  End Function

  Public Function bCloseServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements Sys.Main.IServerProcess.bCloseServerProcess
    Return True 
  End Function
End Class
