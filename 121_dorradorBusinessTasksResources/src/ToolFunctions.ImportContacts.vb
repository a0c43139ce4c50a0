' Imports contact entries from an XML document into the tdAddresses and tdContacts tables. Every
' child element of every wfContacts element is one entry, and its EntryID is looked up in
' tdContacts.OutlookEntryID. A match updates that contact and the address it points to. With no
' match, msDoubleCheck decides whether an existing address is updated and reused or a new address
' is inserted, and then a new contact linked to that address is inserted with the EntryID stored.
' An entry counts as a company whenever CompanyName is non-empty, which decides which columns are
' written. The result is True only after all entries are written; a missing root or a parse error
' gives False, and other failures are logged and rethrown.
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Drawing.Graphics
Imports System.Drawing.Brushes
Imports System.Drawing.Pens
Imports System.Drawing.SystemIcons
Imports System.Drawing.Color
Imports System.Drawing.Imaging

Imports System.Web
Imports System.Web.Mail
Imports System.Text.RegularExpressions

Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.BaseNumberFormat
Imports dorrador.Sys.Background.OutlookFunctions
Imports dorrador.Sys.Main.SysProtocol
Imports dorrador.Sys.Main.SysLanguage
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.DataAnalysisFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Platform
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks
Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Tools
Imports dorrador.BusinessTasks.Logistic
Imports dorrador.BusinessTasks.Messages
Imports dorrador.BusinessTasks.Configuration
Imports dorrador.BusinessTasks.FileStorageFunctions
Imports dorrador.Sys.Main.SysPermissions

Partial Public Class ToolFunctions

