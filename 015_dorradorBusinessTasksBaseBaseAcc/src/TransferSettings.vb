Imports System
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions


''' <summary>
''' Keeps per-division accounting transfer settings in tdTransferAccountingSettings, written from
''' and read back as dialog XML.
''' </summary>
Public Class TransferSettings


    ''' <summary>
    ''' Saves each child of DlgParams as a setting and returns True only if every INSERT or UPDATE
    ''' run reports exactly one affected row.
    ''' </summary>
    Public Shared Function gbSaveSettings(ByVal oClientInfo As ClientInfo, _
                                     ByVal oXML As XmlDocument) As Boolean

        Dim oParam As XmlNode
        Dim bSucc As Boolean = True
        Dim sSQL, sSQL2, sSQLIns, sSQLUpd, sSQLIns2, sSQLUpd2 As String
        Dim sPropName As String
        Dim sSettValue As String
        Dim bExists, bExists2 As Boolean
        Dim sDivision As String
        Dim lERPApp As Integer
        Dim bUseSettValue2 As Boolean

        ' Every statement and lookup below is limited to the client's division number.
        sDivision = CStr(oClientInfo.oClientProperties.lDivisionNr)

        oParam = oXML.selectSingleNode("//Call/Params/DlgParams")

        ' The $SettName$ and $SettValue$ placeholders are filled per node; $SettValue$ has no
        ' quotes in the template, so the replacement must be a complete SQL literal.
        sSQLUpd = "UPDATE tdTransferAccountingSettings " & _
            "SET SettingValue = $SettValue$ " & _
            "WHERE Setting = '$SettName$' " & _
            "AND DivisionNr = " & sDivision & ";"
        sSQLIns = "INSERT INTO tdTransferAccountingSettings " & _
            "(DivisionNr, Setting, SettingValue) " & _
            "VALUES (" & sDivision & ", '$SettName$', $SettValue$);"

        sSQLUpd2 = "UPDATE tdGeneralProperties " & _
            "SET PropertyValue = $SettValue$ " & _
            "WHERE PropertyName = '$SettName$' " & _
            "AND DivisionNr = " & sDivision & ";"
        sSQLIns2 = "INSERT INTO tdGeneralProperties " & _
            "(DivisionNr, PropertyName, PropertyValue) " & _
            "VALUES (" & sDivision & ", '$SettName$', $SettValue$);"

        ' lERPApp becomes the AppID used to look up the selected application.
        lERPApp = glCInt(gsGetXMLSubNodeText(oParam, "cboApplication"))

        ' Mirroring into tdGeneralProperties happens only when the selected application's
        ' AppComponent is exactly "Net".
        bUseSettValue2 = gsGetDBValue(oClientInfo, "AppComponent", "tdTransferAccountingApps", "AppID=" & lERPApp) = "Net"

        'Nun gehen wir alle Parameter durch und zerhauen dann den SQL-String entsprechend
        Dim oDlgParam As XmlNode
        ' Mid$(nodeName, 4) drops the first three characters of the node name, so a node named
        ' txtServer is stored as setting Server.
        For Each oDlgParam In oParam.childNodes


            ' Whether a row exists decides between UPDATE and INSERT, so each division holds at
            ' most one row per setting name.
            bExists = gbDBExists(oClientInfo, "SettingValue", "tdTransferAccountingSettings", _
                             "DivisionNr = " & sDivision & " AND " & _
                             "Setting = '" & Mid$(oDlgParam.nodeName, 4) & "'")
            sSQL = IIf(bExists, sSQLUpd, sSQLIns)
            sSQL = Replace(sSQL, "$SettName$", Mid$(oDlgParam.nodeName, 4))
            sSQL = Replace(sSQL, "$SettValue$", gsStr2Sql(oDlgParam.text))
            ' And does not short-circuit, so later settings are still written after a failure, and
            ' the result only records that one failed.
            bSucc = bSucc And (glDBExecute(oClientInfo, sSQL) = 1)

            'Neu: Bei buchhalterschnittstellen ben?tigen wir einen Zusatzeintrag im Mandantenfeld
            If bUseSettValue2 Then
                ' User and Password get fixed property names, and any other setting is prefixed
                ' with ERP, so Server becomes ERPServer.
                Select Case Mid$(oDlgParam.nodeName, 4)
                Case "User" : sPropName = "ERPUID"
                Case "Password" : sPropName = "ERPPWD"
                Case Else : sPropName = "ERP" & Mid$(oDlgParam.nodeName, 4)
                End Select

                'Wenn es sich um die ERP-Application selbst handelt, dann den Wert auf 'OfficeLine' ?ndern
                If sPropName = "ERPApplication" Then
                    sSettValue = oDlgParam.text
                    ' This overwrites the node in the caller's XmlDocument. The settings table
                    ' already received the original value above, and only the general property
                    ' gets OfficeLine.
                    oDlgParam.text = "OfficeLine"
                End If

                bExists2 = gbDBExists(oClientInfo, "PropertyValue", "tdGeneralProperties", _
                                    "DivisionNr = " & sDivision & " AND " & _
                                    "PropertyName = '" & sPropName & "'")
                ' This is the same update-or-insert choice, made against tdGeneralProperties.
                sSQL2 = IIf(bExists2, sSQLUpd2, sSQLIns2)
                sSQL2 = Replace(sSQL2, "$SettName$", sPropName)
                sSQL2 = Replace(sSQL2, "$SettValue$", gsStr2Sql(oDlgParam.text))
                bSucc = bSucc And (glDBExecute(oClientInfo, sSQL2) = 1)
            End If

        Next

        gbSaveSettings = bSucc

    End Function

    ''' <summary>
    ''' Returns the division's settings as a DlgParams XML string with one element per row, named by
    ''' the setting without the three-character prefix that the save strips.
    ''' </summary>
    Public Shared Function gsGetSettings(ByVal oClientInfo As ClientInfo) As String

        Dim oRS As Recordset
        Dim sRes As String
        Dim sValue As String

        sRes = "<DlgParams>" & vbCrLf

        oRS = grsGetDBRecordset(oClientInfo, "Setting,SettingValue", "tdTransferAccountingSettings", "DivisionNr=" & CStr(oClientInfo.oClientProperties.lDivisionNr))

        Do While Not oRS.EOF

            sValue = ""
            ' A NULL value is written as an empty element.
            If Not IsDBNull(oRS.Fields("SettingValue").Value) Then sValue = oRS.Fields("SettingValue").sValue
            ' Only the value is XML-encoded. The setting name is used directly as the element
            ' name.
            sRes = sRes & "<" & oRS.Fields("Setting").sValue & ">" & gsXMLEncode(sValue) & _
                                "</" & oRS.Fields("Setting").sValue & ">" & vbCrLf

            oRS.MoveNext()

        Loop

        oRS.Close()

        sRes = sRes & "</DlgParams>"

        gsGetSettings = sRes

    End Function

    ''' <summary>
    ''' Reads one setting value for the current division, with the name passed as a SQL literal.
    ''' </summary>
    Public Shared Function gsGetSetting(ByVal oClientInfo As ClientInfo, ByVal sSetting As String) As String

        gsGetSetting = gsGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", _
                        "DivisionNr=" & CStr(oClientInfo.oClientProperties.lDivisionNr) & " AND Setting=" & gsStr2Sql(sSetting))

    End Function

End Class
