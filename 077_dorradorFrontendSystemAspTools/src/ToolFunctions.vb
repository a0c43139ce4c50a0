#Region "Imports"

Imports System.Web.UI.HtmlControls
Imports System.Web
Imports dorrador.FrontendSystem.wfAspCMS
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

#End Region

Public Class ToolFunctions

   Public Shared Function gbSSLRequest(ByVal oRequest As HttpRequest) As Boolean

      Return StringFunctions.UCase(oRequest.ServerVariables("HTTPS")) = "ON"

   End Function

   ''' <summary>
   ''' Addressiert ein Client Cookie für die Identifizierung des Users
   ''' </summary>
   ''' <param name="oClientInfo"></param>
   ''' <param name="oResponse"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Shared Function gbStartSecurityCookie(ByVal oClientInfo As ClientInfo, ByVal oResponse As HttpResponse) As Boolean

      Dim sMasterField As String
      Dim sMasterFilter As String
      Dim sFieldValue As String
      Dim sCookieName As String
      Dim lCMSUsed As Integer

      sMasterField = "ClientID"
      sMasterFilter = sMasterField & "=" & oClientInfo.sClientID.gs2Sql

      DataMethods2.glDBUpdate(oClientInfo, "tsClients", "ClientCookie='-1'", sMasterFilter, wfEnumDataSources.wfDataSourceData)
      sFieldValue = StringFunctions.Left(oClientInfo.sClientID, 12)

      sCookieName = "wfClientID_" & oClientInfo.oClientProperties.sCurrentUser

      lCMSUsed = DataMethods.glGetDBValue(oClientInfo, "CMSUsed", "tsClients", sMasterFilter, 0, wfEnumDataSources.wfDataSourceData)
      If lCMSUsed = 11 Then sCookieName &= "_M"
      oResponse.Cookies.Item(sCookieName).Value = sFieldValue
      oResponse.Cookies.Item(sCookieName).Expires = DataTypeFunctions.DateAdd("d", 5, Today)
      oResponse.Cookies.Item(sCookieName).HttpOnly = True
      If DataTypeFunctions.gbCBool(dorrador.Sys.Main.Settings.gsGetSetting(oClientInfo, "SecurityCookieSSL", "")) Then
         oResponse.Cookies.Item(sCookieName).Secure = True
      End If

      Return True

   End Function

   ''' <summary>
   ''' Prüfen ob das Cookie im Browser stimmt
   ''' </summary>
   ''' <param name="oClientInfo"></param>
   ''' <param name="oRequest">Request Objekt</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Shared Function gbCheckSecurityCookie(ByVal oClientInfo As ClientInfo, ByVal oRequest As HttpRequest) As Boolean

      Dim sMasterFilter As String
      Dim sFieldValue As String
      Dim sCookieValue As String = ""
      Dim sCookieName As String
      Dim lCMSUsed As Integer

      'Falls das URL Filtering aktiv ist und den Request abblockt, dann false zurueckgeben
      If mbCheckURLFilter(oClientInfo, oRequest, Nothing) = False Then
         Return False
      End If

      If SysOptions.sOption("DisableSecurityCookie", "") = "True" Then
         Return True
      End If

      If SysOptions.sOption("DisableSecurityCookie", oClientInfo.sAppName) = "True" Then
         Return True
      End If

      sMasterFilter = "ClientID=" & oClientInfo.sClientID.gs2Sql

      sFieldValue = DataMethods.gsGetDBValue(oClientInfo, "ClientCookie", "tsClients", sMasterFilter, "", wfEnumDataSources.wfDataSourceData)
      If sFieldValue = "" Then
         Return True
      End If

      sCookieName = "wfClientID_" & oClientInfo.oClientProperties.sCurrentUser

      lCMSUsed = DataMethods.glGetDBValue(oClientInfo, "CMSUsed", "tsClients", sMasterFilter, 0, wfEnumDataSources.wfDataSourceData)
      If lCMSUsed = 11 Then sCookieName &= "_M"

      Try
         sCookieValue = oRequest.Cookies.Item(sCookieName).Value
      Catch ex As Exception
      End Try

      If sFieldValue = "-1" Then
         'CookieTicket Initialisierung
         DataMethods2.glDBUpdate(oClientInfo, "tsClients", "ClientCookie=" & DataTools.gsStr2Sql(sCookieValue), sMasterFilter, wfEnumDataSources.wfDataSourceData)
         Return True
      ElseIf sFieldValue = sCookieValue Then
         Return True
      Else
         'There is something definetly wrong...
         'Do not let the user in!
         Return False
      End If

   End Function

   Public Shared Function gsEncodeStringURL(ByVal sValue As String) As String

      Return HttpUtility.UrlEncode(sValue)

   End Function

   Public Shared Function gsDecodeStringURL(ByVal sValue As String) As String

      Return HttpUtility.UrlDecode(sValue)

   End Function

   Public Shared Function gbIsIE(ByVal oClientInfo As ClientInfo) As Boolean

      Return dorrador.Sys.Main.Tools.gbIsIE(oClientInfo)

   End Function

   ''' <summary>
   ''' Fügt einem Listview die Spalten der Attribute hinzu, welche dem Entity zugeordnet sind
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Object</param>
   ''' <param name="oListView">Listview Object in welches die Spalten eingefügt werden sollen</param>
   ''' <param name="lEntityID">EntityID, welche geladen werden soll</param>
   ''' <param name="bVisible">true, wenn Spalten geladen wurden, false wenn nicht</param>
   ''' <returns>Sql String, welcher die Spalten enthält.</returns>
   ''' <remarks></remarks>
   Public Shared Function gsAddListViewAttributeCols(ByVal oClientInfo As ClientInfo, ByVal oListView As AspListView, ByVal lEntityID As Integer, ByRef bVisible As Boolean) As String
      Dim sGroupByAttributes As String = ""
      Return gsAddListViewAttributeCols(oClientInfo, oListView, lEntityID, bVisible, sGroupByAttributes, "")
   End Function

   ''' <summary>
   ''' Fügt einem Listview die Spalten der Attribute hinzu, welche dem Entity zugeordnet sind
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Object</param>
   ''' <param name="oListView">Listview Object in welches die Spalten eingefügt werden sollen</param>
   ''' <param name="lEntityID">EntityID, welche geladen werden soll</param>
   ''' <param name="bVisible">true, wenn Spalten geladen wurden, false wenn nicht</param>
   ''' <returns>Sql String, welcher die Spalten enthält.</returns>
   ''' <remarks></remarks>
   Public Shared Function gsAddListViewAttributeCols(ByVal oClientInfo As ClientInfo, ByVal oListView As AspListView, ByVal lEntityID As Integer, ByRef bVisible As Boolean, ByRef sGroupByAttributes As String, ByVal sTableName As String) As String
      Return gsAddListViewAttributeCols(oClientInfo, oListView, lEntityID, bVisible, sGroupByAttributes, sTableName, True)
   End Function

   ''' <summary>
   ''' Fügt einem Listview die Spalten der Attribute hinzu, welche dem Entity zugeordnet sind
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Object</param>
   ''' <param name="oListView">Listview Object in welches die Spalten eingefügt werden sollen</param>
   ''' <param name="lEntityID">EntityID, welche geladen werden soll</param>
   ''' <param name="bVisible">true, wenn Spalten geladen wurden, false wenn nicht</param>
   ''' <param name="sTableName">Optionaler Tabellenname für das Erweiterungsfeld</param>
   ''' <returns>Sql String, welcher die Spalten enthält.</returns>
   ''' <remarks></remarks>
   Public Shared Function gsAddListViewAttributeCols(ByVal oClientInfo As ClientInfo, ByVal oListView As AspListView, ByVal lEntityID As Integer, ByRef bVisible As Boolean, ByRef sGroupByAttributes As String, ByVal sTableName As String, ByVal bReplaceBoolWithX As Boolean) As String
      Dim sSql As String
      Dim oCol As AspListViewCol
      Dim rs As Recordset
      Dim lType As Integer
      Dim sColName As String
      Dim sColName1 As String
      Dim sColName2 As String
      Dim sGroupByCol As String

      bVisible = False
      rs = DataMethods.grsGetDBRecordset(oClientInfo, "a.AttributeName,a.AttributeDesc,a.AttributeType,a.FieldEntity", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName AND at.AttributeEntity=" & lEntityID, "", "", "", wfEnumDataSources.wfDataSourceData)

      sSql = ""
      Do While Not rs.EOF
         lType = rs.Item("AttributeType").lValue
         sColName = "Attr_" & rs.Item("AttributeName").sValue
         sColName1 = sColName
         sColName2 = sColName
         sGroupByCol = sColName
         If sTableName <> "" Then
            sColName1 = sTableName & "." & sColName
            sColName2 = sTableName & sColName
            sGroupByCol = sColName1
         End If
         'Bool übergibt immer Type 0 und 1
         If bReplaceBoolWithX AndAlso lType = dorrador.Sys.Main.PublicEnums.wfEnumAttributeTypes.wfAttributeBoolean Then
            sColName = "(CASE " & sColName1 & " WHEN -1 THEN 'x' ELSE '' END)" & " AS " & sColName2
         End If

         oCol = oListView.oCols.oAddCol(sColName1, rs.Item("AttributeDesc").sValue, "120", DataTypeFunctions.wfEnumDataTypes.wfDataTypeString, wfEnumAligns.wfAlignLeft, True, True)
         oCol.bOptional = True
         oCol.sSettingText = "Kennzeichen " & oCol.sText
         Select Case lType
            Case 1
               oCol.lDataType = DataTypeFunctions.wfEnumDataTypes.wfText
            Case 2
               oCol.lDataType = DataTypeFunctions.wfEnumDataTypes.wfDataTypeString
            Case 3
               oCol.lDataType = DataTypeFunctions.wfEnumDataTypes.wfInteger
            Case 4
               If bReplaceBoolWithX Then
                  oCol.sFilterFieldName = "(CASE " & sColName1 & " WHEN -1 THEN 'x' ELSE '' END)"
               Else
                  oCol.lType = wfEnumAspListViewColTypes.wfColTypeCheckBox
                  oCol.bDisabled = True
                  oCol.bFilter = False
               End If
            Case 7
               oCol.lType = wfEnumAspListViewColTypes.wfColTypeText
               oCol.bNoBr = True
               oCol.bOrder = False
               oCol.bFilter = False
            Case 8
               oCol.lType = wfEnumAspListViewColTypes.wfColTypeText
               oCol.bHtml = True
               oCol.bNoBr = True
               oCol.bOrder = False
               oCol.bFilter = False
            Case 9
               oCol.lType = wfEnumAspListViewColTypes.wfColTypeEntityInput
               oCol.sEntity = rs.Item("FieldEntity").sValue
               oCol.bDisabled = True
               oCol.bOrder = False
               oCol.bFilter = False
         End Select

         If sSql <> "" Then sSql &= ", "
         If oListView.gbSettingHidden(oCol) Then
            'Keine Daten Übergeben
            sSql &= "NULL AS " & sColName2
         Else
            'Ungruppierte Spalten
            If sGroupByAttributes <> "" Then
               sGroupByAttributes &= ", "
            End If
            If sTableName <> "" AndAlso StringFunctions.Left(sColName, 5) <> "(CASE" Then
               sSql &= sTableName & "."
            End If
            sSql &= sColName
            sGroupByAttributes &= sGroupByCol
            If sTableName <> "" AndAlso StringFunctions.Left(sColName, 5) <> "(CASE" Then
               sSql &= " AS " & sColName2
            End If
            'Es wurden Spalten gefunden, welche angezeigt werden können
            bVisible = True
         End If

         rs.MoveNext()
      Loop

      Return sSql

   End Function

   ''' <summary>
   ''' Fügt die Daten in eine Zeile eines ListView Objekts ein
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Object</param>
   ''' <param name="oListView">Listview Object, in welchem die Zeile sich befindet</param>
   ''' <param name="oRow">Row in welche die Werte eingefügt werden sollen</param>
   ''' <param name="lStartCol">Spalten Index, an welchem der Start der Attribute Spalten ist</param>
   ''' <param name="rs">Recordset, welches die Daten enthält.</param>
   ''' <returns>true, wenn erfolgreich geladen wurde, false wenn es Fehler gab.</returns>
   ''' <remarks></remarks>
   Public Shared Function gbSetListViewColsAttributeColsValues(ByVal oClientInfo As ClientInfo, ByVal oListView As AspListView, ByVal oRow As AspListViewRow, ByVal lStartCol As Integer, ByVal rs As Recordset) As Boolean
      Return gbSetListViewColsAttributeColsValues(oClientInfo, oListView, oRow, lStartCol, rs, "")
   End Function

   ''' <summary>
   ''' Fügt die Daten in eine Zeile eines ListView Objekts ein
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Object</param>
   ''' <param name="oListView">Listview Object, in welchem die Zeile sich befindet</param>
   ''' <param name="oRow">Row in welche die Werte eingefügt werden sollen</param>
   ''' <param name="lStartCol">Spalten Index, an welchem der Start der Attribute Spalten ist</param>
   ''' <param name="rs">Recordset, welches die Daten enthält.</param>
   ''' <param name="sTableName">Namen des Vorsatzes der Tabelle</param>
   ''' <returns>true, wenn erfolgreich geladen wurde, false wenn es Fehler gab.</returns>
   ''' <remarks></remarks>
   Public Shared Function gbSetListViewColsAttributeColsValues(ByVal oClientInfo As ClientInfo, ByVal oListView As AspListView, ByVal oRow As AspListViewRow, ByVal lStartCol As Integer, ByVal rs As Recordset, ByVal sTableName As String) As Boolean
      Dim lIndex As Integer
      Dim lUBound As Integer
      Dim oField As Field

      'Ungueltige Parameter
      If rs.EOF OrElse oRow Is Nothing Then
         Return True
      End If

      lIndex = 0
      lUBound = rs.Fields.Count

      For lIndex = 0 To lUBound - 1
         oField = rs.Fields(lIndex)
         'Spalte ist ein Attribut und nicht ein Standard Feld
         If oField.Name.StartsWith(sTableName & "Attr_") Then
            If DataTypeFunctions.IsDBNull(oField.Value) Then
               oRow.Value(lStartCol) = ""
            Else
               oRow.Value(lStartCol) = oField.Value
            End If
            lStartCol += 1
         End If
      Next

      Return True

   End Function

   ''' <summary>
   ''' Lädt Daten ins Übergebene XMLDocument
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Object</param>
   ''' <param name="oRequest">HttpRequest Object</param>
   ''' <param name="oXml">XmlDoc, welches geladen werden soll</param>
   ''' <returns>true bei Erfolg</returns>
   ''' <remarks>Lädt das XML Doc nur einmal, am zweiten mal sitzt der Cursor am ende der Liste und deswegen kann nicht mehr
   ''' gelesen werden. Deswegen besser immer nur 1 lesen (von avnt oder direkt).</remarks>
   Public Shared Function gbLoadXMLFromRequest(ByVal oClientInfo As ClientInfo, ByVal oRequest As HttpRequest, ByVal oXml As XmlDocument) As Boolean
      Dim bResult As Boolean
      Dim oStream As System.IO.MemoryStream

      'Lädt den Wert nicht nochmals aus dem Avnt
      oStream = DirectCast(oClientInfo.oSessionCache.gvntGetValue("General", "RequestInputStream", "Object", Nothing), System.IO.MemoryStream)

      If oStream Is Nothing Then
         oStream = New System.IO.MemoryStream
         oRequest.InputStream.CopyTo(oStream)
         oClientInfo.oSessionCache.gbSetValue("General", "RequestInputStream", "Object", oStream)
      End If

      '160319: erneutes Laden des Requests sorgt beim Zurückblättern für Fehler, weil das Request Objekt nicht mehr gültig ist
      ' daher Stream bereinigungen
      oStream.Position = 0

      bResult = oXml.load(oStream)

      If bResult Then
         bResult = mbCheckURLFilter(oClientInfo, oRequest, oXml)
         If Not bResult Then
            oXml.clear()
            oXml.parseError = New XmlParseError
            oXml.parseError.reason = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ein potenziell gefährlicher Eingabewert wurde gefunden.")
         End If
      End If

      Return bResult

   End Function

   Public Shared Function gsGetUIVersionStyles(ByVal oClientInfo As ClientInfo) As String
      Dim oFastString As FastString

      oFastString = New FastString

      If dorrador.Sys.Main.Tools.glGetUIVersion(oClientInfo) >= 60 Then
         oFastString.bAppend("<link rel=""stylesheet"" type=""text/css"" href=""" & oClientInfo.sWebPageRoot & "/css/wfUIVersion60.css"" /> " & StringFunctions.vbCrLf)
      End If

      Return oFastString.sString

   End Function

   ''' <summary>
   ''' Prüft ob der Request Input Werte enthält, welche nicht erlaubt sind
   ''' </summary>
   ''' <param name="oClientInfo">ClientInfo Objekt</param>
   ''' <param name="oRequest">Http Request</param>
   ''' <returns>bieder Wert ist erlaubt</returns>
   ''' <remarks>Überprüfe den GET, POST sowie den Request XML</remarks>
   Private Shared Function mbCheckURLFilter(ByVal oClientInfo As ClientInfo, ByVal oRequest As HttpRequest, ByVal oXml As XmlDocument) As Boolean
      Dim sKey As String
      Dim sLogMessage As String = ""
      Dim sSql As String
      Dim lLogID As Integer
      Dim sCallStack As String
      Dim lFilterMode As Integer
      Dim oXmlNode As XmlNode
      Dim sValue As String

      mbCheckURLFilter = False

      For Each sKey In oRequest.QueryString.Keys
         sValue = oRequest.QueryString.Item(sKey)
         mbCheckURLFilter = StringFunctions.gbRemoveXSS(sValue)
         If mbCheckURLFilter Then mbCheckURLFilter = Not mbOnWhiteList(oClientInfo, oRequest, sKey)
         If mbCheckURLFilter Then
            sLogMessage = sKey & ": " & oRequest.QueryString.Item(sKey) & "   " & oRequest.QueryString.ToString
            Exit For
         End If
      Next

      If Not mbCheckURLFilter Then
         For Each sKey In oRequest.Form.Keys
            sValue = oRequest.Form.Item(sKey)
            mbCheckURLFilter = StringFunctions.gbRemoveXSS(sValue)
            If mbCheckURLFilter Then mbCheckURLFilter = Not mbOnWhiteList(oClientInfo, oRequest, sKey)
            If mbCheckURLFilter Then
               sLogMessage = sKey & ": " & oRequest.Form.Item(sKey)
               Exit For
            End If
         Next
      End If

      If Not mbCheckURLFilter AndAlso Not oXml Is Nothing Then
         For Each oXmlNode In oXml.documentElement.selectNodes("//*")
            sKey = oXmlNode.nodeName
            sValue = XmlFunctions.gsXMLDecode(oXmlNode.text)
            mbCheckURLFilter = StringFunctions.gbRemoveXSS(sValue)
            If mbCheckURLFilter Then mbCheckURLFilter = Not mbOnWhiteList(oClientInfo, oRequest, sKey)
            If mbCheckURLFilter Then
               sLogMessage = sKey & ": " & XmlFunctions.gsXMLDecode(oXmlNode.text)
               Exit For
            End If
         Next
      End If

      If Not mbCheckURLFilter Then
         Return True
      End If

      lFilterMode = 0
      If oClientInfo.oClientProperties.sCurrentDatabase(False).bIsNotNullOrEmpty Then
         lFilterMode = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "URLFilterMode", Nothing, 0, 0)
      End If
      If lFilterMode = 0 Then
         lFilterMode = DataTypeFunctions.glCInt(dorrador.Sys.Main.Settings.gsGetSetting(oClientInfo, "URLFilterMode", ""))
      End If
      If lFilterMode = 0 Then
         lFilterMode = 1
      End If

      'Urlfilter deaktiviert
      If lFilterMode = 3 Then
         Return True
      End If

      sLogMessage = "URLFilter: " & sLogMessage
      sCallStack = oRequest.Path

      'Url Filter wurde aktiviert, Fehler loggen

      'Load next ID for log
      lLogID = RecordID.glGetNextRecordID(oClientInfo, "tsErrorLog", wfEnumDataSources.wfDataSourceData)

      sSql = " INSERT INTO tsErrorLog(LogID,LogDate,DatabaseName,UserName) VALUES(" & lLogID & ", " & DataTools.gsDateTime2Sql(Now) & ", " & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)) & ", " & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ")"

      DataMethods2.glDBExecuteNoTrans(oClientInfo, sSql, wfEnumDataSources.wfDataSourceData)

      DataMethods2.gbUpdateMemo(oClientInfo, "tsErrorLog", "MessageText", sLogMessage, "LogID=" & lLogID, wfEnumDataSources.wfDataSourceData)
      DataMethods2.gbUpdateMemo(oClientInfo, "tsErrorLog", "CallStack", sCallStack, "LogID=" & lLogID, wfEnumDataSources.wfDataSourceData)

      If lFilterMode = 1 Then Return True

      Return False

   End Function

   ''' <summary>
   ''' Prüft ob der Parameter auf der Whitelist steht und erlaubt ist
   ''' </summary>
   ''' <param name="oClientInfo">Kundenparameter</param>
   ''' <param name="oRequest">Requestparameter</param>
   ''' <param name="sParam">Parametername</param>
   ''' <returns>true bei Erfolg</returns>
   ''' <remarks></remarks>
   Private Shared Function mbOnWhiteList(ByVal oClientInfo As ClientInfo, ByVal oRequest As HttpRequest, ByVal sParam As String) As Boolean
      Dim oQueryParams As QueryParams

      oQueryParams = New QueryParams
      oQueryParams.AddParamString("ParamName", sParam)
      oQueryParams.AddParamString("PageName", oRequest.Path)
      mbOnWhiteList = DataMethods.gbDBExistsPQ(oClientInfo, "ParamName", "tsURLFilterWhiteList", "ParamName=@ParamName AND PageName=@PageName", oQueryParams, wfEnumDataSources.wfDataSourceData)
      If mbOnWhiteList Then Return True

      mbOnWhiteList = DataMethods.gbDBExistsPQ(oClientInfo, "ParamName", "tsURLFilterWhiteList", "ParamName='*' AND PageName=@PageName", oQueryParams, wfEnumDataSources.wfDataSourceData)

   End Function

End Class
