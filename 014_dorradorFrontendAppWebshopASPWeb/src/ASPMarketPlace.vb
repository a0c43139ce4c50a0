' Keeps the current shop's entry in the marketplace table of the system data source, and renders
' the list of participating shops as an HTML table. gbSaveConfig reads the dialog's XML parameters
' and either withdraws the entry or rewrites it as a fresh row. gsGetConfig turns the stored row
' back into the same dialog's XML. Both find the shop by pairing the online WebShopID from
' tdWebShop with the client's current database name. gsGetMarketPlace reads the posted search and
' sort fields, queries participating rows and builds link rows, and gsGetDatabase maps a shop name
' back to its database name.
Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Email
Imports dorrador.Sys.Document
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.ClientValues
Imports Microsoft.VisualBasic.FileIO.FileSystem
Public Class ASPMarketPlace

       ''' <summary>
       ''' Returns True when every step finishes and False when any exception is thrown, since the
       ''' empty Catch swallows it. Expects a DlgParams node holding chkTakePart, plus
       ''' txtDescription and cboCategory unless chkTakePart is "0".
       ''' </summary>
       Public Function gbSaveConfig(ByVal oClientInfo As Sys.Data.ClientInfo, _
                               ByVal oXML As Sys.Xml.XmlDocument) As Boolean
           Try

               Dim lMarketShopID As Integer
               Dim lShopID As Integer
               Dim oNode As Sys.Xml.XmlNode
               Dim oParamNode As Sys.Xml.XmlNode
               Dim sShopDesc As String
               Dim sCategory As String
               Dim sShopName As String
               Dim sSQL As String
               lShopID = glGetDBValue(oClientInfo, "WebShopID", "tdWebShop", "IsOnline = -1", 1)
               ' The marketplace row is keyed by shop ID together with database name, so the same
               ' shop ID in two databases yields two separate entries; -1 is checked below as the
               ' marker for no entry yet.
               lMarketShopID = glGetDBValue(oClientInfo, _
                                              "MarketShopID", _
                                              "tsMarketPlace", _
                                              "ShopID=" & lShopID & " AND Databasename='" & oClientInfo.oClientProperties.sCurrentDatabase & "'", _
                       -1, wfEnumDataSources.wfDataSourceSystem)
               oNode = oXML.selectSingleNode("//Call/Params/DlgParams")
               oParamNode = oNode.selectSingleNode("chkTakePart")
               ' Only the exact text "0" opts out, and any other value, including an empty one,
               ' takes the insert branch. Opting out only sets TakePart=0, so description and
               ' category stay stored and gsGetConfig still returns them.
               If oParamNode.text = "0" Then
                   If Not (lMarketShopID = -1) Then
                       ' Jetzt auch aus dem Verzeichnis austragen
                       glDBUpdate(oClientInfo, "tsMarketPlace", "TakePart=0", "ShopID=" & lShopID & " AND Databasename='" & oClientInfo.oClientProperties.sCurrentDatabase & "'", wfEnumDataSources.wfDataSourceSystem)
                   End If
               Else
                   ' Einpflegen oder upddaten
                   oParamNode = oNode.selectSingleNode("txtDescription")
                   sShopDesc = oParamNode.text
                   oParamNode = Nothing
                   oParamNode = oNode.selectSingleNode("cboCategory")
                   sCategory = oParamNode.text
                   oParamNode = Nothing
                   sShopName = gsGetGeneralProperty(oClientInfo, "WebShopName", "", 0, 0)
                   ' An existing MarketShopID is reused so the entry keeps its ID across saves,
                   ' and only a first save draws a new record ID.
                   If lMarketShopID = -1 Then
                       lMarketShopID = glGetNextRecordID(oClientInfo, "tsMarketPlace", wfEnumDataSources.wfDataSourceSystem)
                   End If
                   ' TakePart is written as -1 because the listing filters on TakePart=-1. Numbers
                   ' go in through gsCStr and text through gsStr2Sql, which supplies the quoting.
                   sSQL = "INSERT tsMarketPlace(TakePart,MarketShopID,ShopName, ShopDesc, ShopID,DatabaseName, Category) Values(-1,$1$,$2$,$3$,$4$,$5$,$6$)"
                   sSQL = Replace(sSQL, "$1$", gsCStr(lMarketShopID), True)
                   sSQL = Replace(sSQL, "$2$", gsStr2Sql(sShopName), True)
                   sSQL = Replace(sSQL, "$3$", gsStr2Sql(sShopDesc), True)
                   sSQL = Replace(sSQL, "$4$", gsCStr(lShopID), True)
                   sSQL = Replace(sSQL, "$5$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), True)
                   sSQL = Replace(sSQL, "$6$", gsStr2Sql(sCategory), True)
                   ' Delete followed by insert works as an upsert and keeps at most one row per
                   ' shop and database pair. If the insert then fails, the old row is already gone
                   ' and the function returns False.
                   glDBDelete(oClientInfo, "tsMarketPlace", "ShopID=" & lShopID & " AND Databasename='" & oClientInfo.oClientProperties.sCurrentDatabase & "'", wfEnumDataSources.wfDataSourceSystem)
                   glDBExecute(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceSystem)
               End If
               Return True
           Catch
           End Try
           Return False

       End Function
       ''' <summary>
       ''' Fills a fixed DlgParams template whose Webshop element carries the stored shop name, not
       ''' the ID. When no row exists, TakePart is 0 and the texts are empty.
       ''' </summary>
       Public Function gsGetConfig(ByVal oClientInfo As Sys.Data.ClientInfo) As String

           Dim bTakePart As Boolean
           Dim sShopDesc As String
           Dim sCategory As String
           Dim sShopName As String
           Dim oRs As Sys.Data.Recordset
           Dim lShopID As Integer
           Dim lMarketShopID As Integer
           Dim sResult As String
           sShopDesc = ""
           sCategory = ""
           sShopName = ""
           sResult = "<DlgParams>"
           sResult = sResult & "<Webshop>$1$</Webshop>"
           sResult = sResult & "<TakePart>$2$</TakePart>"
           sResult = sResult & "<Description>$3$</Description>"
           sResult = sResult & "<Category>$4$</Category>"
           sResult = sResult & "</DlgParams>"
           lShopID = glGetDBValue(oClientInfo, "WebShopID", "tdWebShop", "IsOnline = -1", 1)
           oRs = grsGetDBRecordset(oClientInfo, "*", "tsMarketPlace", "ShopID=" & lShopID & " AND Databasename='" & oClientInfo.oClientProperties.sCurrentDatabase & "'", "", "", wfEnumDataSources.wfDataSourceSystem)
           If oRs.EOF Then
               bTakePart = False
           Else
               bTakePart = CBool(oRs.Fields("TakePart").Value)
               ' Values are XML-encoded because they are substituted straight into the markup
               ' template.
               sShopDesc = gsXMLEncode(CStr(oRs.Fields("ShopDesc").Value))
               sCategory = gsXMLEncode(CStr(oRs.Fields("Category").Value))
               sShopName = gsXMLEncode(CStr(oRs.Fields("ShopName").Value))
               lShopID = CInt(oRs.Fields("ShopID").Value)
               lMarketShopID = CInt(oRs.Fields("MarketShopID").Value)
           End If
           sResult = Replace(sResult, "$1$", sShopName, True)
           ' CShort(True) is -1 in VB, so a participating shop yields "-1" and others "0";
           ' gbSaveConfig reads anything but "0" as taking part, so a load and save round trip
           ' keeps the setting.
           sResult = Replace(sResult, "$2$", gsCStr(CShort(bTakePart)), True)
           sResult = Replace(sResult, "$3$", sShopDesc, True)
           sResult = Replace(sResult, "$4$", sCategory, True)
           Return sResult

       End Function

       ''' <summary>
       ''' Looks up the database name stored for a shop name in the system data source; the shop
       ''' name is passed through gsStr2Sql for quoting.
       ''' </summary>
       Public Function gsGetDatabase(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                     ByVal sShopName As String) As String
           Return gsGetDBValue(oClientInfo, _
                               "Databasename", _
                               "tsMarketPlace", _
                               "Shopname=" & gsStr2Sql(sShopName), _
                               "", wfEnumDataSources.wfDataSourceSystem)

       End Function

       ''' <summary>
       ''' Builds the public shop list from posted form fields and returns it as one HTML table
       ''' string.
       ''' </summary>
       Public Function gsGetMarketPlace(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                        ByVal oRequest As System.Web.HttpRequest) As String


           Dim lSort As Short
           Dim oHelp As New Sys.Tools.FastString
           Dim oRs As Sys.Data.Recordset
           Dim sSQL As String
           Dim sShopLink As String
           Dim sSSLLink As String
           Dim sHelpStr As String
           Dim sSearchText As String
           Dim sSearch As String
           Dim sCategory As String
           Dim sWebRoot As String
           sSQL = ""
           sShopLink = ""
           sSSLLink = ""
           sHelpStr = ""
           sSearch = ""
           sCategory = ""
           sWebRoot = ""
           sWebRoot = oClientInfo.sWebPageRoot
           ' Image buttons post a ".x" click coordinate, so a non-empty value means that button
           ' was pressed; txtSort2 is checked later and wins if both arrive, and with neither the
           ' sort falls back to 1.
           If Not (oRequest.Form("txtSort1.x") = "") Then
               lSort = 1
           End If
           If Not (oRequest.Form("txtSort2.x") = "") Then
               lSort = 2
           End If
           If lSort = 0 Then
               lSort = 1
           End If
           sSearchText = oRequest.Form("txtSearch")
           ' The search is a prefix match on name or description: entering "abc" produces LIKE
           ' 'abc%', so shops merely containing "abc" later in the text are not found.
           If Not (sSearchText = "") Then
               sSearch = " AND (Shopname like $1$ or ShopDesc like $1$) "
               sSearch = Replace(sSearch, "$1$", gsStr2Sql(sSearchText & "%"), True)
           End If
           Select Case lSort
               Case 1
                   sSQL = "SELECT * FROM tsMarketPlace Where TakePart=-1 " & sSearch & " ORDER BY ShopName,Category"
               Case 2
                   ' Sorting by Category first is what lets the loop below group rows under one
                   ' heading per category.
                   sSQL = "SELECT * FROM tsMarketPlace where TakePart=-1 " & sSearch & " ORDER BY Category, ShopName"
           End Select
           oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceSystem)
           oHelp.bAppend("<TABLE width=""100%"">")
           Do While Not oRs.EOF()
               ' Each row gets a plain link and an SSL link, built from sWebRootName with False
               ' and True; both pass the row's DatabaseName as the Shop parameter.
               sShopLink = "<A HREF=""" & SysOptions.sWebRootName(False, oClientInfo.sAppName) & "/Shop/Shop.aspx?Shop=$1$"">$2$</A>"
               sShopLink = Replace(sShopLink, "$1$", oRs.Fields("DatabaseName").Value)
               sShopLink = Replace(sShopLink, "$2$", HttpUtility.HtmlEncode(CStr(oRs.Fields("ShopName").Value)))
               sSSLLink = "<A HREF=""" & SysOptions.sWebRootName(True, oClientInfo.sAppName) & "/Shop/Shop.aspx?Shop=$1$"">$2$</A>"
               sSSLLink = Replace(sSSLLink, "$1$", oRs.Fields("DatabaseName").Value)
               sSSLLink = Replace(sSSLLink, "$2$", "<NOBR>Zugang über SSL</NOBR>", True)
               Select Case lSort
                   Case 1

                       oHelp.bAppend("<TR>")
                       oHelp.bAppend("<TD class=""Text"" width=""15%"">")
                       oHelp.bAppend(sShopLink)
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("<TD class=""Text"" width=""50%"">")
                       oHelp.bAppend(HttpUtility.HtmlEncode(CStr(oRs.Fields("ShopDesc").Value)))
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("<TD class=""Text"" width=""20%"">")
                       oHelp.bAppend(HttpUtility.HtmlEncode(CStr(oRs.Fields("Category").Value)))
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("<TD class=""Text"" width=""10%"">")
                       oHelp.bAppend(sSSLLink)
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("</TR>")


                   Case 2

                       ' Because rows arrive sorted by category, comparing with the previous
                       ' category emits a heading only on change. With categories A, A, B the
                       ' output is heading A, two rows, heading B, one row. sHelpStr starts empty,
                       ' so the first row gets a heading unless its category is empty too.
                       If sHelpStr <> oRs.Fields("Category").Value Then
                           sHelpStr = CStr(oRs.Fields("Category").Value)
                           ' Neue Kategorie 
                           oHelp.bAppend("<TR>")
                           oHelp.bAppend("<TD class=""Text"" width=""100%"" colspan=""2"">")
                           oHelp.bAppend("<B>" & HttpUtility.HtmlEncode(CStr(oRs.Fields("Category").Value)) & "</B>")
                           oHelp.bAppend("</TD>")
                           oHelp.bAppend("</TR>")
                       End If
                       oHelp.bAppend("<TR>")
                       oHelp.bAppend("<TD class=""Text"" width=""15%"">")
                       oHelp.bAppend(sShopLink)
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("<TD class=""Text"" width=""60%"">")
                       oHelp.bAppend(HttpUtility.HtmlEncode(CStr(oRs.Fields("ShopDesc").Value)))
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("<TD class=""Text"" width=""5%"">")
                       oHelp.bAppend(sSSLLink)
                       oHelp.bAppend("</TD>")
                       oHelp.bAppend("</TR>")

               End Select

               ' Advancing the recordset is needed to end the loop, which stops at EOF.
               oRs.MoveNext()
           Loop
           oHelp.bAppend("</TABLE>")

           Return oHelp.sString


       End Function

   End Class
