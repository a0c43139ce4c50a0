' Saves and loads site-type settings as XML for two tables. gbUpdate and gsGetConfig implement
' ICMSSiteTypeConfig on tdCMSSiteTypeShoppingCartCreateOrder: saving deletes the row for the
' SiteTypeID, reinserts it from the Params node and then writes the ListView XML into the
' CartFields memo, while loading rebuilds a RECORD document with that XML spliced back in. The
' shared bUpdate and sConfig do the same round trip on tdCMSSiteTypeDynamicForms using a
' Param/Base layout, so the element names sConfig writes must match the ones bUpdate reads. Each
' write is delete, then insert, then memo updates, because the memo updates find the row by
' SiteTypeID.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.DataTypeFunctions

Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Base
Imports dorrador.Sys.Tools
Imports System.Web.HttpUtility


Imports dorrador.BusinessTasks.CMS.wfCMSShoppingCart.wfCMSShoppingCart
Imports dorrador.BusinessTasks.CMS.wfSalesOrders.wfSalesOrders
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin
Imports dorrador.BusinessTasks.CMS.wfASPCMS.wfASPCMS
Imports dorrador.BusinessTasks.CMS.wfASPCMS.wfASPCMSFunctions
Imports dorrador.Sys.Tools.wfAppException


Public Class ConfigShoppingCartCreateOrder
    Implements ICMSSiteTypeConfig


