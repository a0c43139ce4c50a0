' Builds an order, purchase, reminder or report as HTML and hands it to MailTools.gbSaveMail as a
' stored mail record, either as the mail body or as an .htm file registered in tdDocuments and
' referenced by the mail. Where no recipient is given, the address is resolved through the order's
' contact, customer, supplier or prospect records. The glCreateOrderDocument and gabCreateOrderPDF
' overloads add no logic of their own: each fills in defaults and delegates to
' mlCreateOrderDocument. The PDF variant passes in a byte array, and that same array is what it
' returns.
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.Base.MailTools

Partial Public Class ToolFunctions
#Region "Send Order Mail"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Der Auftrag wird unverändert an die Empfängeradresse weitergeleitet. Die
    ''' Mitteilungstypennr. wird gesucht
    ''' </summary>
    ''' <param name="lOrderType">Einkauf, Verkauf, PPS, Bericht</param>
    ''' <param name="sEMailFrom">Wenn leer - Mail-Adresse des aktuellen Benutzers</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function glSendOrderMail(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType, Optional ByVal bAsHTML As Boolean = True, Optional ByVal sSubject As String = "", Optional ByVal sEMailFrom As String = "", Optional ByVal sEMailTo As String = "", Optional ByVal sNonHTMLBody As String = "") As Integer
        ' Holds the rendered order HTML; it is replaced by the result of gfsGetOrderHTML, and its
        ' sString is what reaches the mail body or the file.
        Dim sHTMLBody As New Sys.Tools.FastString
        Dim sBuf As String
        Dim lAddressID As Integer
        Dim sOrderNumber As String = ""
        Dim sType As String = ""

        ' Maps the order type to the key used below and by gfsGetOrderHTML. An enum value not
        ' listed leaves sType empty, so no lookup branch runs and the HTML is requested with an
        ' empty type.
        Select Case lOrderType
            Case wfEnumOrderType.Purchase
                sType = "Purchase"
            Case wfEnumOrderType.Sales
                sType = "Sales"
            Case wfEnumOrderType.Report
                sType = "Report"
                ' Reports have no order record to take a recipient from, so without an explicit
                ' address the function ends here and returns the Integer default 0, sending
                ' nothing.
                If sEMailTo = "" Then
                    Exit Function
                End If
            Case wfEnumOrderType.Reminder
                sType = "Reminder"
        End Select

        ' Also accepts "SalesOrders" and "PurchaseOrders" and normalises them. The first Select
        ' only ever yields the short names, so the long names cannot arrive through the shown
        ' path.
        Select Case sType
            Case "Sales", "SalesOrders"
                sType = "Sales"

                ' nach dem ersten Kontakt des Vorgangs mit einer Mailadresse suchen
                If sEMailTo = "" Then
                    sEMailTo = ""

                    ' Recipient resolution, tried in order: the order's ContactID in tdContacts.
                    ' If there is no contact, the customer's address in tdAddresses is used
                    ' instead.
                    lAddressID = glGetDBValue(oClientInfo, "ContactID", "tdSalesOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)

                    If lAddressID > 0 Then
                        sEMailTo = gsGetDBValue(oClientInfo, "Email", "tdContacts", "ContactID=" & lAddressID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    Else
                        Dim lCustomerID As Integer = glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                        lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                        sEMailTo = gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    End If
                    ' This fallback also runs when a contact or customer address exists but has an
                    ' empty Email. For example, ContactID 12 with a blank email moves on to the
                    ' prospect's address.
                    If sEMailTo = "" Then
                        Dim lProspectID As Integer = glGetDBValue(oClientInfo, "ProspectID", "tdSalesOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                        lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdProspects", "ProspectID=" & lProspectID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                        sEMailTo = gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    End If
                End If

                ' The order number is read whether or not a recipient was given; it names the .htm
                ' file in the non-HTML branch.
                sOrderNumber = gsGetDBValue(oClientInfo, "Ordernumber", "tdSalesOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)

                ' The default plain-text body is only used by the attachment branch. The HTML
                ' branch sends the rendered order instead.
                If sNonHTMLBody = "" Then
                    sNonHTMLBody = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Kunde, Ihnen wurde ein Beleg als E-Mail-Anhang gesendet.Öffnen Sie den Anhang mit Ihrem Browser. (empf. MS-Internet-Explorer ab Version 5.0)." & Sys.Tools.StringFunctions.vbCrLf() & "Sollte Ihr Browser einige Zeichen nicht korrekt darstellen, wählen Sie bitte unter Ansicht/Codierung -Unicode- aus.")
                End If
                ' Overwrites whatever ID the lookups left in lAddressID with the order's own
                ' AddressID. This value is what gets appended to the recipient string, not the
                ' contact's.
                lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)

            Case "Purchase", "PurchaseOrders"
                sType = "Purchase"

                ' nach dem ersten Kontakt des Vorgangs mit einer Mailadresse suchen
                If sEMailTo = "" Then
                    ' Purchase orders resolve the recipient as sales orders do, via contact and
                    ' then supplier address. There is no prospect fallback, so an empty supplier
                    ' email leaves sEMailTo empty.
                    lAddressID = glGetDBValue(oClientInfo, "ContactID", "tdPurchaseOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    If lAddressID > 0 Then
                        sEMailTo = gsGetDBValue(oClientInfo, "Email", "tdContacts", "ContactID=" & lAddressID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    Else
                        Dim lSupplierID As Integer = glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                        lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=" & lSupplierID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                        sEMailTo = gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    End If
                End If
                sOrderNumber = gsGetDBValue(oClientInfo, "Ordernumber", "tdPurchaseOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)

                If sNonHTMLBody = "" Then
                    sNonHTMLBody = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Kunde, Ihnen wurde ein Beleg als E-Mail-Anhang gesendet.Öffnen Sie den Anhang mit Ihrem Browser. (empf. MS-Internet-Explorer ab Version 5.0)." & Sys.Tools.StringFunctions.vbCrLf() & "Sollte Ihr Browser einige Zeichen nicht korrekt darstellen, wählen Sie bitte unter Ansicht/Codierung -Unicode- aus.")
                End If
                ' As for sales, the order's own AddressID replaces the lookup result before it is
                ' attached to the recipient.
                lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdPurchaseOrders", "OrderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)

            Case "Reminder"
                ' For reminders lOrderID is treated as a ReminderID in tdReminderResults.
                ' lAddressID is only set when the address is looked up here; with a
                ' caller-supplied recipient it stays 0.
                If sEMailTo = "" Then
                    Dim lCustomerID As Integer
                    lCustomerID = glGetDBValue(oClientInfo, "CustomerID", "tdReminderResults", "ReminderID=" & lOrderID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                    sEMailTo = gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID, , nDataSource:=wfEnumDataSources.wfDataSourceData)
                End If
        End Select
        ' The HTML is rendered after recipient resolution so that sType is already normalised; the
        ' fixed arguments (False, 100, four zero decimals) are passed unchanged on every call.
        sHTMLBody = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sType, False, 100, 0D, 0D, 0D, 0D)

        ' Absender ist die Mailadresse des Benutzers
        ' kann an die Funktion übergeben werden, oder wird vom aktuellen Benutzer geholt
        If sEMailFrom = "" Then
            ' The sender falls back to the current user's UserEmail from tsUsers, matched by
            ' initials. The default passed as the fifth argument covers a missing user row.
            sEMailFrom = gsGetDBValue(oClientInfo, "UserEmail", "tsUsers", "Userinitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "order@vendor.example", nDataSource:=wfEnumDataSources.wfDataSourceData)
        End If

        If bAsHTML Then
            ' Mail als HTML, im Text kein Anhang

            Dim lSalesContactTypeID As Integer = glGetDBValue(oClientInfo, "TypeID", "tdSalesContactTypes", "TypeDesc LIKE '%Email%'", lDefault:=1, nDataSource:=wfEnumDataSources.wfDataSourceData)
            Dim lMailID As Integer
            Dim lOutlookID As Integer
            MailTools.gbSaveMail(oClientInfo, lMailID, lOutlookID, sEMailFrom, sEMailTo & "$,$" & lAddressID, "", "", sSubject, Sys.Tools.StringFunctions.Replace(sHTMLBody.sString, "€", "&euro;", True), 0, True, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beleg gesendet"), Sys.Tools.DataTypeFunctions.gsCStr(lSalesContactTypeID), sSubject, "Offen")
            ' gbSaveMail reports the new mail's ID through lMailID. Any value of 0 or below is
            ' returned as 0, so callers can treat 0 as "not saved".
            If lMailID > 0 Then
                Return lMailID
            Else
                Return 0
            End If
        Else
            ' HTML in Datei schreiben und anhängen

            Dim sFile As String

            ' The target path is sDocPath, then the current database name, then the file name. The
            ' folder is not created here and is expected to exist.
            Dim osfsys = New dorrador.Sys.FileObjects.FileSystem()
            ' Dokumentenverzeichnis + Datenbank
            sFile = oClientInfo.sDocPath & "\" & oClientInfo.oClientProperties.sCurrentDatabase(True)

            ' Dokumentennamen
            If sOrderNumber <> "" Then
                ' Spaces are stripped from the order number, so "AB 1001" becomes "AB1001.htm".
                ' Without an order number every send writes to the same "Order.htm".
                sFile = sFile & "\" & Sys.Tools.StringFunctions.Replace(sOrderNumber, " ", "", True) & ".htm"
            Else
                sFile = sFile & "\Order.htm"
            End If

            Dim oFile As Sys.FileObjects.FileWriter
            ' The file is written with the same &euro; replacement as the HTML mail, and closed
            ' before the document row and mail are created.
            oFile = Sys.FileObjects.FileSystem.CreateTextFile(sFile, True)
            oFile.Write(Sys.Tools.StringFunctions.Replace(sHTMLBody.sString, "€", "&euro;", True))
            oFile.Close()

            ' Uses TOP 1 so that, when several contact types match "Email", a single TypeID is
            ' read; the default is again 1.
            Dim lSalesContactTypeID As Integer = glGetDBValue(oClientInfo, "TOP 1 TypeID", "tdSalesContactTypes", "TypeDesc LIKE '%Email%'", lDefault:=1, nDataSource:=wfEnumDataSources.wfDataSourceData)
            ' The new document ID is reserved before the INSERT so that the same value can be
            ' written to tdDocuments and passed to the mail.
            Dim lDocumentID As Integer = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")

            ' DocumentPath holds only the file name without the folder. The name is taken from
            ' the file written above.
            sBuf = "INSERT tdDocuments (DocumentID, UserName,CreationDate,DocumentType,DocumentDesc,DivisionNR,DocumentPath) " &
                    "VALUES( " & lDocumentID & "," &
                    gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," &
                    gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) &
                    ",1,'Order',0," &
                    gsStr2Sql(System.IO.Path.GetFileName(sFile)) &
                    ")"
            ' Registers the written file as a document with type 1, description 'Order' and
            ' division 0, dated with the client's booking date rather than the current time.
            Sys.Data.DataMethods2.glDBExecute(oClientInfo, sBuf)


            Dim lMailID As Integer
            Dim lOutlookID As Integer
            ' Unlike the HTML branch, the body is the plain text (default or caller's). The
            ' document ID is passed as the last argument to tie the stored .htm file to the mail.
            MailTools.gbSaveMail(oClientInfo, lMailID, lOutlookID, sEMailFrom, sEMailTo & "$,$" & lAddressID, "", "", sSubject, sNonHTMLBody, 0, True, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beleg gesendet"), Sys.Tools.DataTypeFunctions.gsCStr(lSalesContactTypeID), sSubject, "Offen", Sys.Tools.DataTypeFunctions.gsCStr(lDocumentID))
            If lMailID > 0 Then
                Return lMailID
            Else
                Return 0
            End If
        End If
    End Function
#End Region

#Region "Create Order Document"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Erzeugen eines PDF und einer HTML-Datei eines Vorgangs
    ''' </summary>
    ''' <param name="lOrderType">Auftrag, Angebot, Rechnung, Lieferschein</param>
    ''' <param name="bPrivate">Dokument ist privat</param>
    ''' <param name="sDocumentDesc">Name des Dokuments</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Shared Function glCreateOrderDocument(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer,
                                                            ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType,
                                                            Optional ByVal bPrivate As Boolean = True,
                                                            Optional ByVal sDocumentDesc As String = "",
                                                            Optional ByVal sUserGroupAll As String = "",
                                                            Optional ByVal sUserGroupRead As String = "",
                                                            Optional ByVal bAsPDF As Boolean = False) As Integer
        ' Fills mlCreateOrderDocument's remaining parameters with fixed values: False, Nothing,
        ' False, no document group, and smart report ID 0.
        Return mlCreateOrderDocument(oClientInfo, lOrderID, lFormID, lOrderType, bPrivate,
                                                                 sDocumentDesc, sUserGroupAll, sUserGroupRead,
                                                                 bAsPDF, False, Nothing, False, "", 0)
    End Function
    ''' <summary>
    ''' Erzeugen eines PDF und einer HTML-Datei eines Vorgangs (mit Dokumentengruppe)
    ''' </summary>
    ''' <param name="lOrderType">Auftrag, Angebot, Rechnung, Lieferschein</param>
    ''' <param name="bPrivate">Dokument ist privat</param>
    ''' <param name="sDocumentDesc">Name des Dokuments</param>
    ''' <param name="sDocumentGroup">Dokumentengruppe</param>
    Public Overloads Shared Function glCreateOrderDocument(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer,
                                                            ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType,
                                                            ByVal bPrivate As Boolean,
                                                            ByVal sDocumentDesc As String,
                                                            ByVal sUserGroupAll As String,
                                                            ByVal sUserGroupRead As String,
                                                            ByVal bAsPDF As Boolean,
                                                            ByVal sDocumentGroup As String) As Integer
        ' Same as the first overload but forwards the document group; the smart report ID stays 0.
        Return mlCreateOrderDocument(oClientInfo, lOrderID, lFormID, lOrderType, bPrivate,
                                                                 sDocumentDesc, sUserGroupAll, sUserGroupRead,
                                                                 bAsPDF, False, Nothing, False, sDocumentGroup, 0)
    End Function
    Public Overloads Shared Function glCreateOrderDocument(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer,
                                                            ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType,
                                                            ByVal bPrivate As Boolean,
                                                            ByVal sDocumentDesc As String,
                                                            ByVal sUserGroupAll As String,
                                                            ByVal sUserGroupRead As String,
                                                            ByVal bAsPDF As Boolean,
                                                            ByVal sDocumentGroup As String,
                                                            ByVal lSmartReportID As Integer) As Integer
        ' The fullest overload, forwarding both the document group and lSmartReportID; the other
        ' two overloads differ from it only in the defaults they supply.
        Return mlCreateOrderDocument(oClientInfo, lOrderID, lFormID, lOrderType, bPrivate,
                                                                 sDocumentDesc, sUserGroupAll, sUserGroupRead,
                                                                 bAsPDF, False, Nothing, False, sDocumentGroup, lSmartReportID)
    End Function

#End Region


#Region "PDF Functions"


    ''' <summary>Returns PDF file directly as byte array</summary>
    ''' <param name="oClientInfo">client info object</param>
    ''' <param name="lOrderID">ID of order (customer receipt)</param>
    ''' <param name="lFormID">ID of report/form</param>
    ''' <param name="lOrderType">type of sales order</param>
    ''' <returns>pdf file as byte array</returns>
    Public Overloads Shared Function gabCreateOrderPDF(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType) As Byte()
        ' Defaults bNoBackgroundDoc to False and continues down the chain to the overload that
        ' does the work.
        Return gabCreateOrderPDF(oClientInfo, lOrderID, lFormID, lOrderType, False)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Erzeugt eine PDF-Datei aus einem Auftrag und gibt diese als Byte-Array zurück
    ''' </summary>
    ''' <param name="lOrderType">Auftrag, Angebot, Rechnung, Lieferschein</param>
    ''' <returns>PDF-Datei als Byte-Array</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Shared Function gabCreateOrderPDF(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType, ByVal bNoBackgroundDoc As Boolean) As Byte()
        ' Defaults the smart report ID to 0.
        Return gabCreateOrderPDF(oClientInfo, lOrderID, lFormID, lOrderType, bNoBackgroundDoc, 0)
    End Function
    Public Overloads Shared Function gabCreateOrderPDF(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType, ByVal bNoBackgroundDoc As Boolean, ByVal lSmartReportID As Integer) As Byte()
        ' Starts as an empty array, so if mlCreateOrderDocument leaves it unchanged the caller
        ' gets zero bytes rather than Nothing.
        Dim abPdf() As Byte = {}

        ' Calls with bPrivate False and empty description and user groups, bAsPDF True, and True
        ' plus abPdf in the slots the document overloads fill with False and Nothing. The integer
        ' result of the call is ignored.
        mlCreateOrderDocument(oClientInfo, lOrderID, lFormID, lOrderType, False, "", "", "", True, True, abPdf, bNoBackgroundDoc, "", lSmartReportID)

        ' Returns abPdf as it stands after the call.
        Return (abPdf)

    End Function
#End Region


End Class