#Region "Public methods"

    ''' <summary>
    ''' Returns True once every entry has been written, and False when the document has no root
    ''' element or reports a parse error. Each entry is sent to the database as separate SQL
    ''' statements through glDBExecute. Writes for entries handled before a failure are not undone
    ''' by this method.
    ''' </summary>
    Public Shared Function gbImportContactsXML(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
        ByVal oXML As dorrador.Sys.Xml.XmlDocument) As Boolean

        Dim oEntriesRoot As dorrador.Sys.Xml.XmlNode
        Dim oEntries As dorrador.Sys.Xml.XmlNode
        Dim oEntryNode As dorrador.Sys.Xml.XmlNode
        Dim lContactID As Integer
        Dim lAddressID As Integer
        ' Holds a Boolean flag despite the string-style prefix: True when the current entry has a
        ' non-empty CompanyName.
        Dim sCompanyMode As Boolean
        Dim sMatchCode As String
        ' Reused for every SQL statement built here, both for addresses and for contacts, each
        ' executed before the next is built.
        Dim sCreateMCAddresses As String
        Dim sContactMatchcode As String
        Dim sCondition As String
        ' Initialised only once, outside the loops, so its value carries over from one entry to
        ' the next unless msDoubleCheck changes it.
        Dim sName1 As String = ""
        Dim sCreateAddAddresses() As String
        Dim sAddressNumber As String
        Dim lCreateAddContacts As Integer
        Dim sContactNumber As String

        ' Start from failure so that the early exits below report False without setting the result
        ' again.
        gbImportContactsXML = False

        'Check the XML structure
        Try
            ' Reading the root is guarded so that an exception is logged together with the
            ' parser's reason before it propagates.
            oEntriesRoot = oXML.documentElement
            If oEntriesRoot Is Nothing Then
                ' A document without a root element imports nothing and returns False.
                Exit Function
            End If
        Catch ex As Exception
            oClientInfo.LogSysEvent _
            ("Error in wfResources.Toolfunctions.gbImportContactsXML:" & vbCrLf & ex.Message & oXML.parseError.reason)

            ' The exception is rethrown after logging, so callers see the failure rather than a
            ' False result.
            Throw ex
        End Try


        ' A non-Nothing parseError is treated as a failed parse: the reason is logged and nothing
        ' is imported.
        If Not oXML.parseError Is Nothing Then
            oClientInfo.LogSysEvent _
            ("Error in wfResources.Toolfunctions.gbImportContactsXML:" & vbCrLf & oXML.parseError.reason)
            Return False

        End If

        ' The XPath //wfContacts matches such elements at any depth, so several contact blocks in
        ' one document are all imported.
        Try
            'Now the contacts
            For Each oEntries In oEntriesRoot.selectNodes("//wfContacts")

                'Now each contact
                For Each oEntryNode In oEntries.childNodes
                    ' Reset for each entry, since the flag is otherwise carried over from the
                    ' previous entry and would wrongly add company columns.
                    sCompanyMode = False

                    ' EntryID is the key that links an XML entry to a stored contact, because new
                    ' contacts store it in OutlookEntryID. Re-importing the same entry therefore
                    ' takes the update path instead of creating a duplicate.
                    sCondition = "OutlookEntryID=" & oEntryNode.selectSingleNode("EntryID").text.gs2Sql

                    'Check if the Contact exists
                    lContactID = glGetDBValue(oClientInfo, "ContactID", "tdContacts", sCondition, -1, wfEnumDataSources.wfDataSourceData)

                    ' glGetDBValue was given -1 as its default, so -1 means no contact carries
                    ' this EntryID and the insert path below runs instead.
                    If lContactID <> -1 Then

                        'Contact Exists
                        'Update the headerinformation if company or person has changed

                        'Update the matchcode, Name1, City, Postalcode
                        'First create a new matchcode for the company or the contact
                        sMatchCode = ""
                        ' Company name wins over last name, which wins over first name. In this
                        ' update path the business city is always appended, so CompanyName "Acme"
                        ' with an empty city gives the matchcode "Acme, ". The result is capped at
                        ' 50 characters.
                        If oEntryNode.selectSingleNode("CompanyName").text <> "" Then
                            'This might be a company
                            sMatchCode = Left(oEntryNode.selectSingleNode("CompanyName").text & ", " & oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)
                            sCompanyMode = True
                        Else
                            If oEntryNode.selectSingleNode("LastName").text <> "" Then
                                sMatchCode = Left(oEntryNode.selectSingleNode("LastName").text & ", " & oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)
                            Else
                                sMatchCode = Left(oEntryNode.selectSingleNode("FirstName").text & ", " & oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)
                            End If
                        End If

                        ' Update either the company information
                        If sCompanyMode Then
                            ' The AddressID is fetched from the contact row, so the address the
                            ' contact is currently linked to is rewritten. The company variant
                            ' leaves Name2, Email and PhoneNrPrivate untouched, while the private
                            ' variant overwrites them. Each value is cut with Left to a fixed
                            ' maximum length before quoting.
                            sCreateMCAddresses = "UPDATE tdAddresses " & _
                            " SET " & _
                            " MatchCode=" & gsStr2Sql(Left(sMatchCode, 50)) & _
                            ", Name1=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("CompanyName").text, 50)) & _
                            ", Street=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                            ", Country=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                            ", PostalCode=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 10)) & _
                            ", City=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)) & _
                            ", PhoneNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                            ", FaxNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                            ", ChangeDate=" & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & _
                            ", ChangeUser=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                            "  WHERE AddressID=" & glGetDBValue(oClientInfo, "AddressID", "tdContacts", "ContactID=" & lContactID, -1, wfEnumDataSources.wfDataSourceData)

                        Else
                            'Update private information
                            sCreateMCAddresses = "UPDATE tdAddresses " & _
                            " SET " & _
                            " MatchCode=" & gsStr2Sql(Left(sMatchCode, 50)) & _
                            ", Name1=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("LastName").text, 50)) & _
                            ", Name2=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("FirstName").text, 50)) & _
                            ", Street=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                            ", Country=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                            ", PostalCode=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 10)) & _
                            ", City=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)) & _
                            ", PhoneNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                            ", FaxNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                            ", Email=" & gsStr2Sql(Left(msGetEmailAddresses(oClientInfo, oEntryNode.selectSingleNode("Email").text, ""), 80)) & _
                            ", PhoneNrPrivate=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeTelephoneNumber").text, 30)) & _
                            ", ChangeDate=" & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & _
                            ", ChangeUser=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                            "  WHERE AddressID=" & glGetDBValue(oClientInfo, "AddressID", "tdContacts", "ContactID=" & lContactID, -1, wfEnumDataSources.wfDataSourceData)

                        End If
                        ' Every statement is passed through Replace with "undefined" and an empty
                        ' replacement before it is executed.
                        glDBExecute(oClientInfo, Replace(sCreateMCAddresses, "undefined", "", True))

                        'Update the Contactinformation
                        sContactMatchcode = ""
                        ' In this update path the comma is added even when FirstName is empty, so
                        ' LastName "Miller" alone gives "Miller, ". The insert path below omits
                        ' the comma in that case.
                        If oEntryNode.selectSingleNode("LastName").text <> "" Then
                            sContactMatchcode = Left(oEntryNode.selectSingleNode("LastName").text & ", " & oEntryNode.selectSingleNode("FirstName").text, 50)
                        Else
                            sContactMatchcode = Left(oEntryNode.selectSingleNode("FirstName").text, 50)
                        End If

                        ' BirthDate, ContactTitle, PhoneNr2, CarPhone, Communication1 and
                        ' Communication2 are set to empty strings on every update. Any values
                        ' stored earlier in those columns are cleared, even ones the import never
                        ' supplied. Department, Profession and Position are cut to 10 characters.
                        sCreateMCAddresses = _
                        "UPDATE tdContacts " & _
                        " SET " & _
                        " Matchcode=" & gsStr2Sql(Left(sContactMatchcode, 50)) & _
                        ", ContactName=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("Subject").text, 50)) & _
                        ", Department=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("Department").text, 10)) & _
                        ", FirstName=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("FirstName").text, 50)) & _
                        ", LastName=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("LastName").text, 50)) & _
                        ", BirthDate=''" & _
                        ", AddrTitle=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("AddressTitle").text, 30)) & _
                        ", ContactTitle=''" & _
                        ", PhoneNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                        ", PhoneNr2=''" & _
                        ", PhoneNrPrivate=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeTelephoneNumber").text, 30)) & _
                        ", MobilePhone=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("MobileTelephoneNumber").text, 30)) & _
                        ", CarPhone=''" & _
                        ", FaxNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                        ", EMail=" & gsStr2Sql(Left(msGetEmailAddresses(oClientInfo, oEntryNode.selectSingleNode("Email").text, ""), 80)) & _
                        ", Homepage=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("Homepage").text, 80)) & _
                        ", Communication1=''" & _
                        ", Communication2=''" & _
                        ", Profession=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("Profession").text, 10)) & _
                        ", Position=" & gsStr2Sql(Left(msCreatePosition(oClientInfo, oEntryNode.selectSingleNode("Position").text), 10)) & _
                        ", Street=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressStreet").text, 50)) & _
                        ", Country=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressCountry").text, 5)) & _
                        ", PostalCode=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressPostalCode").text, 11)) & _
                        ", City=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressCity").text, 50)) & _
                        ", MemoText=" & gsStr2Sql(oEntryNode.selectSingleNode("Body").text)

                        ' The Company* columns are appended only in company mode. For a private
                        ' entry the existing Company* values of the contact stay as they were.
                        If sCompanyMode Then
                            sCreateMCAddresses = sCreateMCAddresses & _
                        ", CompanyStreet=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                        ", CompanyCountry=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                        ", CompanyPostalCode=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 10)) & _
                        ", CompanyCity=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50))
                        End If

                        ' Without this WHERE the statement would rewrite every contact, so it must
                        ' stay the last part appended.
                        sCreateMCAddresses = sCreateMCAddresses & _
                        " WHERE ContactID=" & lContactID

                        ' The contact row is updated only after its address row, using the same
                        ' Replace step before execution.
                        glDBExecute(oClientInfo, Replace(sCreateMCAddresses, "undefined", "", True))

                    Else
                        'no contact available yet create new contact and address
                        'Check if matchcode is available
                        sMatchCode = ""
                        ' In the insert path the base matchcode is the name alone, and the city is
                        ' added separately below only when present.
                        If oEntryNode.selectSingleNode("CompanyName").text <> "" Then
                            sMatchCode = Left(oEntryNode.selectSingleNode("CompanyName").text, 50)
                            sCompanyMode = True
                        Else
                            If oEntryNode.selectSingleNode("LastName").text <> "" Then
                                sMatchCode = Left(oEntryNode.selectSingleNode("LastName").text, 50)
                            Else
                                sMatchCode = Left(oEntryNode.selectSingleNode("FirstName").text, 50)
                            End If
                        End If

                        ' Example: CompanyName "Acme" with city "Berlin" gives "Acme, Berlin", and
                        ' with an empty city just "Acme". With no names at all but city "Berlin",
                        ' the result is ", Berlin".
                        If oEntryNode.selectSingleNode("BusinessAddressCity").text <> "" Then
                            sMatchCode = Left(sMatchCode & ", " & oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)
                        End If

                        'Check if a doublette exists and match with the user
                        If msDoubleCheck(oClientInfo, oEntryNode, sCompanyMode, sName1) = "DOUBLE" Then
                            ' After a DOUBLE result, sName1 is split on semicolons. Its first
                            ' item, converted with glCInt, becomes the AddressID that is updated
                            ' here and that the new contact is linked to.
                            sCreateAddAddresses = Split(sName1, ";")
                            ' This AddressID is also used below to read the AddressNumber and
                            ' count existing contacts, so the new contact joins the matched
                            ' address.
                            lAddressID = glCInt(sCreateAddAddresses(0))

                            'Update the header information
                            If sCompanyMode Then
                                'Update company information
                                sCreateMCAddresses = "UPDATE tdAddresses " & _
                                " SET " & _
                                " MatchCode=" & gsStr2Sql(Left(sMatchCode, 50)) & _
                                ", Name1=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("CompanyName").text, 50)) & _
                                ", Street=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                                ", Country=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                                ", PostalCode=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 10)) & _
                                ", City=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)) & _
                                ", PhoneNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                                ", FaxNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                                ", ChangeDate=" & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & _
                                ", ChangeUser=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                "  WHERE AddressID=" & lAddressID
                            Else
                                'Update private information
                                sCreateMCAddresses = "UPDATE tdAddresses " & _
                                " SET " & _
                                " MatchCode=" & gsStr2Sql(Left(sMatchCode, 50)) & _
                                ", Name1=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("LastName").text, 50)) & _
                                ", Name2=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("FirstName").text, 50)) & _
                                ", Street=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                                ", Country=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                                ", PostalCode=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 10)) & _
                                ", City=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)) & _
                                ", PhoneNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                                ", FaxNr=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                                ", Email=" & gsStr2Sql(Left(msGetEmailAddresses(oClientInfo, oEntryNode.selectSingleNode("Email").text, ""), 80)) & _
                                ", Homepage=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("Homepage").text, 80)) & _
                                ", PhoneNrPrivate=" & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeTelephoneNumber").text, 30)) & _
                                ", ChangeDate=" & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & _
                                ", ChangeUser=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                "  WHERE AddressID=" & lAddressID
                            End If
                        Else


                            ' A new key is taken from glGetNextRecordID, and the AddressNumber
                            ' comes from gsFormatBaseNumberNew with "*" and "Addresses". The
                            ' contact number below is built from that AddressNumber.
                            lAddressID = glGetNextRecordID(oClientInfo, "tdAddresses")
                            ' The company insert fills only the company-relevant columns. The
                            ' private insert also fills Name2, Email, Homepage and PhoneNrPrivate.
                            ' In both inserts the postal code is cut to 11 characters.
                            If sCompanyMode Then
                                sCreateMCAddresses = _
                                "INSERT tdAddresses" & _
                                " (AddressID,AddressNumber,MatchCode,Name1,Street,Country,PostalCode,City,PhoneNr,FaxNr,CreationDate,CreationUser)" & _
                                "  VALUES (  " & _
                                lAddressID & _
                                ", " & gs2Sql(gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")) & _
                                ", " & gsStr2Sql(Left(sMatchCode, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("CompanyName").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 11)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                                ", " & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & _
                                ", " & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                " ) "

                            Else
                                ' LastName goes into Name1 and FirstName into Name2, matching the
                                ' private update statements above.
                                sCreateMCAddresses = _
                                "INSERT tdAddresses" & _
                                " (AddressID,AddressNumber,MatchCode,Name1,Name2,Street,Country,PostalCode,City,PhoneNr,FaxNr,Email,Homepage,PhoneNrPrivate,CreationDate,CreationUser)" & _
                                "  VALUES (  " & _
                                lAddressID & _
                                ", " & gs2Sql(gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")) & _
                                ", " & gsStr2Sql(Left(sMatchCode, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("LastName").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("FirstName").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 11)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                                ", " & gsStr2Sql(Left(msGetEmailAddresses(oClientInfo, oEntryNode.selectSingleNode("Email").text, ""), 80)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("Homepage").text, 80)) & _
                                ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeTelephoneNumber").text, 30)) & _
                                ", " & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & _
                                ", " & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                " ) "

                            End If

                        End If
                        ' A single execution covers both cases: the UPDATE of a matched address or
                        ' the INSERT of a new one, whichever was built above.
                        glDBExecute(oClientInfo, Replace(sCreateMCAddresses, "undefined", "", True))

                        'Create the contact
                        lContactID = glGetNextRecordID(oClientInfo, "tdContacts")
                        'get the Matchcode
                        sContactMatchcode = ""
                        ' The insert path only adds ", FirstName" when a first name exists.
                        ' LastName "Miller" with FirstName "Anna" gives "Miller, Anna", and
                        ' LastName "Miller" alone gives "Miller".
                        If oEntryNode.selectSingleNode("LastName").text <> "" Then
                            sContactMatchcode = Left(oEntryNode.selectSingleNode("LastName").text, 50)
                            If oEntryNode.selectSingleNode("FirstName").text <> "" Then
                                sContactMatchcode = Left(sContactMatchcode & ", " & oEntryNode.selectSingleNode("FirstName").text, 50)
                            End If
                        Else
                            sContactMatchcode = Left(oEntryNode.selectSingleNode("FirstName").text, 50)
                        End If

                        'Create the Coding of the contact
                        sAddressNumber = gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" & lAddressID, "", wfEnumDataSources.wfDataSourceData)
                        ' The count is taken before the new contact is inserted, so it still
                        ' excludes this contact.
                        lCreateAddContacts = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lAddressID, "*", wfEnumDataSources.wfDataSourceData)

                        ' Example: AddressNumber "1042" with two contacts already linked gives
                        ' "1042.3". A brand-new address has zero contacts, so its first contact
                        ' gets ".1".
                        sContactNumber = sAddressNumber & "." & CStr(lCreateAddContacts + 1)

                        'Final check if the matchcode has become clear.


                        If sContactMatchcode = "" Then
                            ' When the entry has neither last nor first name, the contact falls
                            ' back to the address matchcode, e.g. "Acme, Berlin".
                            sContactMatchcode = sMatchCode
                        End If

                        If sContactMatchcode = "" Then
                            ' If even the address matchcode is empty, the literal "*" is stored so
                            ' the contact never gets an empty matchcode.
                            sContactMatchcode = "*"
                        End If

                        ' Writes OutlookEntryID from EntryID, the value the lookup at the top of
                        ' the loop matches on. BirthDate is converted from the entry's text with
                        ' gsDate2Sql, while ContactTitle, PhoneNr2, CarPhone and both
                        ' Communication columns get empty strings. The statement ends with a
                        ' comma, so exactly four more values must follow for the last four
                        ' columns.
                        sCreateMCAddresses = "INSERT tdContacts" & _
                        " (ContactID,ContactName,ContactNumber,AddressID,Matchcode,Department," & _
                        " FirstName, LastName,BirthDate,AddrTitle,ContactTitle,PhoneNr,PhoneNr2," & _
                        " PhoneNrPrivate,FaxNrPrivate,MobilePhone,CarPhone,FaxNr,EMail,Homepage,Communication1,Communication2," & _
                        " Profession,Position,Street, Country,PostalCode, City,MemoText,OutlookEntryID,CompanyStreet,CompanyCountry,CompanyPostalCode,CompanyCity)" & _
                        " VALUES (  " & _
                        lContactID & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("Subject").text, 50)) & _
                        ", " & gsStr2Sql(sContactNumber) & _
                        ", " & lAddressID & _
                        ", " & gsStr2Sql(Left(sContactMatchcode, 50)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("Department").text, 10)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("FirstName").text, 50)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("LastName").text, 50)) & _
                        ", " & gsDate2Sql(oEntryNode.selectSingleNode("BirthDate").text) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("AddressTitle").text, 30)) & _
                        ", ''" & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessTelephoneNumber").text, 30)) & _
                        ", ''" & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeTelephoneNumber").text, 30)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeFaxNumber").text, 30)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("MobileTelephoneNumber").text, 30)) & _
                        ", ''" & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessFaxNumber").text, 30)) & _
                        ", " & gsStr2Sql(Left(msGetEmailAddresses(oClientInfo, oEntryNode.selectSingleNode("Email").text, ""), 80)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("Homepage").text, 80)) & _
                        ", ''" & _
                        ", ''" & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("Profession").text, 10)) & _
                        ", " & gsStr2Sql(Left(msCreatePosition(oClientInfo, oEntryNode.selectSingleNode("Position").text), 10)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressStreet").text, 50)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressCountry").text, 5)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressPostalCode").text, 11)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("HomeAddressCity").text, 50)) & _
                        ", " & gsStr2Sql(oEntryNode.selectSingleNode("Body").text) & _
                        ", " & gs2Sql(oEntryNode.selectSingleNode("EntryID").text) & _
                        ","

                        ' Company entries copy the business address into the four Company*
                        ' columns. Private entries get four NULLs, which keeps the value count
                        ' equal to the column list.
                        If sCompanyMode Then

                            sCreateMCAddresses = sCreateMCAddresses & _
                            " " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressStreet").text, 50)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCountry").text, 5)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressPostalCode").text, 10)) & _
                        ", " & gsStr2Sql(Left(oEntryNode.selectSingleNode("BusinessAddressCity").text, 50))
                        Else
                            sCreateMCAddresses = sCreateMCAddresses & "NULL,NULL,NULL,NULL"
                        End If

                        ' The closing parenthesis completes the VALUES list for both branches
                        ' above.
                        sCreateMCAddresses = sCreateMCAddresses & " ) "
                        ' The contact insert runs last, after the address row it references has
                        ' been updated or inserted.
                        glDBExecute(oClientInfo, Replace(sCreateMCAddresses, "undefined", "", True))

                    End If

                Next

            Next
            ' Reached only when every entry of every wfContacts block has been written without an
            ' exception.
            gbImportContactsXML = True

        Catch ex As Exception
            ' The logged lContactID is the last value assigned. On the insert path before a new ID
            ' is drawn, that value is -1 from the lookup.
            oClientInfo.LogSysEvent _
            ("Error in wfResources.Toolfunctions.gbImportContactsXML:" & lContactID & vbCrLf & ex.Message)

            ' Rethrown after logging, so the caller never receives False for a failure inside the
            ' loop.
            Throw ex
        End Try


    End Function

#End Region


End Class
