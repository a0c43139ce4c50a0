' Stores and loads the dynamic-form settings for each site type in table
' tdCMSSiteTypeDynamicForms, keyed by SiteTypeID. Two pairs of methods do this. The interface pair
' gsGetConfig and gbUpdate exchange a RECORD-shaped document. The shared pair sConfig and bUpdate
' exchange a Param/Base document whose element names match what bUpdate reads. Both writers delete
' the row for the site type, insert the scalar columns, and then write the memo columns
' FieldInfos, GlobalFields and StatusFields separately as raw XML through gbUpdateMemo. Both
' readers splice those stored fragments back in as child elements, or put in empty elements when a
' column is empty.
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin

''' <summary>
''' Implements ICMSSiteTypeConfig through gbUpdate and gsGetConfig; the shared bUpdate and sConfig
''' are not part of that interface and are called on the class directly.
''' </summary>
Public Class ConfigDynamicForm
    Implements ICMSSiteTypeConfig

    ''' <summary>
    ''' speichert einen SiteConfigWizard
    ''' </summary>
    Public Function gbUpdate(ByVal oClientInfo As ClientInfo, ByVal oXML As Xml.XmlDocument) As Boolean Implements ICMSSiteTypeConfig.gbUpdate

        Dim lSiteTypeID As Integer
        Dim oNodeContainer As XmlNode
        Dim bOK As Boolean
        Dim sTable As String
        Dim sXML As String

        lSiteTypeID = glCInt(oXML.selectSingleNode("//*/SiteTypeID").text)
        oNodeContainer = oXML.selectSingleNode("//*/Params")
        ' The old row is removed first so the insert leaves one row for this SiteTypeID; the memo
        ' updates below find that new row by the same condition.
        glDBDelete(oClientInfo, "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID)

        ' gbInsertFromXML builds the row from the Params container, and its result is what the
        ' method returns; the memo updates below do not change it.
        bOK = gbInsertFromXML(oClientInfo, "tdCMSSiteTypeDynamicForms", oNodeContainer, "", "")

        ' Each memo column is written only when its element exists, and the element's outer XML,
        ' tag included, is stored; gsGetConfig later splices exactly that form back in. A missing
        ' element leaves the column as the insert left it.
        If oXML.selectSingleNode("//*/Listview") Is Nothing = False Then
            sXML = oXML.selectSingleNode("//*/Listview").xml
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "FieldInfos", sXML, "SiteTypeID=" & lSiteTypeID)
        End If

        ' The element here is spelled ListView2 with a capital V, unlike Listview above; XPath
        ' names are case sensitive, and gsGetConfig emits the same spellings.
        If oXML.selectSingleNode("//*/ListView2") Is Nothing = False Then
            sXML = oXML.selectSingleNode("//*/ListView2").xml
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "GlobalFields", sXML, "SiteTypeID=" & lSiteTypeID)
        End If

        If oXML.selectSingleNode("//*/StatusFields") Is Nothing = False Then
            sXML = oXML.selectSingleNode("//*/StatusFields").xml
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "StatusFields", sXML, "SiteTypeID=" & lSiteTypeID)
        End If


        Return bOK

    End Function

    Public Function gsGetConfig(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As String Implements ICMSSiteTypeConfig.gsGetConfig

        Dim oRS As Data.Recordset
        Dim sXML As String
        Dim sFieldInfos As String = String.Empty
        Dim sGlobalFields As String = String.Empty
        Dim sStatusFields As String = String.Empty

        Try

            ' A SiteTypeID of 0 gets a skeleton without a database read: a RECORD holding
            ' SiteTypeID 0 and empty Listview, ListView2 and StatusFields elements.
            If lSiteTypeID = 0 Then
                sXML = "<RECORD>"
                sXML = sXML & "<SiteTypeID>"
                sXML = sXML & lSiteTypeID
                sXML = sXML & "</SiteTypeID>"
                sXML = sXML & "<Listview>"
                sXML = sXML & "</Listview>"
                sXML = sXML & "<ListView2>"
                sXML = sXML & "</ListView2>"
                sXML = sXML & "<StatusFields>"
                sXML = sXML & "</StatusFields>"
                sXML = sXML & "</RECORD>"

            Else

                oRS = grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

                ' The memo values are copied out and then blanked or removed from the recordset,
                ' so gsRecord2Xml does not serialise them with the scalar columns; StatusFields is
                ' removed from the field collection rather than emptied like the other two.
                If oRS.EOF = False Then
                    sFieldInfos = oRS.Item("FieldInfos").sValue
                    oRS.Item("FieldInfos").Value = ""
                    sGlobalFields = oRS.Fields("GlobalFields").sValue
                    oRS.Fields("GlobalFields").Value = String.Empty
                    sStatusFields = oRS.Fields("StatusFields").sValue
                    oRS.Fields.Remove("StatusFields")
                End If

                ' An empty memo column, or one never read because no row exists, falls back to an
                ' empty element of the name gbUpdate looks for.
                If sFieldInfos.Length = 0 Then sFieldInfos = "<Listview></Listview>"
                If sGlobalFields.Length = 0 Then sGlobalFields = "<ListView2></ListView2>"
                If sStatusFields.Length = 0 Then sStatusFields = "<StatusFields></StatusFields>"

                sXML = gsRecord2Xml(oRS)
                ' Each Replace inserts its fragment just before the closing RECORD tag. The
                ' fragments therefore end up as the last children of RECORD in the order
                ' FieldInfos, GlobalFields, StatusFields.
                sXML = Replace(sXML, "</RECORD>", sFieldInfos & "</RECORD>")
                sXML = Replace(sXML, "</RECORD>", sGlobalFields & "</RECORD>")
                sXML = Replace(sXML, "</RECORD>", sStatusFields & "</RECORD>")

            End If

            gsGetConfig = sXML

            Exit Function

        Catch oEx As Exception

            ' Errors are logged and turned into an empty string instead of reaching the caller.
            oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.gsGetConfig ... " & oEx.Message)

            gsGetConfig = ""

        End Try

    End Function

    ''' <summary>
    ''' Saves a Param/Base document in the shape sConfig produces. It reads each setting by element
    ''' name, builds the INSERT for the scalar columns, replaces the row, and then writes the three
    ''' memo columns.
    ''' </summary>
    Public Shared Function bUpdate(ByVal oClientInfo As ClientInfo, ByVal oXML As Xml.XmlDocument) As Boolean

        Dim lSiteTypeID As Integer
        Dim lPKStatusID As Integer
        Dim lPKFromRecordID As Integer, lTempStatusID As Integer, lSaveAfterCheck As Integer
        Dim lTargetSubmitSiteID As Integer, lTargetSubmitSiteGroupID As Integer
        Dim sFieldInfos As String, sGlobalFields As String
        Dim sMailTarget As String, sMailSource As String, sMailSubject As String, lMailSiteID As Integer, lMailSiteGroupID As Integer
        Dim oRec As XmlNode
        Dim lTargetSubmitSiteID2 As Integer, lTargetSubmitSiteGroupID2 As Integer
        Dim sStatusFields As String = String.Empty
        Dim sEventName As String
        Dim sPKField As String
        Dim sTable As String, sReadRecordField As String
        Dim sSql As String

        Try

            ' Unlike gbUpdate, the text is assigned without glCInt and relies on implicit
            ' conversion; non-numeric text raises an error that ends in the catch block.
            lSiteTypeID = oXML.selectSingleNode("//SiteTypeID").text

            ' Every lookup below on oRec must find its element; a missing one yields Nothing, and
            ' reading its text throws before anything has been deleted.
            oRec = oXML.selectSingleNode("//Param/Base")

            'Damit beim Insert keine Feldnamen-Probleme auftreten, kann man die Werte alle von Hand zuweisen! Also "Manuell"!

            'Werte auslesen..
            sTable = oRec.selectSingleNode("TableName").text
            lPKStatusID = glCInt(oRec.selectSingleNode("PKStatusID").text)
            lPKFromRecordID = glCInt(oRec.selectSingleNode("PKFromRecordID").text)
            sPKField = oRec.selectSingleNode("PKField").text

            lTempStatusID = glCInt(oRec.selectSingleNode("TempStatusID").text)
            lSaveAfterCheck = glCInt(oRec.selectSingleNode("SaveAfterCheck").text)
            lTargetSubmitSiteID = glCInt(oRec.selectSingleNode("TargetSubmitSiteID").text)
            lTargetSubmitSiteGroupID = glCInt(oRec.selectSingleNode("TargetSubmitSiteGroupID").text)
            ' Listview, ListView2 and StatusFields are read as outer XML so the stored value keeps
            ' its own root element, which sConfig appends unchanged.
            sFieldInfos = oRec.selectSingleNode("Listview").xml
            sGlobalFields = oRec.selectSingleNode("ListView2").xml
            sMailTarget = oRec.selectSingleNode("MailTarget").text
            sMailSource = oRec.selectSingleNode("MailSource").text
            sMailSubject = oRec.selectSingleNode("MailSubject").text
            lMailSiteID = glCInt(oRec.selectSingleNode("MailSiteID").text)
            lMailSiteGroupID = glCInt(oRec.selectSingleNode("MailSiteGroupID").text)
            lTargetSubmitSiteID2 = glCInt(oRec.selectSingleNode("TargetSubmitSiteID2").text)
            lTargetSubmitSiteGroupID2 = glCInt(oRec.selectSingleNode("TargetSubmitSiteGroupID2").text)
            sEventName = oRec.selectSingleNode("EventName").text
            sReadRecordField = oRec.selectSingleNode("ReadRecordField").text
            sStatusFields = oRec.selectSingleNode("StatusFields").xml

            'Neu auf Sql Umgestellt
            sSql = "Insert tdCMSSiteTypeDynamicForms(SiteTypeID,TableName,PKStatusID,PKField,PKFromRecordID,TempStatusID,SaveAfterCheck,TargetSubmitSiteID,TargetSubmitSiteGroupID,MailTarget,MailSubject,MailSiteID,MailSiteGroupID,MailSource,EventName,TargetSubmitSiteID2,TargetSubmitSiteGroupID2,ReadRecordField) " & _
                " Values($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$,$16$,$17$,$18$)"
            ' Placeholders carry a dollar sign on both sides, so replacing $1$ cannot hit $10$ to
            ' $18$: in $10$ the character after $1 is 0, not $. String values go through
            ' gsStr2Sql, and integers go in as their decimal text.
            sSql = Replace(sSql, "$1$", lSiteTypeID)
            sSql = Replace(sSql, "$2$", gsStr2Sql(sTable))
            sSql = Replace(sSql, "$3$", lPKStatusID)
            sSql = Replace(sSql, "$4$", gsStr2Sql(sPKField))
            sSql = Replace(sSql, "$5$", lPKFromRecordID)
            sSql = Replace(sSql, "$6$", lTempStatusID)
            sSql = Replace(sSql, "$7$", lSaveAfterCheck)
            sSql = Replace(sSql, "$8$", lTargetSubmitSiteID)
            sSql = Replace(sSql, "$9$", lTargetSubmitSiteGroupID)
            sSql = Replace(sSql, "$10$", gsStr2Sql(sMailTarget))
            sSql = Replace(sSql, "$11$", gsStr2Sql(sMailSubject))
            sSql = Replace(sSql, "$12$", lMailSiteID)
            sSql = Replace(sSql, "$13$", lMailSiteGroupID)
            sSql = Replace(sSql, "$14$", gsStr2Sql(sMailSource))
            sSql = Replace(sSql, "$15$", gsStr2Sql(sEventName))
            sSql = Replace(sSql, "$16$", lTargetSubmitSiteID2)
            sSql = Replace(sSql, "$17$", lTargetSubmitSiteGroupID2)
            sSql = Replace(sSql, "$18$", gsStr2Sql(sReadRecordField))

            ' The delete runs only after all values are read and the statement is built, so
            ' malformed input throws before the existing row is touched. The memo columns are not
            ' in the INSERT and are filled afterwards by gbUpdateMemo, which addresses the new row
            ' by SiteTypeID.
            glDBDelete(oClientInfo, "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID)
            glDBExecute(oClientInfo, sSql)

            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "FieldInfos", sFieldInfos, "SiteTypeID=" & lSiteTypeID)
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "GlobalFields", sGlobalFields, "SiteTypeID=" & lSiteTypeID)
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "StatusFields", sStatusFields, "SiteTypeID=" & lSiteTypeID)

            Return True

        Catch oEx As Exception
            bUpdate = False

            ' The failure is logged and rethrown as wfAppException with the same message, so the
            ' caller sees an exception rather than a False result.
            oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.bUpdate ... " & oEx.Message)

            Throw New wfAppException("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.bUpdate ... " & oEx.Message)

        End Try


    End Function

    ''' <summary>
    ''' Reads the row for a site type and renders it as the Param/Base document that bUpdate
    ''' accepts, using the same element names in both directions.
    ''' </summary>
    Public Shared Function sConfig(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As String


        Dim sReturn As String
        Dim sTable As String = ""
        Dim lPKStatusID As Integer, lPKFromRecordID As Integer
        Dim sPKField As String = ""
        Dim lTempStatusID As Integer, lSaveAfterCheck As Integer
        Dim lTargetSubmitSiteID As Integer, lTargetSubmitSiteGroupID As Integer
        Dim lTargetSubmitSiteID2 As Integer, lTargetSubmitSiteGroupID2 As Integer
        Dim sFieldInfos As String = ""
        Dim sGlobalFields As String = ""
        Dim sMailTarget As String = "", sMailSource As String = "", sMailSubject As String = "", lMailSiteID As Integer, lMailSiteGroupID As Integer
        Dim sEventName As String = ""
        Dim sReadRecordField As String = ""
        Dim sStatusFields As String = String.Empty
        Dim oRS As Data.Recordset


        Try

            oRS = grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' With no row, every setting stays at its default of 0 or an empty string, and the
            ' document is still built with the given SiteTypeID.
            If oRS.EOF = False Then
                sTable = oRS.Item("TableName").sValue
                lPKStatusID = oRS.Item("PKStatusID").lValue
                sPKField = oRS.Item("PKField").sValue
                lPKFromRecordID = oRS.Item("PKFromRecordID").lValue
                lTempStatusID = oRS.Item("TempStatusID").lValue
                lSaveAfterCheck = oRS.Item("SaveAfterCheck").lValue
                lTargetSubmitSiteID = oRS.Item("TargetSubmitSiteID").lValue
                lTargetSubmitSiteGroupID = oRS.Item("TargetSubmitSiteGroupID").lValue
                sFieldInfos = oRS.Item("FieldInfos").sValue
                sGlobalFields = oRS.Fields("GlobalFields").sValue
                sMailTarget = oRS.Item("MailTarget").sValue
                sMailSource = oRS.Item("MailSource").sValue
                sMailSubject = oRS.Item("MailSubject").sValue
                lMailSiteID = oRS.Item("MailSiteID").lValue
                lMailSiteGroupID = oRS.Item("MailSiteGroupID").lValue
                sEventName = oRS.Item("EventName").sValue
                lTargetSubmitSiteID2 = oRS.Item("TargetSubmitSiteID2").lValue
                lTargetSubmitSiteGroupID2 = oRS.Item("TargetSubmitSiteGroupID2").lValue
                sReadRecordField = oRS.Item("ReadRecordField").sValue
                sStatusFields = oRS.Item("StatusFields").sValue

            End If

            sReturn = "<Param>"
            sReturn = sReturn & "<SiteTypeID>" & lSiteTypeID & "</SiteTypeID>"
            sReturn = sReturn & "<Base>"
            ' String settings are escaped with SecurityElement.Escape so characters such as < and
            ' & stay text; integers need no escaping. For example, a MailSubject of A&B is written
            ' as A&amp;B.
            sReturn = sReturn & "<TableName>" & System.Security.SecurityElement.Escape(sTable) & "</TableName>"
            sReturn = sReturn & "<PKStatusID>" & lPKStatusID & "</PKStatusID>"
            sReturn = sReturn & "<PKFromRecordID>" & lPKFromRecordID & "</PKFromRecordID>"
            sReturn = sReturn & "<PKField>" & System.Security.SecurityElement.Escape(sPKField) & "</PKField>"

            sReturn = sReturn & "<TempStatusID>" & lTempStatusID & "</TempStatusID>"
            sReturn = sReturn & "<SaveAfterCheck>" & lSaveAfterCheck & "</SaveAfterCheck>"
            sReturn = sReturn & "<TargetSubmitSiteID>" & lTargetSubmitSiteID & "</TargetSubmitSiteID>"
            sReturn = sReturn & "<TargetSubmitSiteGroupID>" & lTargetSubmitSiteGroupID & "</TargetSubmitSiteGroupID>"
            sReturn = sReturn & "<MailTarget>" & System.Security.SecurityElement.Escape(sMailTarget) & "</MailTarget>"
            sReturn = sReturn & "<MailSource>" & System.Security.SecurityElement.Escape(sMailSource) & "</MailSource>"
            sReturn = sReturn & "<MailSubject>" & System.Security.SecurityElement.Escape(sMailSubject) & "</MailSubject>"
            sReturn = sReturn & "<MailSiteID>" & lMailSiteID & "</MailSiteID>"
            sReturn = sReturn & "<MailSiteGroupID>" & lMailSiteGroupID & "</MailSiteGroupID>"
            sReturn = sReturn & "<EventName>" & System.Security.SecurityElement.Escape(sEventName) & "</EventName>"
            sReturn = sReturn & "<TargetSubmitSiteID2>" & lTargetSubmitSiteID2 & "</TargetSubmitSiteID2>"
            sReturn = sReturn & "<TargetSubmitSiteGroupID2>" & lTargetSubmitSiteGroupID2 & "</TargetSubmitSiteGroupID2>"
            sReturn = sReturn & "<ReadRecordField>" & System.Security.SecurityElement.Escape(sReadRecordField) & "</ReadRecordField>"
            ' Memo columns already hold element markup and are appended unescaped; an empty column
            ' becomes an empty element of the name bUpdate reads.
            If sFieldInfos = "" Then
                sReturn = sReturn & "<Listview>"
                sReturn = sReturn & "</Listview>"
            Else
                sReturn = sReturn & sFieldInfos
            End If
            If sGlobalFields = String.Empty Then
                sReturn = sReturn & "<ListView2>"
                sReturn = sReturn & "</ListView2>"
            Else
                sReturn = sReturn & sGlobalFields
            End If
            If sStatusFields = String.Empty Then
                sReturn = sReturn & "<StatusFields>"
                sReturn = sReturn & "</StatusFields>"
            Else
                sReturn = sReturn & sStatusFields
            End If

            sReturn = sReturn & "</Base>"
            sReturn = sReturn & "</Param>"

            Return sReturn

        Catch oEx As Exception

            sConfig = ""

            ' The error is logged and rethrown as wfAppException, so callers get an exception
            ' rather than the empty string.
            oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.sConfig ... " & oEx.Message)

            Throw New wfAppException("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.sConfig ... " & oEx.Message)

        End Try

    End Function

End Class