#Region "Interface implementations"

    ''' <summary>
    ''' Only the gbInsertFromXML result is returned; the results of glDBDelete and gbUpdateMemo are
    ''' not checked, and nothing here catches exceptions.
    ''' </summary>
    Function gbUpdate(ByVal oClientInfo As ClientInfo, ByVal oXML As Sys.Xml.XmlDocument) As Boolean Implements ICMSSiteTypeConfig.gbUpdate

        ' The pattern takes the first SiteTypeID element found anywhere below some parent element
        ' in the posted document.
        Dim lSiteTypeID As Integer = glCInt(oXML.selectSingleNode("//*/SiteTypeID").text)
        Dim oParamsNode As dorrador.Sys.Xml.XmlNode = oXML.selectSingleNode("//*/Params")

        Dim bOk As Boolean

        'First delete the SiteTypeSettings
        glDBDelete(oClientInfo, "tdCMSSiteTypeShoppingCartCreateOrder", "SiteTypeID=" & lSiteTypeID)

        'Reinsert
        bOk = gbInsertFromXML(oClientInfo, "tdCMSSiteTypeShoppingCartCreateOrder", oParamsNode, "", "")

        ' The outer xml is kept, so the ListView tags themselves are stored, and gsGetConfig can
        ' splice the memo back into the record unchanged.
        Dim sCartFields As String = oXML.selectSingleNode("//*/ListView").xml
        'Update listview
        gbUpdateMemo(oClientInfo, "tdCMSSiteTypeShoppingCartCreateOrder", "CartFields", sCartFields, "SiteTypeID=" & lSiteTypeID)

        ' The memo update above must come after the insert, because it targets the row by
        ' SiteTypeID; if it ran before the delete, the row it wrote to would be gone.
        Return bOk

    End Function


    ''' <summary>
    ''' Returns the editor XML for a site type: a fixed skeleton when lSiteTypeID is 0, otherwise
    ''' the stored row with its CartFields XML appended. On any exception it logs and returns an
    ''' empty string, so callers get "" instead of an exception.
    ''' </summary>
    Public Function gsGetConfig(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As String Implements ICMSSiteTypeConfig.gsGetConfig

        Dim sXMLParams, sCartFields As String
        Dim oRS As Recordset

        Try

            ' For 0 the result is
            ' "<RECORD><SiteTypeID>0</SiteTypeID><CartFields></CartFields></RECORD>", with no
            ' ListView element, unlike the branch that reads the database.
            If lSiteTypeID = 0 Then 'New entry...make sample data

                sXMLParams = "<RECORD>"    'Open Document Root

                sXMLParams &= "<SiteTypeID>" & lSiteTypeID & "</SiteTypeID>"

                sXMLParams &= "<CartFields>" & "</CartFields>"

                sXMLParams &= "</RECORD>"   'Close root

            Else

                'Get the records
                oRS = grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteTypeShoppingCartCreateOrder", "SiteTypeID=" & lSiteTypeID, "", "", wfEnumDataSources.wfDataSourceData)

                If Not oRS.EOF Then  'There are records

                    ' The stored XML is read before the field is blanked, because the blanking
                    ' below would otherwise lose it.
                    sCartFields = oRS.Item("CartFields").sValue

                    'Clear Listview Fields, as they will be added afteward again
                    oRS.Item("CartFields").Value = ""

                Else

                    ' Without a row there is no stored list, so an empty ListView element is
                    ' used. This keeps the editor from missing the node.
                    sCartFields = "<ListView></ListView>"

                End If

                ' Because CartFields was blanked, the record XML carries an empty CartFields
                ' element, and the stored ListView markup is appended once as real XML rather than
                ' as field text.
                sXMLParams = gsRecord2Xml(oRS)

                'Insert cart features (normel fields are done automatically during recordset retrieval)
                sXMLParams = Replace(sXMLParams, "</RECORD>", sCartFields & "</RECORD>", True)

            End If

            gsGetConfig = sXMLParams

        Catch ex As Exception
            ' The log text names a different class path than this one, so log searches should use
            ' the message tail.
            oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInShoppingCart.ConfigShoppingCartCreateOrder.gsGetConfig ... " & ex.Message)
            Return ""
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Writes the Param/Base document produced by sConfig into tdCMSSiteTypeDynamicForms. Any
    ''' failure is logged and rethrown as wfAppException, so callers see either True or an
    ''' exception, never False.
    ''' </summary>
    Public Shared Function bUpdate(ByVal oClientInfo As ClientInfo, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
        Try
            ' CInt throws on non-numeric text, which lands in the Catch below; the other numeric
            ' fields go through glCInt.
            Dim lSiteTypeID As Integer = CInt(oXML.selectSingleNode("//SiteTypeID").text)
            Dim oItem As dorrador.Sys.Xml.XmlNode = oXML.selectSingleNode("//Param/Base")

            Dim sTableName As String
            Dim lPKStatusID As Integer
            Dim lPKFromRecordID As Integer
            Dim sPKField As String
            Dim lTempStatusID As Integer
            Dim sMailTarget As String
            Dim sMailSource As String
            Dim sMailSubject As String
            Dim lMailSiteID As Integer
            Dim lMailSiteGroupID As Integer
            Dim lSaveAfterCheck As Integer
            Dim lTargetSubmitSiteID2 As Integer
            Dim lTargetSubmitSiteGroupID2 As Integer
            Dim sEventName As String
            Dim sReadRecordField As String


            Dim sXMLList As String
            Dim sXMLList2 As String
            Dim lTargetSubmitSiteID As Integer
            Dim lTargetSubmitSiteGroupID As Integer

            sTableName = oItem.selectSingleNode("TableName").text
            lPKStatusID = glCInt(oItem.selectSingleNode("PKStatusID").text)
            lPKFromRecordID = glCInt(oItem.selectSingleNode("PKFromRecordID").text)
            sPKField = oItem.selectSingleNode("PKField").text
            lTempStatusID = glCInt(oItem.selectSingleNode("TempStatusID").text)
            lSaveAfterCheck = glCInt(oItem.selectSingleNode("SaveAfterCheck").text)
            lTargetSubmitSiteID = glCInt(oItem.selectSingleNode("TargetSubmitSiteID").text)
            lTargetSubmitSiteGroupID = glCInt(oItem.selectSingleNode("TargetSubmitSiteGroupID").text)
            ' XPath matching is case-sensitive, so "Listview" and "ListView2" must keep exactly
            ' the spelling sConfig writes. The outer xml, tags included, is what gets stored.
            sXMLList = oItem.selectSingleNode("Listview").xml
            sXMLList2 = oItem.selectSingleNode("ListView2").xml
            sMailTarget = oItem.selectSingleNode("MailTarget").text
            sMailSource = oItem.selectSingleNode("MailSource").text
            sMailSubject = oItem.selectSingleNode("MailSubject").text
            lMailSiteID = glCInt(oItem.selectSingleNode("MailSiteID").text)
            lMailSiteGroupID = glCInt(oItem.selectSingleNode("MailSiteGroupID").text)
            lTargetSubmitSiteID2 = glCInt(oItem.selectSingleNode("TargetSubmitSiteID2").text)
            lTargetSubmitSiteGroupID2 = glCInt(oItem.selectSingleNode("TargetSubmitSiteGroupID2").text)
            sEventName = oItem.selectSingleNode("EventName").text
            sReadRecordField = oItem.selectSingleNode("ReadRecordField").text

            Dim sSqlCom As String

            ' Each $n$ marker is tied to a column by position in the column list, not by
            ' declaration order. For example, $10$ is MailTarget and $14$ is MailSource. Any new
            ' column needs a matching marker and Replace call.
            sSqlCom = "Insert tdCMSSiteTypeDynamicForms(SiteTypeID,TableName,PKStatusID,PKField,PKFromRecordID,TempStatusID,SaveAfterCheck,TargetSubmitSiteID,TargetSubmitSiteGroupID,MailTarget,MailSubject,MailSiteID,MailSiteGroupID,MailSource,EventName,TargetSubmitSiteID2,TargetSubmitSiteGroupID2,ReadRecordField)  Values($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$,$16$,$17$,$18$)"
            ' Numeric values are placed as plain digits. With lSiteTypeID 7, "$1$" becomes 7, and
            ' the "$10$" to "$18$" markers are untouched because each of them has a digit, not
            ' "$", after "$1". Text values go through gsStr2Sql first.
            sSqlCom = Replace(sSqlCom, "$1$", lSiteTypeID, True)
            sSqlCom = Replace(sSqlCom, "$2$", gsStr2Sql(sTableName), True)
            sSqlCom = Replace(sSqlCom, "$3$", lPKStatusID, True)
            sSqlCom = Replace(sSqlCom, "$4$", gsStr2Sql(sPKField), True)
            sSqlCom = Replace(sSqlCom, "$5$", lPKFromRecordID, True)
            sSqlCom = Replace(sSqlCom, "$6$", lTempStatusID, True)
            sSqlCom = Replace(sSqlCom, "$7$", lSaveAfterCheck, True)
            sSqlCom = Replace(sSqlCom, "$8$", lTargetSubmitSiteID, True)
            sSqlCom = Replace(sSqlCom, "$9$", lTargetSubmitSiteGroupID, True)
            sSqlCom = Replace(sSqlCom, "$10$", gsStr2Sql(sMailTarget), True)
            sSqlCom = Replace(sSqlCom, "$11$", gsStr2Sql(sMailSubject), True)
            sSqlCom = Replace(sSqlCom, "$12$", lMailSiteID, True)
            sSqlCom = Replace(sSqlCom, "$13$", lMailSiteGroupID, True)
            sSqlCom = Replace(sSqlCom, "$14$", gsStr2Sql(sMailSource), True)
            sSqlCom = Replace(sSqlCom, "$15$", gsStr2Sql(sEventName), True)
            sSqlCom = Replace(sSqlCom, "$16$", lTargetSubmitSiteID2, True)
            sSqlCom = Replace(sSqlCom, "$17$", lTargetSubmitSiteGroupID2, True)
            sSqlCom = Replace(sSqlCom, "$18$", gsStr2Sql(sReadRecordField), True)
            'First delete the SiteTypeSettings
            glDBDelete(oClientInfo, "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID)
            ' Deleting first means re-saving a site type replaces its row rather than adding a
            ' second one that sConfig might read.
            glDBExecute(oClientInfo, sSqlCom)

            'Update listview
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "FieldInfos", sXMLList, "SiteTypeID=" & lSiteTypeID)

            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeDynamicForms", "GlobalFields", sXMLList2, "SiteTypeID=" & lSiteTypeID)


            Return True


        Catch ex As Exception
            bUpdate = False
            ' The same message is logged and then rethrown, so the caller's handler receives the
            ' text as well.
            oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.bUpdate ... " & ex.Message)
            Throw New wfAppException("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.bUpdate ... " & ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Builds the Param/Base XML that bUpdate reads. When no row exists, every integer defaults to
    ''' 0 and every string to empty, so a new site type gets a complete document with all elements
    ''' present.
    ''' </summary>
    Public Shared Function sConfig(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As String
        Try

            Dim oRS As Recordset

            Dim sTableName As String = ""
            Dim lPKStatusID As Integer = Nothing
            Dim lPKFromRecordID As Integer = Nothing
            Dim sPKField As String = ""
            Dim lTempStatusID As Integer = Nothing
            Dim sFieldInfos As String = ""
            Dim sGlobalFields As String = String.Empty
            Dim sMailTarget As String = ""
            Dim sMailSource As String = ""
            Dim sMailSubject As String = ""
            Dim lMailSiteID As Integer = Nothing
            Dim lMailSiteGroupID As Integer = Nothing
            Dim lSaveAfterCheck As Integer = Nothing
            Dim lTargetSubmitSiteID2 As Integer = Nothing
            Dim lTargetSubmitSiteGroupID2 As Integer = Nothing
            Dim sEventName As String = ""

            Dim sReadRecordField As String = ""

            Dim lTargetSubmitSiteID As Integer = Nothing
            Dim lTargetSubmitSiteGroupID As Integer = Nothing


            ' Only the first row returned is used if several share the SiteTypeID.
            oRS = grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteTypeDynamicForms", "SiteTypeID=" & lSiteTypeID, "", "", wfEnumDataSources.wfDataSourceData)
            If Not oRS.EOF Then
                sTableName = oRS.Item("TableName").sValue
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
            End If

            Dim sReturn As String

            sReturn = "<Param>"
            sReturn &= "<SiteTypeID>" & lSiteTypeID & "</SiteTypeID>"

            sReturn &= "<Base>"

            ' SecurityElement.Escape turns the characters <, >, &, " and ' into entities, so a
            ' MailSubject of "A & B" is written as "A &amp; B" and the document stays well-formed.
            sReturn &= "<TableName>" & System.Security.SecurityElement.Escape(sTableName) & "</TableName>"
            sReturn &= "<PKStatusID>" & lPKStatusID & "</PKStatusID>"
            sReturn &= "<PKFromRecordID>" & lPKFromRecordID & "</PKFromRecordID>"
            sReturn &= "<PKField>" & System.Security.SecurityElement.Escape(sPKField) & "</PKField>"
            sReturn &= "<TempStatusID>" & lTempStatusID & "</TempStatusID>"
            sReturn &= "<SaveAfterCheck>" & lSaveAfterCheck & "</SaveAfterCheck>"
            sReturn &= "<TargetSubmitSiteID>" & lTargetSubmitSiteID & "</TargetSubmitSiteID>"
            sReturn &= "<TargetSubmitSiteGroupID>" & lTargetSubmitSiteGroupID & "</TargetSubmitSiteGroupID>"

            sReturn &= "<MailTarget>" & System.Security.SecurityElement.Escape(sMailTarget) & "</MailTarget>"
            sReturn &= "<MailSource>" & System.Security.SecurityElement.Escape(sMailSource) & "</MailSource>"
            sReturn &= "<MailSubject>" & System.Security.SecurityElement.Escape(sMailSubject) & "</MailSubject>"
            sReturn &= "<MailSiteID>" & lMailSiteID & "</MailSiteID>"
            sReturn &= "<MailSiteGroupID>" & lMailSiteGroupID & "</MailSiteGroupID>"

            sReturn &= "<EventName>" & System.Security.SecurityElement.Escape(sEventName) & "</EventName>"
            sReturn &= "<TargetSubmitSiteID2>" & lTargetSubmitSiteID2 & "</TargetSubmitSiteID2>"
            sReturn &= "<TargetSubmitSiteGroupID2>" & lTargetSubmitSiteGroupID2 & "</TargetSubmitSiteGroupID2>"


            sReturn &= "<ReadRecordField>" & System.Security.SecurityElement.Escape(sReadRecordField) & "</ReadRecordField>"

            ' FieldInfos already holds a complete Listview element, which is appended raw. When it
            ' is empty, an empty element is written so that bUpdate's lookup of "Listview" still
            ' finds a node.
            If sFieldInfos = "" Then
                sReturn &= "<Listview>" & "</Listview>"
            Else
                sReturn &= sFieldInfos
            End If

            ' The same fallback applies to GlobalFields and the "ListView2" element that bUpdate
            ' reads.
            If sGlobalFields = String.Empty Then
                sReturn &= "<ListView2>" & "</ListView2>"
            Else
                sReturn &= sGlobalFields
            End If

            sReturn &= "</Base>" & "</Param>"

            sConfig = sReturn

        Catch ex As Exception
            sConfig = ""
            ' As in bUpdate, the error is logged and rethrown as wfAppException, so callers get an
            ' exception rather than an empty string.
            oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.sConfig ... " & ex.Message)
            Throw New wfAppException("Unerwarteter Fehler in wfCMSAddInDynamicForm.ConfigDynamicForm.sConfig ... " & ex.Message)

        End Try

    End Function

End Class
