' Implements the accounting-transfer interface by writing booking and master-data records through
' a SELF writer held in a clsTransfer object, then storing the produced files in the database. The
' methods depend on call order. goInitTransfer creates the writer and reads the division settings.
' gbStartTransfer picks a fresh output folder, allocates the per-year disk and settlement numbers
' and writes the header records. gbTransferCustomer, gbTransferSupplier or gbProcessTransfer then
' add records, and gCloseTransfer writes the end record, closes the writer and moves the folder's
' files into the tdTransferAccountingFile tables. Order rows come from grouping positions per tax
' key, account, cost center and cost objective, with rounding differences charged to the group
' with the largest tax.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

''' <summary>
''' All members are Private and reached only through the TransferAccounting.AccInterface
''' implementation. Each method converts the transfer argument, passed as Object, to clsTransfer, so
''' it has to be the object returned by goInitTransfer.
''' </summary>
Public Class AccInterface
    Implements TransferAccounting.AccInterface

#Region " Datev buchungstext"

    ''' <summary>
    ''' Returns the transfer types supported by this interface.
    ''' </summary>
    ''' <param name="sTypes">Receives the supported transfer types.</param>
    ''' <returns>Always True.</returns>
    Private Function gbCheckTransferTypes(ByVal oclientinfo As Sys.Data.ClientInfo, ByRef sTypes As String) As Boolean Implements TransferAccounting.AccInterface.gbCheckTransferTypes

        ' Semicolon-separated list of type numbers. gbStartTransfer writes the full header for
        ' types 1 and 2 and the short header for types above 1 and below 7. Types 8 and 9 pass
        ' neither header branch.
        sTypes = "1;2;5;6;8;9"
        Return True

    End Function

#End Region

    ''' <summary>
    ''' Prepares a run. It checks the edition licence, stores type, batch and a new output folder on
    ''' the transfer object, validates the date range, advances the disk number of the fiscal year
    ''' and writes the header records into the opened file. The result is True only when the end is
    ''' reached; every earlier exit leaves the default False.
    ''' </summary>
    Private Function gbStartTransfer(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object, ByVal oProperties As Sys.Tools.DynamicObject, _
        ByVal bFirstBatch As Boolean) As Boolean _
        Implements TransferAccounting.AccInterface.gbStartTransfer

        Dim oTransfer1 As clsTransfer

        Dim dtDateFrom, dtDateTo As Date
        Dim lDiskNumber, lTransferNumber, lResult As Integer

        Dim sDFV, sAdvisor, sClient, sPassword As String

        ' The same object comes back in later calls, so the type, batch, path and disk number set
        ' here are read by the transfer methods and by gCloseTransfer.
        oTransfer1 = oTransfer

        ' The transfer is blocked only when both edition checks fail; holding either edition is
        ' enough. The non-short-circuit And runs both checks every time.
        If Not Sys.Permissions.Editions.gbCheckUserEditions(oclientinfo, "WWS128") And Not Sys.Permissions.Editions.gbCheckUserEditions(oclientinfo, "FMS") Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Bitte wenden Sie sich an Ihren Vertriebspartner, um eine ordnungsgemäße Lizenz für die Datev-Schnittstelle zu erwerben."), "", 1, 0)
            Exit Function
        End If

        ' Type and batch are copied from the host's properties before the path is built, because
        ' mbStoreFiles later uses both to name and link the file group.
        With oTransfer1
            .lTransferType = oProperties.lProp("TransferType")
            .lBatchID = oProperties.lProp("BatchID")
            ' msGetFilePath creates the folder and returns its path with a trailing backslash, or
            ' an empty string after it has added its own error. mbStoreFiles later stores every
            ' file found in this folder.
            .sFilePath = msGetFilePath(oclientinfo, oTransfer1, oProperties)
            If .sFilePath = "" Then Exit Function
        End With

        ' Types 1 and 2 take an explicit period from the properties.
        If oTransfer1.lTransferType = 1 Or oTransfer1.lTransferType = 2 Then
            dtDateFrom = oProperties.dtProp("DateFrom")
            dtDateTo = oProperties.dtProp("DateTo")
        Else
            ' Every other type books a single day, the client's current booking date, so the from
            ' and to dates are equal.
            dtDateFrom = oclientinfo.oClientProperties.dtBookingDate
            dtDateTo = dtDateFrom
        End If

        ' The non-short-circuit Or checks both dates even when the first one is already invalid.
        If Not DataTypeFunctions.gbDate(dtDateFrom) Or Not DataTypeFunctions.gbDate(dtDateTo) Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Keine gültige Datumsangabe."), "", 1, 0)
            Exit Function
        End If

        ' The disk and settlement counters are kept per fiscal year of dtDateFrom. A range that
        ' crosses a year end is therefore refused before any counter changes.
        If Not DataTypeFunctions.Year(dtDateFrom) = DataTypeFunctions.Year(dtDateTo) Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Datev-Übergaben können nicht jahresübergreifend vorgenommen werden."), "", 1, 0)
            Exit Function
        End If

        '-----------------------------------------------------------
        'DISKETTENNUMMER ERMITTELN
        '-----------------------------------------------------------
        lDiskNumber = DataMethods.glGetDBValue(oclientinfo, "DiskNumber", "tdTransferAccountingDatevNumbers", "FiscalYear=" & DataTypeFunctions.Year(dtDateFrom), -1)

        ' glGetDBValue returns the given default of -1 when tdTransferAccountingDatevNumbers has
        ' no row for the year. A row is then inserted, so the update below has a row to change.
        If lDiskNumber = -1 Then
            DataMethods2.glDBExecute(oclientinfo, "INSERT INTO tdTransferAccountingDatevNumbers(DiskNumber,FiscalYear) VALUES (1," & DataTypeFunctions.Year(dtDateFrom) & ")")
        End If

        ' The number wraps from 999 back to 1; for example, a stored 41 gives 42. It is written
        ' back before any header is produced, so a run that fails later still uses up the number.
        lDiskNumber = lDiskNumber + 1
        If lDiskNumber > 999 Then lDiskNumber = 1

        DataMethods2.glDBUpdate(oclientinfo, "tdTransferAccountingDatevNumbers", "DiskNumber=" & lDiskNumber, "FiscalYear=" & DataTypeFunctions.Year(dtDateFrom))
        ' Kept on the transfer object because each transfer method reports DTNR: followed by this
        ' number as the external ID of the written item.
        oTransfer1.lDiskNumber = lDiskNumber

        '-----------------------------------------------------------
        'VORLAUF
        '-----------------------------------------------------------
        If oTransfer1.lTransferType = 1 Or oTransfer1.lTransferType = 2 Then
            ' bKNE comes from the FormatType setting read in goInitTransfer. It chooses between
            ' the KNE and OBE variants of every record type opened or created here and in the
            ' transfer methods.
            If oTransfer1.bKNE Then
                'Datei im COMMA-Format (K/B/N/E)
                lResult = oTransfer1.oWrite.Open("Datev-FBOP-BW-KNE", "", oTransfer1.sFilePath, 2, 99999)
            Else
                'Datei im COMMA-Format (OBE)
                lResult = oTransfer1.oWrite.Open("Datev-FBOP-BW-OBE", "", oTransfer1.sFilePath, 2, 99999)
            End If

            ' Open and every record call return 0 on success. Any other value goes to mErrorText
            ' as the displayed code, and the start is abandoned.
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            If oTransfer1.bKNE Then
                ' CreateTempSet starts an in-memory record of the named type. SetField fills it by
                ' field name, and WriteTempSet appends it to the open file.
                lResult = oTransfer1.oWrite.CreateTempSet("Datev-FBOP-Vollvorlauf-KNE")
            Else
                lResult = oTransfer1.oWrite.CreateTempSet("Datev-FBOP-Vollvorlauf-OBE")
            End If
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            ' The full header carries the disk number allocated above. The short header of type 2
            ' repeats the same number.
            lResult = oTransfer1.oWrite.SetField("Datentraegernummer", lDiskNumber, oTransfer1.lErrCount)
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            ' Connection settings are read for the transfer object's division. The empty-string
            ' checks below treat a missing or blank setting as an incomplete configuration.
            sDFV = DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='DFVNR' AND DivisionNr=" & oTransfer1.lDivisionNr)
            sAdvisor = DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AdvisorNr' AND DivisionNr=" & oTransfer1.lDivisionNr)
            sClient = DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='ClientNumber' AND DivisionNr=" & oTransfer1.lDivisionNr)
            sPassword = DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Password' AND DivisionNr=" & oTransfer1.lDivisionNr)

            ' The non-short-circuit Or gives one message for any of the three missing values; a
            ' missing password gets a separate message below.
            If sDFV = "" Or sAdvisor = "" Or sClient = "" Then
                oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Unvollständige Grundlagen-Konfiguration (DFVNR,Berater,Mandant)."), "", 1, 0)
                Exit Function
            End If

            If sPassword = "" Then
                oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Unvollständige Grundlagen-Konfiguration (Passwort)."), "", 1, 0)
                Exit Function
            End If

            ' Kopfdaten
            oTransfer1.oWrite.SetField("DFV-Kennzeichen", sDFV, oTransfer1.lErrCount)
            ' The header field results are not checked one by one; the WriteTempSet result below
            ' decides whether the header counts as written.
            oTransfer1.oWrite.SetField("Berater", sAdvisor, oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Mandant", sClient, oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Passwort", sPassword, oTransfer1.lErrCount)
            ' PNPage is read as a number and formatted to three digits, so 7 becomes 007.
            oTransfer1.oWrite.SetField("PN-Seite", StringFunctions.Format(CDec(DataMethods.glGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='PNPage' AND DivisionNr=" & oTransfer1.lDivisionNr)), "000"), oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Datum-von", StringFunctions.Format(dtDateFrom, "ddmmyy"), oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Datum-bis", StringFunctions.Format(dtDateTo, "ddmmyy"), oTransfer1.lErrCount)

            '-----------------------------------------------------------
            'LAUFENDE ABRECHNUNGSNUMMER ERMITTELN
            '-----------------------------------------------------------
            lTransferNumber = DataMethods.glGetDBValue(oclientinfo, "TransferNumber", "tdTransferAccountingDatevNumbers", "FiscalYear=" & DataTypeFunctions.Year(dtDateFrom))
            ' The settlement number counts up in the same per-year row as the disk number and is
            ' stored before the header record is written.
            lTransferNumber = lTransferNumber + 1
            If lDiskNumber > 69 Then lTransferNumber = 1
            DataMethods2.glDBUpdate(oclientinfo, "tdTransferAccountingDatevNumbers", "TransferNumber=" & lTransferNumber, "FiscalYear=" & DataTypeFunctions.Year(dtDateFrom))

            ' Four-digit settlement number followed by the two-digit year of the end date; number
            ' 12 gives 0012 followed by the year digits.
            oTransfer1.oWrite.SetField("Abrechnungsnummer", StringFunctions.Format(CDec(lTransferNumber), "0000") & StringFunctions.Format(dtDateTo, "yy"), oTransfer1.lErrCount)

            'SATZ AUSGEBEN
            lResult = oTransfer1.oWrite.WriteTempSet(oTransfer1.lErrCount)
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            ' Only the KNE format gets a version record after the header.
            If oTransfer1.bKNE Then
                'VERSIONSSATZ
                lResult = oTransfer1.oWrite.CreateTempSet("Datev-FBOP-Versionssatz")
                If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function
                ' Built from the configured account length minus one; AccountNumberLength 9 gives
                ' 1,8,8,SELF. The booking methods pad or cut accounts to this same length minus
                ' one.
                lResult = oTransfer1.oWrite.SetField("Versionskennzeichen", "1," & (oTransfer1.lTransformLength - 1) & "," & (oTransfer1.lTransformLength - 1) & ",SELF", oTransfer1.lErrCount)
                If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function
                lResult = oTransfer1.oWrite.WriteTempSet(oTransfer1.lErrCount)
                If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function
            End If
        End If

        'KURZVORLAUF
        If oTransfer1.lTransferType > 1 And oTransfer1.lTransferType < 7 Then
            ' The enclosing block runs for types above 1 and below 7. Type 2 therefore writes this
            ' short header right after the full header, with a second Open on the same writer,
            ' while types 8 and 9 write neither header.
            If oTransfer1.bKNE Then
                lResult = oTransfer1.oWrite.Open("Datev-OPOS-ST-KNE", "", oTransfer1.sFilePath, 2, 99999)
            Else
                lResult = oTransfer1.oWrite.Open("Datev-OPOS-ST-OBE", "", oTransfer1.sFilePath, 2, 99999)
            End If
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            If oTransfer1.bKNE Then
                lResult = oTransfer1.oWrite.CreateTempSet("Datev-OPOS-Kurzvorlauf-KNE")
            Else
                lResult = oTransfer1.oWrite.CreateTempSet("Datev-OPOS-Kurzvorlauf-OBE")
            End If
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            ' The short header reuses the disk number allocated at the start of this method.
            lResult = oTransfer1.oWrite.SetField("Datentraegernummer", lDiskNumber, oTransfer1.lErrCount)
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            'KONSTANTE
            oTransfer1.oWrite.SetField("DFV-Kennzeichen", DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='DFVNR' AND DivisionNr=" & oTransfer1.lDivisionNr), oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Berater", DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AdvisorNr' AND DivisionNr=" & oTransfer1.lDivisionNr), oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Mandant", DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='ClientNumber' AND DivisionNr=" & oTransfer1.lDivisionNr), oTransfer1.lErrCount)
            oTransfer1.oWrite.SetField("Passwort", DataMethods.gsGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Password' AND DivisionNr=" & oTransfer1.lDivisionNr), oTransfer1.lErrCount)
            ' The settings are read again here and written as they are. The settlement field is a
            ' fixed four-character prefix plus the two-digit year of the booking date, not the
            ' running settlement number.
            oTransfer1.oWrite.SetField("Abrechnungsnummer", "0189" & StringFunctions.Format(oclientinfo.oClientProperties.dtBookingDate, "yy"), oTransfer1.lErrCount)

            'SATZ AUSGEBEN
            lResult = oTransfer1.oWrite.WriteTempSet(oTransfer1.lErrCount)
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

            If oTransfer1.bKNE Then
                'VERSIONSSATZ
                lResult = oTransfer1.oWrite.CreateTempSet("Datev-OPOS-Versionssatz")
                If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function
                lResult = oTransfer1.oWrite.SetField("Versionskennzeichen", "1," & (oTransfer1.lTransformLength - 1) & "," & (oTransfer1.lTransformLength - 1) & ",SELF", oTransfer1.lErrCount)
                If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function
                lResult = oTransfer1.oWrite.WriteTempSet(oTransfer1.lErrCount)
                If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function
            End If
        End If

        ' Set only after all header records were written, so True tells the host that the file is
        ' open for item transfers.
        gbStartTransfer = True
    End Function

    ''' <summary>
    ''' Writes the master records of one customer. It reads the address joined with the customer,
    ''' turns the customer number into an account number and writes each non-empty attribute as a
    ''' numbered item through mbWriteBaseDataItem. The result is False when the customer, the
    ''' account or the record type is missing; after that, failed item writes do not change the
    ''' result.
    ''' </summary>
    Private Function gbTransferCustomer(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object, ByVal lCustomerID As Integer, ByRef sExternalID As String) As Boolean Implements TransferAccounting.AccInterface.gbTransferCustomer

        Dim lResult, lAccountType As Integer

        Dim oTransfer1 As clsTransfer
        Dim rsMain, rsSub As Sys.Data.Recordset

        Dim sCountryCode, sLanguageCode, sAccount, sBankAccount, sBankNumber As String

        oTransfer1 = oTransfer

        ' The join on AddressID means an unknown CustomerID, or a customer without an address row,
        ' gives an empty recordset and the error below.
        rsMain = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdAddresses a INNER JOIN tdCustomers c ON a.AddressID=c.AddressID", "CustomerID=" & lCustomerID)
        If rsMain.EOF Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler beim Ermitteln von Kunde") & " " & lCustomerID, "", 1, 0)
            Exit Function
        End If

        ' The last argument is True here and False for suppliers and outgoing payments. An empty
        ' result means no account could be derived, and nothing is written.
        sAccount = Tools.gsTransformAccountNumber(oclientinfo, rsMain.Fields("CustomerNumber").sValue, oTransfer1.lTransformLength, oTransfer1.lTransformMethod, True)
        If sAccount = "" Then
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", rsMain.Fields("CustomerNumber").sValue), "", 1, 0)
            Exit Function
        End If

        '---------------------------------------------------------------------------
        'KUNDENSTAMMSATZ
        '---------------------------------------------------------------------------

        If oTransfer1.bKNE Then
            ' The record type is created once. Each mbWriteBaseDataItem call then sets Kennziffer
            ' and Wert and writes, so every attribute becomes its own record of this type.
            lResult = oTransfer1.oWrite.CreateTempSet("Datev-Stammsatz-KNE")
        Else
            lResult = oTransfer1.oWrite.CreateTempSet("Datev-Stammsatz")
        End If
        If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

        ' The third argument is the item number and the last is the maximum length. A longer value
        ' keeps only its first characters; a 45-character name keeps 40 for item 103.
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "101", "1", 1)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "102", sAccount, 9)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "103", rsMain.Fields("Name1").sValue, 40)
        ' Item 104 repeats the customer's own number next to the transformed account of item 102,
        ' cut to 15 characters.
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "104", rsMain.Fields("CustomerNumber").sValue, 15)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "106", rsMain.Fields("PostalCode").sValue, 10)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "107", rsMain.Fields("City").sValue, 30)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "108", rsMain.Fields("Street").sValue, 36)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "109", "1", 1)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "203", rsMain.Fields("Name2").sValue, 20)
        ' Item 500 takes the VAT number when there is one. Otherwise a tax country other than DE
        ' is sent, cut to two characters. With neither, the item is left out.
        If Not rsMain.Item("EUVATNumber").sValue = "" Then
            mbWriteBaseDataItem(oclientinfo, oTransfer1, "500", rsMain.Fields("EUVATNumber").sValue, 15)
        ElseIf Not rsMain.Item("TaxEUCountry").sValue = "" And Not rsMain.Item("TaxEUCountry").sValue = "DE" Then
            mbWriteBaseDataItem(oclientinfo, oTransfer1, "500", rsMain.Fields("TaxEUCountry").sValue, 2)
        End If

        ' Optional address and contact items. Empty fields are skipped inside mbWriteBaseDataItem,
        ' so no check is needed here.
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "700", rsMain.Fields("POBox").sValue, 10)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "701", rsMain.Fields("Street2").sValue, 30)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "710", rsMain.Fields("PhoneNr").sValue, 20)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "711", rsMain.Fields("FaxNr").sValue, 20)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "712", rsMain.Fields("EMail").sValue, 40)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "803", rsMain.Fields("Homepage").sValue, 40)

        ' Country and language are mapped to their ExternalID through cached lookups. An unmapped
        ' country gives an empty code, and item 702 is skipped.
        sCountryCode = DataMethods.gsGetDBValueCache(oclientinfo, "ExternalID", "tdCountries", "CountryID=" & DataTools.gsStr2Sql(rsMain.Item("Country").sValue))
        sLanguageCode = DataMethods.gsGetDBValueCache(oclientinfo, "ExternalID", "tdUserLanguages", "LanguageID=" & DataTools.gsStr2Sql(rsMain.Item("Language").sValue))
        ' A language code that fails IsNumeric is cleared, so item 703 only carries values that
        ' pass that test.
        If Not DataTypeFunctions.IsNumeric(sLanguageCode) Then sLanguageCode = ""
        If Not sCountryCode = "" Then mbWriteBaseDataItem(oclientinfo, oTransfer1, "702", sCountryCode, 3)
        If Not sLanguageCode = "" Then mbWriteBaseDataItem(oclientinfo, oTransfer1, "703", sLanguageCode, 2)

        ' sAccount is reused as a scratch string here, since the account was already written as
        ' item 102.
        rsSub = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPaymentConditions", "ConditionID=" & rsMain.Item("PaymentConditions").lValue)
        If Not rsSub.EOF Then
            If Not rsSub.Item("ExternalID").sValue = "" Then
                sAccount = rsSub.Item("ExternalID").sValue
                ' The payment condition's ExternalID becomes item 123 only when it passes
                ' IsNumeric; other values are dropped without an error.
                If DataTypeFunctions.IsNumeric(sAccount) Then mbWriteBaseDataItem(oclientinfo, oTransfer1, "123", sAccount, 2)
            End If
        End If

        ' Stays 0 when no usable bank record exists, which selects value 9 for item 140 below.
        lAccountType = 0

        'BANKEN
        rsMain = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdBankData", "CustomerID=" & lCustomerID, , "DefaultBank")

        ' Only the first bank record returned for the customer is used; DefaultBank is passed as
        ' the fifth argument of the query.
        If Not rsMain.EOF Then
            ' Spaces are removed before the numeric test, so 1234 5678 becomes 12345678. Account
            ' and bank number must both pass, or no bank items are written at all.
            sBankAccount = StringFunctions.Replace(rsMain.Item("BankAccountNumber").sValue, " ", "")
            sBankNumber = StringFunctions.Replace(rsMain.Item("BankNumber").sValue, " ", "")

            If DataTypeFunctions.IsNumeric(sBankNumber) And DataTypeFunctions.IsNumeric(sBankAccount) Then
                ' The domestic account and bank number are written first, each cut to ten
                ' characters.
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "132", sBankAccount, 10)
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "133", sBankNumber, 10)

                ' A Boolean stored in an Integer becomes -1 or 0. If lAccountType below treats any
                ' nonzero value as true.
                lAccountType = rsMain.Item("DefaultBank").bValue
                sCountryCode = DataMethods.gsGetDBValueCache(oclientinfo, "ExternalID", "tdCountries", "CountryID=" & DataTools.gsStr2Sql(rsMain.Item("BankCountry").sValue))
                ' IBAN, BIC and country are written only when the bank country maps to an
                ' ExternalID.
                If Not sCountryCode = "" Then
                    sBankAccount = StringFunctions.Replace(rsMain.Item("BankIBAN").sValue, " ", "")
                    sBankNumber = StringFunctions.Replace(rsMain.Item("BankBIC").sValue, " ", "")
                    ' The country code is cut to two characters for item 811, although item 702
                    ' above allows three.
                    mbWriteBaseDataItem(oclientinfo, oTransfer1, "811", sCountryCode, 2)
                    mbWriteBaseDataItem(oclientinfo, oTransfer1, "815", sBankAccount, 34)
                    mbWriteBaseDataItem(oclientinfo, oTransfer1, "816", sBankNumber, 11)
                End If
            End If
        End If

        ' Item 140 is 6 when the bank record used has DefaultBank set. Otherwise it is 9, which
        ' includes customers with no bank data or with non-numeric bank details.
        If lAccountType Then
            mbWriteBaseDataItem(oclientinfo, oTransfer1, "140", "6", 1)
        Else
            mbWriteBaseDataItem(oclientinfo, oTransfer1, "140", "9", 1)
        End If

        ' Reached even when single item writes failed, because mbWriteBaseDataItem results are not
        ' checked above.
        gbTransferCustomer = True
    End Function

    ''' <summary>
    ''' Follows the same steps as gbTransferCustomer for a supplier: the address is joined with
    ''' tdSuppliers and bank data comes from tdBankDataS. It adds cash-discount and payment-target
    ''' items from the payment condition and writes no item 140.
    ''' </summary>
    Private Function gbTransferSupplier(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object, ByVal lSupplierID As Integer, ByRef sExternalID As String) As Boolean Implements TransferAccounting.AccInterface.gbTransferSupplier

        Dim lResult As Integer

        Dim oTransfer1 As clsTransfer
        Dim rsMain, rsSub As Sys.Data.Recordset

        Dim sCountryCode, sLanguageCode, sAccount, sBankAccount, sBankNumber As String

        oTransfer1 = oTransfer

        ' An unknown SupplierID gives an empty recordset and a supplier-specific message.
        rsMain = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdAddresses a INNER JOIN tdSuppliers c ON a.AddressID=c.AddressID", "SupplierID=" & lSupplierID)
        If rsMain.EOF Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler beim Ermitteln von Lieferant") & " " & lSupplierID, "", 1, 0)
            Exit Function
        End If

        ' False marks this as a supplier number for the transformation, where the customer side
        ' passes True.
        sAccount = Tools.gsTransformAccountNumber(oclientinfo, rsMain.Fields("SupplierNumber").sValue, oTransfer1.lTransformLength, oTransfer1.lTransformMethod, False)
        If sAccount = "" Then
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", rsMain.Fields("SupplierNumber").sValue), "", 1, 0)
            Exit Function
        End If

        '---------------------------------------------------------------------------
        'LIEFERANTENSTAMMSATZ
        '---------------------------------------------------------------------------
        If oTransfer1.bKNE Then
            lResult = oTransfer1.oWrite.CreateTempSet("Datev-Stammsatz-KNE")
        Else
            lResult = oTransfer1.oWrite.CreateTempSet("Datev-Stammsatz")
        End If

        ' A record type that cannot be created stops the supplier before any item is written.
        If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Function

        ' Items 101 to 203 and the contact items match the customer layout, with SupplierNumber in
        ' item 104.
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "101", "1", 1)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "102", sAccount, 9)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "103", rsMain.Fields("Name1").sValue, 40)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "104", rsMain.Fields("SupplierNumber").sValue, 15)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "106", rsMain.Fields("PostalCode").sValue, 10)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "107", rsMain.Fields("City").sValue, 30)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "108", rsMain.Fields("Street").sValue, 36)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "109", "1", 1)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "203", rsMain.Fields("Name2").sValue, 20)

        If Not rsMain.Item("EUVATNumber").sValue = "" Then
            mbWriteBaseDataItem(oclientinfo, oTransfer1, "500", rsMain.Fields("EUVATNumber").sValue, 15)
        ElseIf Not rsMain.Item("TaxEUCountry").sValue = "" And Not rsMain.Item("TaxEUCountry").sValue = "DE" Then
            mbWriteBaseDataItem(oclientinfo, oTransfer1, "500", rsMain.Fields("TaxEUCountry").sValue, 2)
        End If

        mbWriteBaseDataItem(oclientinfo, oTransfer1, "700", rsMain.Fields("POBox").sValue, 10)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "701", rsMain.Fields("Street2").sValue, 30)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "710", rsMain.Fields("PhoneNr").sValue, 20)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "711", rsMain.Fields("FaxNr").sValue, 20)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "712", rsMain.Fields("EMail").sValue, 40)
        mbWriteBaseDataItem(oclientinfo, oTransfer1, "803", rsMain.Fields("Homepage").sValue, 40)

        sCountryCode = DataMethods.gsGetDBValueCache(oclientinfo, "ExternalID", "tdCountries", "CountryID=" & DataTools.gsStr2Sql(rsMain.Item("Country").sValue))
        sLanguageCode = DataMethods.gsGetDBValueCache(oclientinfo, "ExternalID", "tdUserLanguages", "LanguageID=" & DataTools.gsStr2Sql(rsMain.Item("Language").sValue))
        If Not DataTypeFunctions.IsNumeric(sLanguageCode) Then sLanguageCode = ""

        If Not sCountryCode = "" Then mbWriteBaseDataItem(oclientinfo, oTransfer1, "702", sCountryCode, 3)
        If Not sLanguageCode = "" Then mbWriteBaseDataItem(oclientinfo, oTransfer1, "703", sLanguageCode, 2)

        rsSub = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPaymentConditions", "ConditionID=" & rsMain.Item("PaymentConditions").lValue)
        If Not rsSub.EOF Then
            ' A discount step is written only when both its days and its percent are nonzero. The
            ' four characters are two digits of days plus the last two digits of ten times the
            ' percent: 14 days at 2.5 percent give 1425, and 7 days at 3 percent give 0730.
            If Not rsSub.Item("CashDiscountDuration1").lValue = 0 And Not rsSub.Item("CashDiscountPercent1").cValue = 0 Then
                sAccount = StringFunctions.Right("00" & rsSub.Item("CashDiscountDuration1").lValue, 2) & StringFunctions.Right(CStr(CInt(10 * rsSub.Item("CashDiscountPercent1").cValue)), 2)
                ' Item 120 holds the first discount step and item 121 the second, each four
                ' characters.
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "120", sAccount, 4)
            End If
            If Not rsSub.Item("CashDiscountDuration2").lValue = 0 And Not rsSub.Item("CashDiscountPercent2").cValue = 0 Then
                sAccount = StringFunctions.Right("00" & rsSub.Item("CashDiscountDuration2").lValue, 2) & StringFunctions.Right(CStr(CInt(10 * rsSub.Item("CashDiscountPercent2").cValue)), 2)
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "121", sAccount, 4)
            End If
            If Not rsSub.Item("PaymentTarget").lValue = 0 Then
                ' Payment target in days, padded on the left to three digits, so 30 becomes 030.
                sAccount = StringFunctions.Right("000" & rsSub.Item("PaymentTarget").lValue, 3)
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "122", sAccount, 3)
            End If
            If Not rsSub.Item("ExternalID").sValue = "" Then
                sAccount = rsSub.Item("ExternalID").sValue
                If DataTypeFunctions.IsNumeric(sAccount) Then mbWriteBaseDataItem(oclientinfo, oTransfer1, "123", sAccount, 2)
            End If
        End If

        ' Supplier bank data lives in tdBankDataS under SupplierID. The same numeric checks and
        ' IBAN/BIC rule as for customers apply.
        rsMain = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdBankDataS", "SupplierID=" & lSupplierID, , "DefaultBank")
        If Not rsMain.EOF Then
            sBankAccount = StringFunctions.Replace(rsMain.Item("BankAccountNumber").sValue, " ", "")
            sBankNumber = StringFunctions.Replace(rsMain.Item("BankNumber").sValue, " ", "")

            ' Only the first returned bank record is considered, as on the customer side.
            If DataTypeFunctions.IsNumeric(sBankNumber) And DataTypeFunctions.IsNumeric(sBankAccount) Then
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "132", sBankAccount, 10)
                mbWriteBaseDataItem(oclientinfo, oTransfer1, "133", sBankNumber, 10)

                sCountryCode = DataMethods.gsGetDBValueCache(oclientinfo, "ExternalID", "tdCountries", "CountryID=" & DataTools.gsStr2Sql(rsMain.Item("BankCountry").sValue))
                If Not sCountryCode = "" Then
                    sBankAccount = StringFunctions.Replace(rsMain.Item("BankIBAN").sValue, " ", "")
                    sBankNumber = StringFunctions.Replace(rsMain.Item("BankBIC").sValue, " ", "")
                    mbWriteBaseDataItem(oclientinfo, oTransfer1, "811", sCountryCode, 2)
                    mbWriteBaseDataItem(oclientinfo, oTransfer1, "815", sBankAccount, 34)
                    mbWriteBaseDataItem(oclientinfo, oTransfer1, "816", sBankNumber, 11)
                End If
            End If
        End If

        ' The result does not depend on the bank or payment items, which are optional.
        gbTransferSupplier = True
    End Function

    ''' <summary>
    ''' Returns an empty string for every customer; this interface provides no open-item data.
    ''' </summary>
    Private Function gsXmlGetOpenItemsCust(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object, ByVal lCustomerID As Integer) As String Implements TransferAccounting.AccInterface.gsXmlGetOpenItemsCust

        Return ""
    End Function

#Region " Buchung"

    ''' <summary>
    ''' Dispatches one tdTransferAccounting entry by its ItemType. Types 1 and 2 go to the order
    ''' transfers; 8 and 9 go to the payment transfer with the received flag set or cleared. Any
    ''' other item type returns False without adding an error.
    ''' </summary>
    Private Function gbProcessTransfer(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object, ByVal lTransferID As Integer, _
        ByRef sExternalID As String) As Boolean Implements TransferAccounting.AccInterface.gbProcessTransfer

        Dim lItemType, lItemID As Integer
        Dim oTransfer1 As clsTransfer
        Dim rsMain As Sys.Data.Recordset

        oTransfer1 = oTransfer

        If oTransfer Is Nothing Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Interner Fehler beim Verarbeiten der Buchung: Schnittstelle nicht initialisiert"), "", 1, 0)
            Exit Function
        End If

        ' Only ItemType and ItemID are needed; the referenced order or payment is loaded by the
        ' called method.
        rsMain = DataMethods.grsGetDBRecordset(oclientinfo, "ItemType,ItemID", "tdTransferAccounting", "TransferID=" & lTransferID)

        If rsMain.EOF Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Interner Fehler beim Verarbeiten der Buchung: TransferID ungültig"), "", 1, 0)
            Exit Function
        End If

        ' ItemType values match the comments on the branches below; ItemID is the order ID or the
        ' open-item sub ID.
        lItemType = rsMain.Fields("ItemType").lValue
        lItemID = rsMain.Fields("ItemID").lValue
        rsMain.Close()

        If lItemType = 1 Then ' Auftrag
            gbProcessTransfer = mbTransferSalesOrder(oclientinfo, oTransfer1, lItemID, sExternalID)

        ElseIf lItemType = 2 Then ' Bestellung
            gbProcessTransfer = mbTransferPurchaseOrder(oclientinfo, oTransfer1, lItemID, sExternalID)

        ElseIf lItemType = 8 Then ' Zahlungseingang
            gbProcessTransfer = mbTransferPayment(oclientinfo, True, oTransfer1, lItemID, sExternalID)

        ElseIf lItemType = 9 Then ' Zahlungsausgang
            gbProcessTransfer = mbTransferPayment(oclientinfo, False, oTransfer1, lItemID, sExternalID)

        Else
            ' Unknown item types end with the default False result and no message.
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Returns True without doing anything for the given batch item.
    ''' </summary>
    Private Function gbUndoProcess(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object, ByVal lBatchItemID As Integer) As Boolean Implements TransferAccounting.AccInterface.gbUndoProcess

        ' Nothing is removed from the output file here.
        Return True
    End Function

    ''' <summary>
    ''' Writes the rows built by mcolGetSalesOrderBookingPos as records of one booking type. The
    ''' external ID is cleared first, so it stays empty on any failure, and is set only after every
    ''' row was written.
    ''' </summary>
    Private Function mbTransferSalesOrder(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer, ByVal lOrderID As Integer, ByRef sExternalID As String) As Boolean
        Dim lResult, lResult2 As Integer
        Dim cBookingPos As Sys.Tools.Collection
        Dim oBookingPos As BookingPos

        ' Cleared first because the host receives this ByRef value even when the method exits
        ' early.
        sExternalID = ""

        ' The row builder resolves accounts, tax codes, currency and amounts; this method only
        ' checks and writes the rows.
        cBookingPos = mcolGetSalesOrderBookingPos(oclientinfo, oTransfer, lOrderID)

        ' Nothing means the row builder has already reported its error, so nothing is written for
        ' this order.
        If cBookingPos Is Nothing Then
            Exit Function
        End If

        ' One record type serves all rows of the order; ResetTempSet inside the loop clears it
        ' between rows.
        If oTransfer.bKNE Then
            lResult = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz-KNE")
        Else
            lResult = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz")
        End If

        If Not lResult = 0 Then
            mErrorText(oclientinfo, lResult)
            Exit Function
        End If

        ' Each row is checked just before it is written. A failing row stops the loop, but rows
        ' already written stay in the open file.
        For Each oBookingPos In cBookingPos
            If Not DataTypeFunctions.IsNumeric(oBookingPos.sAccount) Or Not DataTypeFunctions.IsNumeric(oBookingPos.sAccount2) Then
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Ungültige Buchungskonten."))
                mbTransferSalesOrder = False
                Exit Function
            End If

            ' Both accounts must also be nonzero as numbers; 0000 is refused even though it passes
            ' IsNumeric.
            If CLng(oBookingPos.sAccount) = 0 Or CLng(oBookingPos.sAccount2) = 0 Then
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Ungültige Buchungskonten."))
                mbTransferSalesOrder = False
                Exit Function
            End If

            ' Clears the previous row's values, so Kost2 and Belegfeld2 below carry only what this
            ' row sets.
            oTransfer.oWrite.ResetTempSet()
            oTransfer.oWrite.SetField("Konto", oBookingPos.sAccount, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Gegenkonto", oBookingPos.sAccount2, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("BU-Schluessel", oBookingPos.sTaxKey, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Umsatz", oBookingPos.sTurnover, oTransfer.lErrCount)
            ' Belegfeld1 gets the order number already cut to 12 or 6 characters by the row
            ' builder.
            oTransfer.oWrite.SetField("Belegfeld1", oBookingPos.sOrderNumber, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Datum", oBookingPos.sDate, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Text", oBookingPos.sText, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("EG-ID", oBookingPos.sEUID, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Waehrungskennung", oBookingPos.sCurrUnit, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Kost1", oBookingPos.sCostCenter, oTransfer.lErrCount)
            ' Kost2 and Belegfeld2 are written only when non-empty. Clearing rows and purchase
            ' rows under bPurchaseNoDueDate leave them out.
            If Not oBookingPos.sCostObjective = "" Then oTransfer.oWrite.SetField("Kost2", oBookingPos.sCostObjective, oTransfer.lErrCount)
            If Not oBookingPos.sDueDate = "" Then oTransfer.oWrite.SetField("Belegfeld2", oBookingPos.sDueDate, oTransfer.lErrCount)

            lResult2 = oTransfer.oWrite.WriteTempSet(oTransfer.lErrCount)

            If Not lResult2 = 0 Then
                mErrorText(oclientinfo, lResult2)
                Exit Function
            End If
        Next

        ' A disk number of 42 gives DTNR:42. Every order and payment of the same run reports the
        ' same ID.
        sExternalID = "DTNR:" & oTransfer.lDiskNumber
        mbTransferSalesOrder = True
    End Function

    ''' <summary>
    ''' Purchase counterpart of mbTransferSalesOrder, writing the rows from
    ''' mcolGetPurchaseOrderBookingPos. Here the rows are checked only for nonzero accounts, after
    ''' the record was reset.
    ''' </summary>
    Private Function mbTransferPurchaseOrder(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer, ByVal lOrderID As Integer, ByRef sExternalID As String) As Boolean
        Dim lResult, lResult2 As Integer
        Dim cBookingPos As Sys.Tools.Collection
        Dim oBookingPos As BookingPos

        ' Cleared first so the host sees an empty ID on every early exit.
        sExternalID = ""

        ' Nothing from the row builder means an error was already added.
        cBookingPos = mcolGetPurchaseOrderBookingPos(oclientinfo, oTransfer, lOrderID)

        If cBookingPos Is Nothing Then
            Exit Function
        End If

        ' Same booking record types as the sales side, chosen by the format flag.
        If oTransfer.bKNE Then
            lResult = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz-KNE")
        Else
            lResult = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz")
        End If

        If Not lResult = 0 Then
            mErrorText(oclientinfo, lResult)
            Exit Function
        End If

        ' Each row resets the record first, so values from the previous row never carry over.
        For Each oBookingPos In cBookingPos
            oTransfer.oWrite.ResetTempSet()

            ' CLng turns both account strings into numbers for the zero test. A row with either
            ' account at 0 stops the transfer; earlier rows stay written.
            If CLng(oBookingPos.sAccount) = 0 Or CLng(oBookingPos.sAccount2) = 0 Then
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Ungültige Buchungskonten."))
                mbTransferPurchaseOrder = False
                Exit Function
            End If

            ' Field layout is the same as on the sales side.
            oTransfer.oWrite.SetField("Konto", oBookingPos.sAccount, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Gegenkonto", oBookingPos.sAccount2, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("BU-Schluessel", oBookingPos.sTaxKey, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Umsatz", oBookingPos.sTurnover, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Belegfeld1", oBookingPos.sOrderNumber, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Datum", oBookingPos.sDate, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Text", oBookingPos.sText, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("EG-ID", oBookingPos.sEUID, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Waehrungskennung", oBookingPos.sCurrUnit, oTransfer.lErrCount)
            oTransfer.oWrite.SetField("Kost1", oBookingPos.sCostCenter, oTransfer.lErrCount)
            If Not oBookingPos.sCostObjective = "" Then oTransfer.oWrite.SetField("Kost2", oBookingPos.sCostObjective, oTransfer.lErrCount)
            If Not oBookingPos.sDueDate = "" Then oTransfer.oWrite.SetField("Belegfeld2", oBookingPos.sDueDate, oTransfer.lErrCount)

            lResult2 = oTransfer.oWrite.WriteTempSet(oTransfer.lErrCount)

            If Not lResult2 = 0 Then
                mErrorText(oclientinfo, lResult2)
                Exit Function
            End If

        Next

        ' Set only after the loop has written every row.
        sExternalID = "DTNR:" & oTransfer.lDiskNumber
        mbTransferPurchaseOrder = True
    End Function

    ''' <summary>
    ''' Adds a translated transfer error with the writer's numeric code appended. A code of 0 adds
    ''' nothing.
    ''' </summary>
    Private Sub mErrorText(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal lError As Integer)
        If Not lError = 0 Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler bei Datev-Übergabe") & " " & lError, "", 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Builds the booking rows of one sales order. For each tax entry it groups the positions and
    ''' then writes either one customer-to-clearing row plus one clearing-to-account row per group,
    ''' or one customer-to-account row per group. Amounts are converted into the internal currency,
    ''' negated for reversed order types and written as whole cents. Returns Nothing after adding an
    ''' error when the order, an account or a tax code cannot be resolved.
    ''' </summary>
    Private Function mcolGetSalesOrderBookingPos(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer, ByVal lOrderID As Integer) As Sys.Tools.Collection
        Dim bReverse As Boolean
        ' The order object is loaded below and provides header properties, Taxes, Positions and
        ' Payments to the rest of the method.
        Dim oSalesOrder As New BusinessTasks.Sales.Orders.SalesOrder
        Dim oTax As BusinessTasks.Sales.Orders.SalesOrderTax
        Dim colBookingPos As Sys.Tools.Collection, colGroupedPos As Sys.Tools.Collection
        Dim oTempBookingPos As BookingPos
        Dim oTempGroupedPos As GroupedPos
        Dim lTaxkey, lTaxCode, lAppType, lTemp As Integer
        Dim rsTemp As Sys.Data.Recordset
        Dim cTemp As Decimal
        Dim dtBookingDate, dtDueDate As Date
        Dim sBookingText, sOrderNumber, sDate, sAccount, sAccount2, sClearingAccount, sCurrUnit As String

        ' A load failure is reported with the order ID in the message.
        If Not oSalesOrder.gbLoad(oclientinfo, lOrderID) Then
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler beim Lesen des Belegs $1"), "$1", lOrderID), "", 1, 0)
            Exit Function
        End If

        ' For sales documents, a Fincancials value above zero marks a credit note. The
        ' purchase side negates the values below zero (its invoices) instead.
        lAppType = DataMethods.glGetDBValue(oclientinfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" & oSalesOrder.oMember.lProp("OrderType"))

        ' Only a positive Fincancials value sets bReverse. Zero and negative values keep the
        ' amounts as they are.
        If lAppType > 0 Then
            ' Gutschrift
            bReverse = True
        End If

        colBookingPos = New Sys.Tools.Collection


        ' Belegnummer verdichten auf zwölf Stellen (oder sechs Stellen im Klassik-Modus)
        sBookingText = oSalesOrder.oMember.sProp("OrderNumber")
        If oTransfer.bKNE Then
            ' In KNE the order number keeps its last 12 characters, otherwise its last 6;
            ' RE000123456 becomes 123456 outside KNE.
            sOrderNumber = StringFunctions.Right(sBookingText, 12)
        Else
            sOrderNumber = StringFunctions.Right(sBookingText, 6)
        End If

        ' Buchungsdatum
        dtBookingDate = oSalesOrder.oMember.dtProp("BookingDate")

        ' bUseOrderDate changes only the row date. Due dates below still count from BookingDate.
        If oTransfer.bUseOrderDate Then
            ' Statt Buchungsdatum das Auftragsdatum verwenden
            dtBookingDate = oSalesOrder.oMember.dtProp("OrderDate")
        End If

        ' Day and month as two digits each, so the 5th of March gives 0503. The year is not part
        ' of this field.
        sDate = StringFunctions.Format(CDec(DataTypeFunctions.Day(dtBookingDate)), "00") & StringFunctions.Format(CDec(DataTypeFunctions.Month(dtBookingDate)), "00")

        ' Kundenkonto
        Dim oBookingDest As New Sys.Tools.DynamicObject

        ' Standard ist der Auftragskunde, alternativ ein abweichender Rechnungsempfänger
        oBookingDest.Prop("CustomerID") = oSalesOrder.oMember.lProp("CustomerID")
        ' The DynamicObject goes to the event below. Handlers see the resolved customer ID and
        ' number and may set CustAccount.
        oBookingDest.Prop("CustomerNumber") = oSalesOrder.oMember.sProp("CustomerNumber")
        ' A nonzero InvoiceTo replaces both the ID and the number; the number is read from
        ' tdCustomers.
        If Not oSalesOrder.oMember.lProp("InvoiceTo") = 0 Then
            oBookingDest.Prop("CustomerID") = oSalesOrder.oMember.lProp("InvoiceTo")
            ' An InvoiceTo that has no customer row gives an empty number, and the transformation
            ' below then reports it.
            oBookingDest.Prop("CustomerNumber") = DataMethods.gsGetDBValue(oclientinfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oSalesOrder.oMember.lProp("InvoiceTo"))
        End If

        ' Ereignis auslösen; es kann das Kundenkonto vorgeben
        SysEvents.gbRaiseBeforeEventObject(oclientinfo, "AccountingDatev", "SalesOrder", "", oBookingDest)

        ' Wenn nicht vorgegeben -> Kontonummerntransformation
        If Not oBookingDest.sProp("CustAccount") = "" Then
            ' A CustAccount set by a handler is used exactly as given, without transformation or
            ' padding.
            sAccount = oBookingDest.sProp("CustAccount")
        Else
            ' The customer number is turned into an account with the configured length and method.
            sAccount = Tools.gsTransformAccountNumber(oclientinfo, oBookingDest.sProp("CustomerNumber"), oTransfer.lTransformLength, oTransfer.lTransformMethod, True)
            If sAccount = "" Then
                oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", oBookingDest.sProp("CustomerNumber")), "", 1, 0)
                Exit Function
            End If
        End If

        ' Währungskennung
        sBookingText = Currencies.gsCurrUnitInternal(oclientinfo, oSalesOrder.oMember.lProp("BookingPeriod"))

        ' KNE rows carry the internal currency code itself, taken from the order's booking period.
        If oTransfer.bKNE Then
            sCurrUnit = sBookingText
        Else
            ' 1 für EUR, sonst 2
            sCurrUnit = BasicFunctions.IIf(sBookingText = "EUR", "1", "2")
        End If

        ' Erst einmal alle Positionen gruppieren
        For Each oTax In oSalesOrder.Taxes
            ' Nothing from the grouping abandons the whole order, including tax entries not yet
            ' processed.
            colGroupedPos = mcolGetGroupedSalesOrderPos(oclientinfo, oSalesOrder, oTax, oTransfer.bCostObjectives)
            If colGroupedPos Is Nothing Then Exit Function

            ' Clearing mode applies when there is more than one group for this tax key and
            ' clearing is not switched off. With a single group, or with bNoClearing, the ElseIf
            ' below books each group directly. An empty group collection adds no rows in either
            ' branch.
            If (colGroupedPos.Count() > 1) And Not oTransfer.bNoClearing Then
                ' Hauptsteuerschlüssel wird ermittelt
                lTaxkey = oTax.lTaxKey
                ' ClearingAccount of the sales-side tax entry (SalesTax=-1). lTemp holds this
                ' account ID until it is reused for the DatevAutomatic flag.
                lTemp = DataMethods.glGetDBValue(oclientinfo, "ClearingAccount", "tdTaxAccounts", "SalesTax=-1 AND TaxKey=" & lTaxkey)
                If lTemp = 0 Then
                    oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Verrechnungskonto für Steuerschlüssel $1 fehlt"), "$1", lTaxkey), "", 1, 0)
                    Exit Function
                End If

                ' Zeile zum Verrechnungsschlüssel hinzufügen
                oTempBookingPos = New BookingPos

                ' The clearing account ID is resolved to its row so that DatevAccount, when set,
                ' replaces the internal account number.
                rsTemp = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "AccountID=" & lTemp)
                If rsTemp.EOF Then
                    ' Kein Verrechnungskonto bekannt
                    oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Verrechnungskonto für Steuerschlüssel $1 fehlerhaft"), "$1", lTaxkey), "", 1, 0)
                    Exit Function
                Else
                    ' Verrechnungskonto lesen
                    If DataTypeFunctions.IsDBNull(rsTemp.Fields("DatevAccount").Value) Then
                        ' A null DatevAccount falls back to the internal AccountNumber.
                        sAccount2 = rsTemp.Fields("AccountNumber").sValue
                    Else
                        sAccount2 = rsTemp.Fields("DatevAccount").sValue
                    End If
                    ' From here lTemp holds the clearing account's DatevAutomatic flag as -1 or 0.
                    ' The flag decides the layout of the clearing row and of every group row
                    ' below.
                    lTemp = rsTemp.Fields("DatevAutomatic").bValue

                End If
                ' Closed before the group loop reuses rsTemp for the group accounts.
                rsTemp.Close()

                ' Pads on the right with zeros and cuts to AccountNumberLength minus one. With
                ' length 9, 1590 becomes 15900000; with length 5, 123456 becomes 1234.
                sAccount2 = StringFunctions.Left(sAccount2 & "000000000", oTransfer.lTransformLength - 1)

                sClearingAccount = sAccount2
                ' lTemp = True compares with -1, the Integer value of True. With the flag set, the
                ' clearing row carries the bare account and the group rows get tax key 40. Without
                ' it, the clearing row carries the tax code and the group rows the bare account.
                If lTemp = True Then
                    ' Konto für Gegenkonto verwenden
                    oTempBookingPos.sAccount2 = sAccount2

                Else ' Zeilenweise angeben
                    ' Konto für Gegenkonto nicht verwenden, aber über TaxCode attribuieren
                    lTaxCode = Sys.Main.Tax.glGetTaxKeyTaxCode(oclientinfo, oTransfer.lAppType, lTaxkey, CDate(oSalesOrder.oMember.dtProp("BookingDate")))

                    ' A -1 from the tax code lookup means no mapping exists for this tax key on
                    ' the order's booking date.
                    If lTaxCode = -1 Then
                        oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", lTaxkey), "", 1, 0)
                        Exit Function
                    End If

                    ' KNE keeps account and tax code in separate fields. The other format puts the
                    ' code before the last five digits of the account: with length 5, code 3 and
                    ' account 1590 give 301590.
                    If oTransfer.bKNE Then
                        oTempBookingPos.sAccount2 = sAccount2
                        oTempBookingPos.sTaxKey = CStr(lTaxCode)
                    Else
                        ' Right takes five characters and the "00000" format pads them back to
                        ' five digits after CDec. A padded account longer than five loses its
                        ' leading digits here.
                        sAccount2 = lTaxCode & StringFunctions.Format(CDec(StringFunctions.Right(sAccount2, 5)), "00000")
                        oTempBookingPos.sAccount2 = sAccount2
                    End If

                End If

                ' Umsatz füllen
                If Not oSalesOrder.oMember.lProp("PriceType") = 0 Then
                    ' With a nonzero PriceType only cTaxBase is booked. The grouping treats
                    ' cTaxBase minus cTaxValue as the net in that mode, so cTaxBase is the gross
                    ' there; otherwise tax is added to the base.
                    cTemp = oTax.cTaxBase
                Else
                    cTemp = oTax.cTaxBase + oTax.cTaxValue
                End If

                ' Converts from the order currency, at the order's stored rate and booking date,
                ' into the internal currency.
                cTemp = Currencies.gcCurrConvert(oclientinfo, _
                    cTemp, oSalesOrder.oMember.dtProp("BookingDate"), oSalesOrder.oMember.sProp("CurrUnit"), _
                    oSalesOrder.oMember.dProp("CurrRate"), "", 0, True)

                ' Reversal is applied after conversion and to every row of the order, so clearing
                ' and group rows keep matching signs.
                If bReverse Then
                    cTemp = cTemp * -1
                End If

                ' Whole cents without a separator: 119.00 gives 11900, and a reversed 119.00 gives
                ' -11900.
                sBookingText = StringFunctions.Format(cTemp * 100, "0")
                oTempBookingPos.sTurnover = sBookingText

                ' Belegnummer drucken
                oTempBookingPos.sOrderNumber = sOrderNumber

                ' Datum drucken
                oTempBookingPos.sDate = sDate

                ' Solange kein Text eingegeben ist
                oTempBookingPos.sText = "Ausgangsrechnung"

                ' Kundenkonto
                oTempBookingPos.sAccount = sAccount

                ' EU-ID
                oTempBookingPos.sEUID = oSalesOrder.oMember.sProp("VATNumber")

                ' Währungskennziffer
                oTempBookingPos.sCurrUnit = sCurrUnit

                ' The clearing row has no cost assignment; cost centers and objectives go on the
                ' group rows.
                oTempBookingPos.sCostCenter = ""

                oTempBookingPos.sCostObjective = ""

                ' Zahlungsziel = Erste Fälligkeit
                If oSalesOrder.Payments.lCount > 0 Then
                    ' The due date is the first payment entry's PaymentTarget in days after
                    ' BookingDate, so 30 days give the date 30 days later. ToString uses the .NET
                    ' pattern ddMMyy.
                    dtDueDate = DataTypeFunctions.DateAdd("d", _
                        oSalesOrder.Payments.oItem(0).oMember.lProp("PaymentTarget"), _
                        oSalesOrder.oMember.dtProp("BookingDate"))

                    ' Without payment entries sDueDate stays unset, and the writer skips
                    ' Belegfeld2.
                    oTempBookingPos.sDueDate = dtDueDate.ToString("ddMMyy")
                End If
                ' Gruppierte Zeile ausgeben
                colBookingPos.Add(oTempBookingPos)

                ' Kontierungszeilen ausgeben
                For Each oTempGroupedPos In colGroupedPos

                    ' One clearing-to-account row per group, with the clearing account as Konto.
                    ' The amount is the group's net only, while the clearing row above carries the
                    ' tax entry's total.
                    oTempBookingPos = New BookingPos

                    ' The group account is looked up so that DatevAccount is used when set. An
                    ' account not found in tdImpersonalAccounts is used as it is.
                    rsTemp = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "Accountnumber=" & DataTools.gsStr2Sql(oTempGroupedPos.sAccount))
                    If rsTemp.EOF Then
                        sAccount2 = oTempGroupedPos.sAccount
                    ElseIf DataTypeFunctions.IsDBNull(rsTemp.Fields("DatevAccount").Value) Then
                        sAccount2 = rsTemp.Fields("AccountNumber").sValue
                    Else
                        sAccount2 = rsTemp.Fields("DatevAccount").sValue
                    End If

                    rsTemp.Close()
                    ' Same padding rule as for the clearing account.
                    sAccount2 = StringFunctions.Left(sAccount2 & "000000000", oTransfer.lTransformLength - 1)

                    ' lTemp is still the clearing account's flag from above, not a value of each
                    ' group.
                    If lTemp = False Then
                        oTempBookingPos.sAccount2 = sAccount2
                    Else

                        If oTransfer.bKNE Then
                            oTempBookingPos.sAccount2 = sAccount2
                            'Kontoanbindung ohne Steuerschlüsselangabe => 40
                            oTempBookingPos.sTaxKey = "40"
                        Else
                            ' Prefix 40 before the last five digits: account 8400 with length 5
                            ' gives 4008400.
                            sAccount2 = "40" & StringFunctions.Format(CDec(StringFunctions.Right(sAccount2, 5)), "00000")
                            oTempBookingPos.sAccount2 = sAccount2
                        End If

                    End If

                    ' Umsatz füllen
                    cTemp = oTempGroupedPos.cNetSum

                    ' Each group net is converted on its own, so rounding in the conversion can
                    ' make the group rows add up to slightly more or less than the converted
                    ' clearing total.
                    cTemp = Currencies.gcCurrConvert(oclientinfo, _
                        cTemp, oSalesOrder.oMember.dtProp("BookingDate"), oSalesOrder.oMember.sProp("CurrUnit"), _
                        oSalesOrder.oMember.dProp("CurrRate"), "", 0, True)

                    If bReverse Then
                        cTemp = cTemp * -1
                    End If

                    ' Group nets in cents, with the same sign rule as the clearing row.
                    sBookingText = StringFunctions.Format(cTemp * 100, "0")
                    oTempBookingPos.sTurnover = sBookingText

                    ' Belegnummer drucken
                    oTempBookingPos.sOrderNumber = sOrderNumber

                    ' Datum drucken
                    oTempBookingPos.sDate = sDate

                    ' Solange kein Text eingegeben ist
                    oTempBookingPos.sText = "Ausgangsrechnung"
                    ' Verrechnungskonto
                    oTempBookingPos.sAccount = sClearingAccount
                    ' EU-ID
                    oTempBookingPos.sEUID = oSalesOrder.oMember.sProp("VATNumber")

                    oTempBookingPos.sCurrUnit = sCurrUnit

                    ' Kostenstelle und Kostenträger schreiben
                    oTempBookingPos.sCostCenter = oTempGroupedPos.sCostCenter
                    ' Cost center and objective come from the group, which in turn took them from
                    ' the position or from the order defaults.
                    oTempBookingPos.sCostObjective = oTempGroupedPos.sCostObjective

                    ' Zahlungsziel = Erste Fälligkeit
                    If oSalesOrder.Payments.lCount > 0 Then
                        dtDueDate = DataTypeFunctions.DateAdd("d", _
                            oSalesOrder.Payments.oItem(0).oMember.lProp("PaymentTarget"), _
                            oSalesOrder.oMember.dtProp("BookingDate"))

                        oTempBookingPos.sDueDate = dtDueDate.ToString("ddMMyy")

                    End If

                    ' Zeile schreiben
                    colBookingPos.Add(oTempBookingPos)
                Next

            ElseIf (colGroupedPos.Count() = 1) Or oTransfer.bNoClearing Then ' Pro Position ein Buchungssatz
                ' Direct mode: each group becomes one row from the customer account to the group
                ' account, with net and tax together, so no clearing account is used.
                For Each oTempGroupedPos In colGroupedPos

                    oTempBookingPos = New BookingPos

                    rsTemp = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "Accountnumber=" & DataTools.gsStr2Sql(oTempGroupedPos.sAccount))
                    ' An account missing from tdImpersonalAccounts is treated like an automatic
                    ' one and written without a tax code.
                    If rsTemp.EOF Then
                        sAccount2 = oTempGroupedPos.sAccount
                        lTemp = True
                    Else
                        If DataTypeFunctions.IsDBNull(rsTemp.Fields("DatevAccount").Value) Then
                            sAccount2 = rsTemp.Fields("AccountNumber").sValue
                        Else
                            sAccount2 = rsTemp.Fields("DatevAccount").sValue
                        End If
                        ' Here the flag comes from the group's own account, unlike in the clearing
                        ' branch.
                        lTemp = rsTemp.Fields("DatevAutomatic").bValue
                    End If
                    rsTemp.Close()

                    sAccount2 = StringFunctions.Left(sAccount2 & "000000000", oTransfer.lTransformLength - 1)
                    ' An automatic account carries no tax code; otherwise the tax entry's code is
                    ' attached as in the clearing row.
                    If lTemp = True Then
                        oTempBookingPos.sAccount2 = sAccount2
                    Else
                        ' Steuerschlüssel als Zusatzangabe verwenden
                        lTaxCode = Sys.Main.Tax.glGetTaxKeyTaxCode(oclientinfo, oTransfer.lAppType, oTax.lTaxKey, CDate(oSalesOrder.oMember.dtProp("BookingDate")))

                        If lTaxCode = -1 Then
                            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", oTax.lTaxKey), "", 1, 0)
                            Exit Function
                        End If

                        If oTransfer.bKNE Then
                            oTempBookingPos.sAccount2 = sAccount2
                            oTempBookingPos.sTaxKey = CStr(lTaxCode)
                        Else
                            ' The non-KNE prefix follows the same five-digit rule as above.
                            sAccount2 = lTaxCode & StringFunctions.Format(CDec(StringFunctions.Right(sAccount2, 5)), "00000")
                            oTempBookingPos.sAccount2 = sAccount2
                        End If

                    End If

                    ' Umsatz füllen
                    cTemp = oTempGroupedPos.cNetSum + oTempGroupedPos.cTaxSum

                    ' Gross amount of the group, net plus the tax adjusted by the grouping; 100.00
                    ' net and 19.00 tax give 119.00 before conversion.
                    cTemp = Currencies.gcCurrConvert(oclientinfo, _
                        cTemp, oSalesOrder.oMember.dtProp("BookingDate"), oSalesOrder.oMember.sProp("CurrUnit"), _
                        oSalesOrder.oMember.dProp("CurrRate"), "", 0, True)

                    If bReverse Then
                        cTemp = cTemp * -1
                    End If

                    ' Cents string, negated for reversed order types.
                    sBookingText = StringFunctions.Format(cTemp * 100, "0")
                    oTempBookingPos.sTurnover = sBookingText

                    ' Belegnummer drucken
                    oTempBookingPos.sOrderNumber = sOrderNumber

                    ' Datum drucken
                    oTempBookingPos.sDate = sDate

                    ' Solange kein Text eingegeben ist
                    oTempBookingPos.sText = "Ausgangsrechnung"

                    ' Kundenkonto
                    oTempBookingPos.sAccount = sAccount

                    ' EU-ID
                    oTempBookingPos.sEUID = oSalesOrder.oMember.sProp("VATNumber")

                    ' Währungskennziffer
                    oTempBookingPos.sCurrUnit = sCurrUnit


                    ' Direct rows keep the group's cost assignment, since no separate clearing row
                    ' exists.
                    oTempBookingPos.sCostCenter = oTempGroupedPos.sCostCenter
                    oTempBookingPos.sCostObjective = oTempGroupedPos.sCostObjective

                    ' Zahlungsziel = Erste Fälligkeit
                    If oSalesOrder.Payments.lCount > 0 Then
                        dtDueDate = DataTypeFunctions.DateAdd("d", _
                            oSalesOrder.Payments.oItem(0).oMember.lProp("PaymentTarget"), _
                            oSalesOrder.oMember.dtProp("BookingDate"))

                        oTempBookingPos.sDueDate = dtDueDate.ToString("ddMMyy")

                    End If

                    colBookingPos.Add(oTempBookingPos)
                Next
            End If
        Next

        ' Holds the rows of every tax entry in the order of the Taxes collection. An order without
        ' qualifying positions returns an empty collection, not Nothing.
        Return colBookingPos

    End Function

    ''' <summary>
    ''' Purchase counterpart of the sales row builder. It books against the supplier account, reads
    ''' tax accounts with SalesTax=0 and gets tax codes through glGetTaxKeyTaxCode2. It differs in
    ''' which order number is sent, in negating amounts for negative Fincancials values, in having
    ''' no account event and in the option to leave out due dates.
    ''' </summary>
    Private Function mcolGetPurchaseOrderBookingPos(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer, ByVal lOrderID As Integer) As Sys.Tools.Collection
        Dim bReverse As Boolean
        Dim oPurchaseOrder As New BusinessTasks.Purchase.Orders.PurchaseOrder
        Dim oTax As BusinessTasks.Purchase.Orders.PurchaseOrderTax
        Dim colBookingPos As Sys.Tools.Collection, colGroupedPos As Sys.Tools.Collection
        Dim oTempBookingPos As BookingPos
        Dim oTempGroupedPos As GroupedPos
        Dim lTaxkey, lTaxCode, lAppType, lTemp As Integer
        Dim rsTemp As Sys.Data.Recordset
        Dim cTemp As Decimal
        Dim dtBookingDate, dtDueDate As Date
        Dim sBookingText, sOrderNumber, sDate, sAccount, sAccount2, sClearingAccount, sCurrUnit As String

        If Not oPurchaseOrder.gbLoad(oclientinfo, lOrderID) Then
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler beim Lesen des Belegs $1"), "$1", lOrderID), "", 1, 0)
            Exit Function
        End If

        ' On the purchase side only a negative Fincancials value sets bReverse, the opposite sign
        ' test from the sales side.
        lAppType = DataMethods.glGetDBValue(oclientinfo, "Fincancials", "tdPurchaseOrderTypes", "OrderType=" & oPurchaseOrder.oMember.lProp("OrderType"))

        ' A purchase invoice has a Fincancials value below zero (a credit note one above, as on
        ' the sales side); its amounts are negated, as the supplier account (Konto) takes the credit.
        If lAppType < 0 Then
            ' Gutschrift
            bReverse = True
        End If

        colBookingPos = New Sys.Tools.Collection

        ' Belegnummer verdichten auf zwölf Stellen (oder sechs Stellen im Klassik-Modus)
        ' Statt der Beschaffungsnummer ggf. die Referenz-Belegnummer übertragen
        sBookingText = oPurchaseOrder.oMember.sProp("OrderNumber")

        ' The reference number replaces the own order number unless bPurchaseFixOrderNumber is set
        ' or the reference is empty. Spaces are then removed before truncation, so 12 345 678
        ' becomes 12345678 and then 345678 outside KNE.
        If Not oTransfer.bPurchaseFixOrderNumber And Not oPurchaseOrder.oMember.sProp("ReferenceOrderNumber") = "" Then
            sBookingText = oPurchaseOrder.oMember.sProp("ReferenceOrderNumber")
        End If

        ' Leerzeichen entfernen
        sBookingText = StringFunctions.Replace(sBookingText, " ", "")

        ' Same length rule as for sales: 12 characters in KNE, otherwise 6.
        If oTransfer.bKNE Then
            sOrderNumber = StringFunctions.Right(sBookingText, 12)
        Else
            sOrderNumber = StringFunctions.Right(sBookingText, 6)
        End If

        ' Buchungsdatum
        dtBookingDate = oPurchaseOrder.oMember.dtProp("BookingDate")

        ' As on the sales side, this changes only the row date, not the due-date base.
        If oTransfer.bUseOrderDate Then
            dtBookingDate = oPurchaseOrder.oMember.dtProp("OrderDate")
        End If

        ' Day and month as four digits, with no year.
        sDate = StringFunctions.Format(CDec(DataTypeFunctions.Day(dtBookingDate)), "00") & StringFunctions.Format(CDec(DataTypeFunctions.Month(dtBookingDate)), "00")

        ' Lieferantenkonto
        sAccount = Tools.gsTransformAccountNumber(oclientinfo, oPurchaseOrder.oMember.sProp("SupplierNumber"), oTransfer.lTransformLength, oTransfer.lTransformMethod, False)
        ' The supplier account comes straight from the transformation; no event can override it
        ' here.
        If sAccount = "" Then
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", oPurchaseOrder.oMember.sProp("SupplierNumber")), "", 1, 0)
            Exit Function
        End If

        ' Währungskennung
        sBookingText = Currencies.gsCurrUnitInternal(oclientinfo, oPurchaseOrder.oMember.lProp("BookingPeriod"))

        If oTransfer.bKNE Then
            sCurrUnit = sBookingText
        Else
            ' 1 für EUR, sonst 2
            sCurrUnit = BasicFunctions.IIf(sBookingText = "EUR", "1", "2")
        End If

        ' Erst einmal alle Positionen gruppieren
        For Each oTax In oPurchaseOrder.Taxes

            ' Nothing from the grouping ends the whole order.
            colGroupedPos = mcolGetGroupedPurchaseOrderPos(oclientinfo, oPurchaseOrder, oTax, oTransfer.bCostObjectives)
            If colGroupedPos Is Nothing Then Exit Function

            ' Same branch rule as for sales: clearing for several groups unless bNoClearing,
            ' otherwise one direct row per group.
            If (colGroupedPos.Count() > 1) And Not oTransfer.bNoClearing Then
                ' Hauptsteuerschlüssel wird ermittelt
                lTaxkey = oTax.lTaxKey
                ' Purchase-side clearing account, selected by SalesTax=0.
                lTemp = DataMethods.glGetDBValue(oclientinfo, "ClearingAccount", "tdTaxAccounts", "SalesTax=0 AND TaxKey=" & lTaxkey)
                If lTemp = 0 Then
                    oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Verrechnungskonto für Steuerschlüssel $1 fehlt"), "$1", lTaxkey), "", 1, 0)
                    Exit Function
                End If

                ' Zeile zum Verrechnungsschlüssel hinzufügen
                oTempBookingPos = New BookingPos

                ' DatevAccount of the clearing account wins over AccountNumber when it is not
                ' null.
                rsTemp = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "AccountID=" & lTemp)
                If rsTemp.EOF Then
                    ' Kein Verrechnungskonto bekannt
                    oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Verrechnungskonto für Steuerschlüssel $1 fehlerhaft"), "$1", lTaxkey), "", 1, 0)
                    Exit Function
                Else
                    ' Verrechnungskonto lesen
                    If DataTypeFunctions.IsDBNull(rsTemp.Fields("DatevAccount").Value) Then
                        sAccount2 = rsTemp.Fields("AccountNumber").sValue
                    Else
                        sAccount2 = rsTemp.Fields("DatevAccount").sValue
                    End If
                    lTemp = rsTemp.Fields("DatevAutomatic").bValue

                End If

                rsTemp.Close()

                ' Padded or cut to the account length minus one before it is used both in the row
                ' and as the Konto of the group rows.
                sAccount2 = StringFunctions.Left(sAccount2 & "000000000", oTransfer.lTransformLength - 1)
                sClearingAccount = sAccount2

                If lTemp = True Then
                    ' Konto für Gegenkonto verwenden
                    oTempBookingPos.sAccount2 = sAccount2
                Else ' Zeilenweise angeben
                    ' Konto für Gegenkonto nicht verwenden, aber über TaxCode attribuieren
                    lTaxCode = Sys.Main.Tax.glGetTaxKeyTaxCode2(oclientinfo, oTransfer.lAppType, oTax.lTaxKey, CDate(oPurchaseOrder.oMember.dtProp("BookingDate")))

                    ' Purchase tax codes come from glGetTaxKeyTaxCode2; the sales side uses
                    ' glGetTaxKeyTaxCode.
                    If lTaxCode = -1 Then
                        oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", oTax.lTaxKey), "", 1, 0)
                        Exit Function
                    End If

                    If oTransfer.bKNE Then
                        oTempBookingPos.sAccount2 = sAccount2
                        oTempBookingPos.sTaxKey = CStr(lTaxCode)
                    Else
                        ' Tax code placed before the last five digits, as on the sales side.
                        sAccount2 = lTaxCode & StringFunctions.Format(CDec(StringFunctions.Right(sAccount2, 5)), "00000")
                        oTempBookingPos.sAccount2 = sAccount2
                    End If

                End If

                ' Umsatz füllen
                If Not oPurchaseOrder.oMember.lProp("PriceType") = 0 Then
                    ' With a nonzero PriceType only cTaxBase is booked, otherwise base plus tax.
                    cTemp = oTax.cTaxBase
                Else
                    cTemp = oTax.cTaxBase + oTax.cTaxValue
                End If

                cTemp = Currencies.gcCurrConvert(oclientinfo, _
                    cTemp, oPurchaseOrder.oMember.dtProp("BookingDate"), oPurchaseOrder.oMember.sProp("CurrUnit"), _
                    oPurchaseOrder.oMember.dProp("CurrRate"), "", 0, True)

                If bReverse Then
                    cTemp = cTemp * -1
                End If

                sBookingText = StringFunctions.Format(cTemp * 100, "0")
                oTempBookingPos.sTurnover = sBookingText

                ' Belegnummer und Datum drucken
                oTempBookingPos.sOrderNumber = sOrderNumber
                oTempBookingPos.sDate = sDate
                oTempBookingPos.sText = "Eingangsrechnung"
                oTempBookingPos.sAccount = sAccount

                oTempBookingPos.sEUID = oPurchaseOrder.oMember.sProp("VATNumber")
                oTempBookingPos.sCurrUnit = sCurrUnit

                oTempBookingPos.sCostCenter = ""
                oTempBookingPos.sCostObjective = ""

                If oPurchaseOrder.Payments.lCount > 0 Then
                    ' bPurchaseNoDueDate keeps sDueDate empty for every purchase row, so the
                    ' writer skips Belegfeld2.
                    If Not oTransfer.bPurchaseNoDueDate Then
                        ' Zahlungsziel = Erste Fälligkeit
                        dtDueDate = DataTypeFunctions.DateAdd("d", _
                            oPurchaseOrder.Payments(0).oMember.lProp("PaymentTarget"), _
                            oPurchaseOrder.oMember.dtProp("BookingDate"))

                        oTempBookingPos.sDueDate = dtDueDate.ToString("ddMMyy")
                    End If
                End If

                ' The clearing row is added before its group rows, so the file order is the total
                ' followed by its split.
                colBookingPos.Add(oTempBookingPos)

                ' Kontierungszeilen ausgeben
                For Each oTempGroupedPos In colGroupedPos
                    oTempBookingPos = New BookingPos

                    ' Group accounts resolve to DatevAccount when set; accounts not found are used
                    ' unchanged.
                    rsTemp = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "Accountnumber=" & DataTools.gsStr2Sql(oTempGroupedPos.sAccount))

                    If rsTemp.EOF Then
                        sAccount2 = oTempGroupedPos.sAccount
                    Else
                        If DataTypeFunctions.IsDBNull(rsTemp.Fields("DatevAccount").Value) Then
                            sAccount2 = rsTemp.Fields("AccountNumber").sValue
                        Else
                            sAccount2 = rsTemp.Fields("DatevAccount").sValue
                        End If
                    End If

                    rsTemp.Close()
                    ' Same padding to the account length minus one.
                    sAccount2 = StringFunctions.Left(sAccount2 & "000000000", oTransfer.lTransformLength - 1)

                    ' Same clearing-flag rule as on the sales side: plain accounts when the
                    ' clearing account is not automatic, tax key 40 when it is.
                    If lTemp = False Then
                        oTempBookingPos.sAccount2 = sAccount2
                    Else
                        If oTransfer.bKNE Then
                            oTempBookingPos.sAccount2 = sAccount2
                            oTempBookingPos.sTaxKey = "40"
                        Else
                            ' The non-KNE form puts 40 before the last five digits of the account.
                            sAccount2 = "40" & StringFunctions.Format(CDec(StringFunctions.Right(sAccount2, 5)), "00000")
                            oTempBookingPos.sAccount2 = sAccount2
                        End If
                    End If

                    ' Umsatz füllen
                    cTemp = oTempGroupedPos.cNetSum

                    cTemp = Currencies.gcCurrConvert(oclientinfo, _
                        cTemp, oPurchaseOrder.oMember.dtProp("BookingDate"), oPurchaseOrder.oMember.sProp("CurrUnit"), _
                        oPurchaseOrder.oMember.dProp("CurrRate"), "", 0, True)

                    If bReverse Then
                        cTemp = cTemp * -1
                    End If

                    sBookingText = StringFunctions.Format(cTemp * 100, "0")
                    oTempBookingPos.sTurnover = sBookingText

                    ' Belegnummer drucken
                    oTempBookingPos.sOrderNumber = sOrderNumber
                    oTempBookingPos.sDate = sDate
                    oTempBookingPos.sText = "Eingangsrechnung"
                    ' The group rows use the clearing account as Konto, balancing the
                    ' supplier-to-clearing row above.
                    oTempBookingPos.sAccount = sClearingAccount
                    oTempBookingPos.sEUID = oPurchaseOrder.oMember.sProp("VATNumber")
                    oTempBookingPos.sCurrUnit = sCurrUnit
                    oTempBookingPos.sCostCenter = oTempGroupedPos.sCostCenter
                    oTempBookingPos.sCostObjective = oTempGroupedPos.sCostObjective

                    If oPurchaseOrder.Payments.lCount > 0 Then
                        If Not oTransfer.bPurchaseNoDueDate Then
                            ' Zahlungsziel = Erste Fälligkeit
                            dtDueDate = DataTypeFunctions.DateAdd("d", _
                                oPurchaseOrder.Payments(0).oMember.lProp("PaymentTarget"), _
                                oPurchaseOrder.oMember.dtProp("BookingDate"))

                            oTempBookingPos.sDueDate = dtDueDate.ToString("ddMMyy")
                        End If
                    End If

                    ' One row per group after the clearing row.
                    colBookingPos.Add(oTempBookingPos)

                Next

            ElseIf (colGroupedPos.Count() = 1) Or oTransfer.bNoClearing Then  ' Eine Zeile pro Position
                ' Direct mode for purchases. An unknown account sets lTemp True and is written
                ' without a tax code.
                For Each oTempGroupedPos In colGroupedPos
                    oTempBookingPos = New BookingPos

                    rsTemp = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "Accountnumber=" & DataTools.gsStr2Sql(oTempGroupedPos.sAccount))

                    If rsTemp.EOF Then
                        sAccount2 = oTempGroupedPos.sAccount
                        lTemp = True
                    Else
                        If DataTypeFunctions.IsDBNull(rsTemp.Fields("DatevAccount").Value) Then
                            sAccount2 = rsTemp.Fields("AccountNumber").sValue
                        Else
                            sAccount2 = rsTemp.Fields("DatevAccount").sValue
                        End If
                        lTemp = rsTemp.Fields("DatevAutomatic").bValue
                    End If

                    rsTemp.Close()
                    sAccount2 = StringFunctions.Left(sAccount2 & "000000000", oTransfer.lTransformLength - 1)

                    ' An automatic account carries no tax code; otherwise the purchase tax code is
                    ' attached.
                    If lTemp = True Then
                        oTempBookingPos.sAccount2 = sAccount2
                    Else
                        lTaxCode = Sys.Main.Tax.glGetTaxKeyTaxCode2(oclientinfo, oTransfer.lAppType, oTax.lTaxKey, CDate(oPurchaseOrder.oMember.dtProp("BookingDate")))
                        If lTaxCode = -1 Then
                            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", oTax.lTaxKey), "", 1, 0)
                            Exit Function
                        End If


                        If oTransfer.bKNE Then
                            oTempBookingPos.sAccount2 = sAccount2
                            oTempBookingPos.sTaxKey = CStr(lTaxCode)
                        Else
                            ' Tax code placed before the last five digits outside KNE.
                            sAccount2 = lTaxCode & StringFunctions.Format(CDec(StringFunctions.Right(sAccount2, 5)), "00000")
                            oTempBookingPos.sAccount2 = sAccount2
                        End If

                    End If


                    ' Umsatz füllen
                    cTemp = oTempGroupedPos.cNetSum + oTempGroupedPos.cTaxSum

                    cTemp = Currencies.gcCurrConvert(oclientinfo, _
                        cTemp, oPurchaseOrder.oMember.dtProp("BookingDate"), oPurchaseOrder.oMember.sProp("CurrUnit"), _
                        oPurchaseOrder.oMember.dProp("CurrRate"), "", 0, True)

                    If bReverse Then
                        cTemp = cTemp * -1
                    End If

                    sBookingText = StringFunctions.Format(cTemp * 100, "0")
                    oTempBookingPos.sTurnover = sBookingText

                    ' Belegnummer drucken
                    oTempBookingPos.sOrderNumber = sOrderNumber

                    oTempBookingPos.sDate = sDate
                    oTempBookingPos.sText = "Eingangsrechnung"

                    ' Direct rows book from the supplier account itself.
                    oTempBookingPos.sAccount = sAccount
                    oTempBookingPos.sEUID = oPurchaseOrder.oMember.sProp("VATNumber")
                    oTempBookingPos.sCurrUnit = sCurrUnit
                    oTempBookingPos.sCostCenter = oTempGroupedPos.sCostCenter
                    oTempBookingPos.sCostObjective = oTempGroupedPos.sCostObjective

                    If oPurchaseOrder.Payments.lCount > 0 Then
                        If Not oTransfer.bPurchaseNoDueDate Then
                            ' Zahlungsziel = Erste Fälligkeit
                            dtDueDate = DataTypeFunctions.DateAdd("d", _
                                oPurchaseOrder.Payments(0).oMember.lProp("PaymentTarget"), _
                                oPurchaseOrder.oMember.dtProp("BookingDate"))

                            ' Due date written as ddMMyy unless bPurchaseNoDueDate is set.
                            oTempBookingPos.sDueDate = dtDueDate.ToString("ddMMyy")
                        End If
                    End If

                    colBookingPos.Add(oTempBookingPos)
                Next
            End If
        Next

        ' An empty collection when no tax entry yields rows; Nothing after any reported error.
        Return colBookingPos

    End Function

    ''' <summary>
    ''' Writes one master-data item as its own record: the item number into Kennziffer and the
    ''' value, keeping its first lMaxLength characters, into Wert. Empty values write nothing and
    ''' count as success, so optional attributes can be passed unchecked. Returns True only when the
    ''' record write returned 0.
    ''' </summary>
    Private Function mbWriteBaseDataItem(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer, ByVal sItem As String, ByVal sValue As String, ByVal lMaxLength As Integer) As Boolean
        Dim lResult As Integer

        If sValue = "" Then Return True

        ' The record created by the caller is reused; each call overwrites both fields before
        ' writing.
        oTransfer.oWrite.SetField("Kennziffer", sItem, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Wert", StringFunctions.Left(sValue, lMaxLength), oTransfer.lErrCount)
        lResult = oTransfer.oWrite.WriteTempSet(oTransfer.lErrCount)

        Return lResult = 0
    End Function

#End Region

#Region " Read more (AccInterface)"

    ''' <summary>
    ''' Creates a fresh output folder and returns its path with a trailing backslash, or an empty
    ''' string after adding an error. With the general property DatevTempPath set, a randomly
    ''' numbered DTV folder below it is used. Otherwise the folder is named after the client ID plus
    ''' a random number, below the client document path and the current database name.
    ''' </summary>
    Private Function msGetFilePath(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer, ByVal oProperties As Sys.Tools.DynamicObject) As String
        Dim sPath, sDBPath As String
        Dim oFolder As Sys.FileObjects.Folder

        ' Set first so that every Exit Function below returns an empty string.
        msGetFilePath = ""

        ' Konfigurierten Ausgabepfad ermitteln
        sPath = GeneralProperties.gsGetGeneralProperty(oclientinfo, "DatevTempPath")

        ' An empty DatevTempPath selects the database-folder branch below.
        If Not sPath = "" Then

            ' Backslash am Ende sicherstellen
            If Not StringFunctions.Right(sPath, 1) = "\" Then sPath = sPath & "\"

            ' Eindeutiges Unterverzeichnis ergänzen
            sPath = sPath & "DTV" & CInt(BasicFunctions.Rnd() * 100000)

            oFolder = Nothing

            ' The random suffix runs from 0 to 100000, so a draw of 0.42 gives DTV42000. An
            ' existing folder of that name is reused as it is.
            oFolder = Sys.FileObjects.FileSystem.GetFolder(sPath)
            If oFolder Is Nothing Then
                oFolder = Sys.FileObjects.FileSystem.CreateFolder(sPath)
                If oFolder Is Nothing Then
                    oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler beim Erstellen des Ausgabe-Pfads."), "", 1, 0)
                    Exit Function
                End If
            End If

            ' Backslash anhängen
            Return sPath & "\"

        Else

            ' Standardpfad unterhalb des Dokumentpfads der Datenbank
            sPath = oclientinfo.sClientID & CInt(BasicFunctions.Rnd() * 100000)

            ' The database folder is the client document path plus the name from
            ' sCurrentDatabase(True).
            sDBPath = oclientinfo.sDocPath & "\" & oclientinfo.oClientProperties.sCurrentDatabase(True)

            sPath = sDBPath & "\" & sPath

            ' From here errors do not raise. A failed step shows up only as Nothing from GetFolder
            ' or CreateFolder, which the checks below report.
            On Error Resume Next

            ' Verzeichnis löschen
            oFolder = Sys.FileObjects.FileSystem.GetFolder(sPath)
            ' A leftover folder with the same random name is deleted first. mbStoreFiles stores
            ' every file found in the folder, so leftovers would be stored too.
            If Not oFolder Is Nothing Then oFolder.Delete()

            oFolder = Nothing

            ' Übergeordnetes Verzeichnis ggf. anlegen
            oFolder = Sys.FileObjects.FileSystem.GetFolder(sDBPath)
            ' The database folder is created when missing, and the run folder is created inside it
            ' afterwards.
            If oFolder Is Nothing Then
                oFolder = Sys.FileObjects.FileSystem.CreateFolder(sDBPath)
                If oFolder Is Nothing Then
                    oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler beim Erstellen des Ausgabe-Pfads."), "", 1, 0)
                    Exit Function
                End If
            End If

            oFolder = Nothing
            oFolder = Sys.FileObjects.FileSystem.CreateFolder(sPath)

            If oFolder Is Nothing Then
                oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler beim Erstellen des Ausgabe-Pfads."), "", 1, 0)
                Exit Function
            End If

            ' The trailing backslash is part of the returned path in both branches.
            msGetFilePath = sPath & "\"

        End If
    End Function

    ''' <summary>
    ''' Moves the files of a finished run into the database. It inserts one
    ''' tdTransferAccountingFileGroups row named with S or B, the date and a letter suffix, then one
    ''' tdTransferAccountingFiles row per file in the output folder with the content as a memo, and
    ''' finally deletes the folder. Its result is always True.
    ''' </summary>
    Private Function mbStoreFiles(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oTransfer As clsTransfer) As Boolean
        Dim lBatchID, lFileID As Integer
        Dim oFolder As Sys.FileObjects.Folder, oFile As Sys.FileObjects.File
        Dim oReader As Sys.FileObjects.BinReader
        Dim sContent, sFileGroupDesc, sInsert, sFileGroupShortDesc, sMax As String

        ' The folder is the one created by msGetFilePath and stored on the transfer object by
        ' gbStartTransfer.
        oFolder = Sys.FileObjects.FileSystem.GetFolder(oTransfer.sFilePath)

        ' Types from 3 to 6 are filed as master-data transfers with prefix S. Every other type,
        ' including 1, 2, 8 and 9, gets prefix B.
        If oTransfer.lTransferType > 2 And oTransfer.lTransferType < 7 Then
            ' The short description is the prefix letter plus six formatted date characters, seven
            ' characters in all.
            sFileGroupShortDesc = "S" & StringFunctions.Format(Date.Today, "ddmmyy")
            sFileGroupDesc = Dictionary.gsTranslate(oclientinfo, "Stammdatenübergabe Datev")
        Else
            sFileGroupShortDesc = "B" & StringFunctions.Format(Date.Today, "ddmmyy")
            sFileGroupDesc = Dictionary.gsTranslate(oclientinfo, "Bewegungsdatenübergabe Datev")
        End If

        ' Highest existing short description for the same prefix and date, found with LIKE on
        ' those seven characters.
        sMax = DataMethods.gsGetDBValue(oclientinfo, "MAX(FileGroupShortDesc)", "tdTransferAccountingFileGroups", "FileGroupShortDesc Like " & DataTools.gsStr2Sql(sFileGroupShortDesc & "%"))

        ' With no earlier group there is no suffix. A seven-character maximum gets A, and an
        ' eight-character one gets the next character code, so a maximum ending in A gives B. MAX
        ' compares text, so the unsuffixed entry sorts before its suffixed ones.
        If StringFunctions.Len(sMax) = 7 Then
            sFileGroupShortDesc = sFileGroupShortDesc & "A"
        ElseIf StringFunctions.Len(sMax) = 8 Then
            sFileGroupShortDesc = sFileGroupShortDesc & CStr(StringFunctions.Chr(StringFunctions.Asc(StringFunctions.Right(sMax, 1)) + 1))
        End If

        ' The long description adds the short one and the current user's description to the
        ' translated group label.
        sFileGroupDesc = sFileGroupDesc & " " & sFileGroupShortDesc
        sFileGroupDesc = sFileGroupDesc & " " & Sys.Main.User.gsGetUserDesc(oclientinfo)
        ' Dateigruppe eintragen
        lBatchID = Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdTransferAccountingFileGroups")
        ' CreationUser and the descriptions go through gsStr2Sql; the date goes through
        ' gsDate2Sql.
        sInsert = "INSERT INTO tdTransferAccountingFileGroups" & _
            "(FileGroupID,DivisionNr,CreationDate, CreationUser," & _
            "FileGroupShortDesc,FileGroupDesc,ApplicationID,BatchID) " & _
            " VALUES (" & lBatchID & "," & oclientinfo.oClientProperties.lDivisionNr & "," & Sys.Data.DataTools.gsDate2Sql(Date.Today) & "," & _
            Sys.Data.DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & "," & Sys.Data.DataTools.gsStr2Sql(sFileGroupShortDesc) & "," & _
            Sys.Data.DataTools.gsStr2Sql(sFileGroupDesc) & ",5," & oTransfer.lBatchID & ")"

        ' The group row is inserted before any file is read, so the group exists even when the
        ' folder holds no files.
        DataMethods2.glDBExecute(oclientinfo, sInsert)

        For Each oFile In oFolder.Files

            sMax = oFile.Name

            ' Each file is read completely with ReadAll(False) and closed before its row is
            ' inserted.
            oReader = Sys.FileObjects.FileSystem.OpenBinaryFile(oFile.Path)
            sContent = oReader.ReadAll(False)
            oReader.Close()

            ' Each file gets its own ID from the record-ID service before insertion.
            lFileID = Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdTransferAccountingFiles")

            sInsert = "INSERT INTO tdTransferAccountingFiles(FileID,FileGroupID,FileName,Binary) " & _
                "VALUES(" & lFileID & "," & lBatchID & "," & Sys.Data.DataTools.gsStr2Sql(sMax) & ",-1)"

            DataMethods2.glDBExecute(oclientinfo, sInsert)
            ' The row is inserted with the name and Binary=-1 first, and the content is then
            ' written separately into the FileContent memo column by FileID.
            DataMethods2.gbUpdateMemo(oclientinfo, "tdTransferAccountingFiles", "FileContent", sContent, "FileID=" & lFileID)
        Next

        ' Deleting the folder removes the files that are now held in the database.
        oFolder.Delete()

        Return True

    End Function

    ''' <summary>
    ''' Finishes a run: writes the Datev-Mandantenende record, closes the writer and stores the
    ''' folder's files through mbStoreFiles. Nothing happens without a transfer object or writer.
    ''' The first failing step adds its error and stops the rest, so a failed close leaves the files
    ''' on disk and creates no file group.
    ''' </summary>
    Private Sub gCloseTransfer(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal oTransfer As Object) Implements TransferAccounting.AccInterface.gCloseTransfer

        Dim lResult As Integer
        Dim oTransfer1 As clsTransfer

        ' A missing transfer object ends the call without any message.
        If oTransfer Is Nothing Then Exit Sub

        oTransfer1 = oTransfer

        ' A writer is set by goInitTransfer, so this check only skips objects that never got one.
        If Not oTransfer1.oWrite Is Nothing Then

            ' The end record is written even when no item was transferred in between.
            lResult = oTransfer1.oWrite.CreateTempSet("Datev-Mandantenende")
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Sub

            lResult = oTransfer1.oWrite.WriteTempSet(oTransfer1.lErrCount)
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Sub

            ' Closing comes before storing, so mbStoreFiles reads the completed files.
            lResult = oTransfer1.oWrite.Close()
            If Not lResult = 0 Then mErrorText(oclientinfo, lResult) : Exit Sub

            ' mbStoreFiles always returns True, so this message depends on that method's result
            ' only.
            If Not mbStoreFiles(oclientinfo, oTransfer1) Then oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler beim Sichern der Ausgabedateien."), "", 1, 0) : Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Builds the clsTransfer state for one division: a new SELF writer, the fixed application type
    ''' 5 passed to the tax code lookups, and all options read from tdTransferAccountingSettings for
    ''' that division. Boolean options fall back to False when their setting is missing.
    ''' </summary>
    Private Function goInitTransfer(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lDivisionNr As Integer) As Object Implements TransferAccounting.AccInterface.goInitTransfer

        Dim oTransfer As New clsTransfer

        ' The writer is created here but opened only in gbStartTransfer.
        oTransfer.oWrite = New SELF32Lib.SELFWriteClass
        oTransfer.lAppType = 5
        oTransfer.lDivisionNr = lDivisionNr

        ' KNE is chosen only when FormatType equals 1; any other or missing value selects the OBE
        ' variants.
        oTransfer.bKNE = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='FormatType' AND DivisionNr=" & lDivisionNr) = 1

        ' With CostObjectives off, the grouping leaves every cost objective empty, so Kost2 is
        ' never written.
        oTransfer.bCostObjectives = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='CostObjectives' AND DivisionNr=" & lDivisionNr, False)

        ' Settings

        oTransfer.bUseOrderDate = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='UseOrderDate' AND DivisionNr=" & lDivisionNr, False)

        ' BookingModeNoClearing forces the direct one-row-per-group mode even for several groups.
        oTransfer.bNoClearing = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingModeNoClearing' AND DivisionNr=" & lDivisionNr, False)

        oTransfer.bNegativeReverseTag = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='NegativeReverseTag' AND DivisionNr=" & lDivisionNr, False)

        oTransfer.bPurchaseFixOrderNumber = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='PurchaseFixOrderNumber' AND DivisionNr=" & lDivisionNr, False)

        oTransfer.bPurchaseNoDueDate = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='PurchaseNoDueDate' AND DivisionNr=" & lDivisionNr, False)

        ' AccountNumberLength drives the account padding (length minus one) and the version
        ' record. AccountNumberTransform is passed to gsTransformAccountNumber.
        oTransfer.lTransformLength = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AccountNumberLength' AND DivisionNr=" & lDivisionNr)
        oTransfer.lTransformMethod = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AccountNumberTransform' AND DivisionNr=" & lDivisionNr)

        Return oTransfer

    End Function

#End Region

#Region " Read more (Zahlungseingänge/ausgänge)"

    ''' <summary>
    ''' Writes one booking record for a received payment (bReceived True) or an outgoing one, built
    ''' by moGetPaymentBookingPos, with the cash discount in Skonto. The external ID stays empty
    ''' when the row cannot be built or the record type cannot be created.
    ''' </summary>
    Private Function mbTransferPayment(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal bReceived As Boolean, ByVal oTransfer As clsTransfer, _
        ByVal lPaymentID As Integer, ByRef sExternalID As String) As Boolean

        Dim lResult As Integer
        Dim oBookingPos As BookingPos

        ' Cleared before any work so early exits hand back an empty ID.
        sExternalID = ""
        oBookingPos = moGetPaymentBookingPos(oclientinfo, bReceived, oTransfer, lPaymentID)

        If oBookingPos Is Nothing Then
            Exit Function
        End If

        ' Payments use the same booking record types as orders.
        If oTransfer.bKNE Then
            lResult = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz-KNE")
        Else
            lResult = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz")
        End If

        If Not lResult = 0 Then
            mErrorText(oclientinfo, lResult)
            Exit Function
        End If

        ' Clears any values left from a previous order row before the payment fields are set.
        oTransfer.oWrite.ResetTempSet()

        oTransfer.oWrite.SetField("Konto", oBookingPos.sAccount, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Gegenkonto", oBookingPos.sAccount2, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("BU-Schluessel", oBookingPos.sTaxKey, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Umsatz", oBookingPos.sTurnover, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Belegfeld1", oBookingPos.sOrderNumber, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Datum", oBookingPos.sDate, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Text", oBookingPos.sText, oTransfer.lErrCount)
        ' Only payments fill Skonto; order rows never set it.
        oTransfer.oWrite.SetField("Skonto", oBookingPos.sCashDiscount, oTransfer.lErrCount)
        oTransfer.oWrite.SetField("Waehrungskennung", oBookingPos.sCurrUnit, oTransfer.lErrCount)

        lResult = oTransfer.oWrite.WriteTempSet(oTransfer.lErrCount)

        ' Same DTNR: plus disk number form as the order transfers.
        sExternalID = "DTNR:" & oTransfer.lDiskNumber
        mbTransferPayment = True
    End Function

    ''' <summary>
    ''' Builds the single booking row of a payment from an open-item sub entry joined with its main
    ''' entry, using debtor tables for received payments and creditor tables for outgoing ones.
    ''' Konto is the own payment account and Gegenkonto the customer or supplier account with tax
    ''' code. An unknown OpenItemSubID returns Nothing without an error; the other failures add one.
    ''' </summary>
    Private Function moGetPaymentBookingPos(ByVal oclientinfo As Sys.Data.ClientInfo, _
        ByVal bReceived As Boolean, ByVal oTransfer As clsTransfer, _
        ByVal lPaymentID As Integer) As BookingPos

        Dim lTaxCode, lBookingPeriod, lAccountID As Integer
        Dim dtCreationDate, dtBookingDate As Date
        Dim rsMain, rsSub As Sys.Data.Recordset
        Dim oBookingPos As BookingPos
        Dim sText, sTable, sTemp As String
        Dim cAmount As Decimal

        moGetPaymentBookingPos = Nothing

        If bReceived Then
            sTable = "tdOpenItemsDebtSub s INNER JOIN tdOpenItemsDebtMain m ON s.OpenItemID=m.OpenItemID"
        Else
            sTable = "tdOpenItemsCredSub s INNER JOIN tdOpenItemsCredMain m ON s.OpenItemID=m.OpenItemID"
        End If

        ' lPaymentID is the OpenItemSubID of the payment line; the join supplies the header fields
        ' such as CustomerID or SupplierID.
        rsMain = DataMethods.grsGetDBRecordset(oclientinfo, "*", sTable, "OpenItemSubID=" & lPaymentID)

        If rsMain.EOF Then
            Exit Function
        End If

        ' The period of the document date selects the internal currency below. The same date is
        ' used for the conversion and the tax code lookup.
        lBookingPeriod = Sys.Main.Period.glDate2Period(oclientinfo, rsMain.Fields("DocumentDate").dtValue)
        dtCreationDate = rsMain.Fields("DocumentDate").dtValue
        oBookingPos = New BookingPos

        ' The open-item number is cut to its last 12 or 6 characters, as order numbers are.
        sText = rsMain.Fields("OpenItemNr").sValue

        If oTransfer.bKNE Then
            oBookingPos.sOrderNumber = StringFunctions.Right(sText, 12)
        Else
            oBookingPos.sOrderNumber = StringFunctions.Right(sText, 6)
        End If

        dtBookingDate = rsMain.Fields("DocumentDate").dtValue
        ' Day and month as four digits, from the document date.
        oBookingPos.sDate = StringFunctions.Format(CDec(DataTypeFunctions.Day(dtBookingDate)), "00") & StringFunctions.Format(CDec(DataTypeFunctions.Month(dtBookingDate)), "00")

        ' Kunden- bzw. Lieferantennummer
        If bReceived Then
            sText = DataMethods.gsGetDBValue(oclientinfo, "CustomerNumber", "tdCustomers", "CustomerID=" & rsMain.Fields("CustomerID").lValue)
        Else
            sText = DataMethods.gsGetDBValue(oclientinfo, "SupplierNumber", "tdSuppliers", "SupplierID=" & rsMain.Fields("SupplierID").lValue)
        End If
        ' bReceived also serves as the customer flag of the transformation, so received payments
        ' use customer accounts and outgoing ones supplier accounts.
        sTemp = Tools.gsTransformAccountNumber(oclientinfo, sText, oTransfer.lTransformLength, oTransfer.lTransformMethod, bReceived)

        If sTemp = "" Then
            ' Fehlerbehandlung
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", sText), "", 1, 0)
            Exit Function
        End If

        If bReceived Then
            ' Received payments use the sales-side tax code lookup and outgoing ones the
            ' purchase-side lookup, matching the order rows.
            lTaxCode = Sys.Main.Tax.glGetTaxKeyTaxCode(oclientinfo, oTransfer.lAppType, rsMain.Fields("TaxKey").lValue, rsMain.Fields("DocumentDate").dtValue)
        Else
            lTaxCode = Sys.Main.Tax.glGetTaxKeyTaxCode2(oclientinfo, oTransfer.lAppType, rsMain.Fields("TaxKey").lValue, rsMain.Fields("DocumentDate").dtValue)
        End If

        ' -1 means no tax code mapping exists for the open item's tax key on its document date.
        If lTaxCode = -1 Then
            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", rsMain.Fields("TaxKey").lValue), "", 1, 0)
            Exit Function
        End If

        ' Accountzuordnung aufbereiten
        If oTransfer.bKNE Then
            ' Same account and tax code layout as the order rows, applied here to the customer or
            ' supplier account.
            oBookingPos.sAccount2 = sTemp
            oBookingPos.sTaxKey = CStr(lTaxCode)
        Else
            sTemp = lTaxCode & StringFunctions.Format(CDec(StringFunctions.Right(sTemp, 5)), "00000")
            oBookingPos.sAccount2 = sTemp
        End If

        ' Buchungswährung
        sTemp = Currencies.gsCurrUnitInternal(oclientinfo, lBookingPeriod)

        If oTransfer.bKNE Then
            oBookingPos.sCurrUnit = sTemp
        Else
            oBookingPos.sCurrUnit = BasicFunctions.IIf(sTemp = "EUR", "1", "2")
        End If

        ' Eigenes Konto
        lAccountID = 0
        ' A null or zero AccountID on the open item falls back to the AccountReceivedPayments or
        ' AccountPayments setting of the client's current division.
        If Not DataTypeFunctions.IsDBNull(rsMain.Fields("AccountID").Value) Then
            lAccountID = rsMain.Fields("AccountID").lValue
        End If

        If lAccountID = 0 Then
            ' IIf picks the setting name by direction; the value read is an account ID, resolved
            ' below.
            lAccountID = DataMethods.glGetDBValue(oclientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='" & BasicFunctions.IIf(bReceived, "AccountReceivedPayments", "AccountPayments") & "' AND DivisionNr=" & oclientinfo.oClientProperties.lDivisionNr)
        Else
            lAccountID = rsMain.Fields("AccountID").lValue
        End If

        rsSub = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImpersonalAccounts", "AccountID=" & lAccountID)

        ' An account ID without a matching tdImpersonalAccounts row stops with the
        ' missing-standard-account error.
        If rsSub.EOF Then
            oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Kein Standardkonto für die Verbuchung der Zahlung angegeben."), "", 1, 0)
            Exit Function
        Else
            ' DatevAccount is used when it is not null, otherwise AccountNumber.
            If DataTypeFunctions.IsDBNull(rsSub.Fields("DatevAccount").Value) Then
                sText = rsSub.Fields("AccountNumber").sValue
            Else
                sText = rsSub.Fields("DatevAccount").sValue
            End If
        End If

        ' The own account is padded or cut to the account length minus one, as on the order rows.
        oBookingPos.sAccount = StringFunctions.Left(sText & "000000000", oTransfer.lTransformLength - 1)

        ' Zahlwert berechnen und setzen
        cAmount = rsMain.Fields("Payed").cValue
        ' Converted at the document date from the open item's external currency. It passes 0 for
        ' the rate, where the order rows pass their stored CurrRate.
        cAmount = Currencies.gcCurrConvert(oclientinfo, cAmount, dtCreationDate, rsMain.Fields("CurrUnitExternal").sValue, 0, "", 0, True)
        ' Outgoing payments are negated, so 250.00 paid becomes -25000. The cash discount below
        ' keeps its sign in both directions.
        If Not bReceived Then
            cAmount = cAmount * -1 ' Bei Zahlungsausgängen umdrehen
        End If

        ' Cents string without a separator.
        sText = StringFunctions.Format(cAmount * 100, "0")
        oBookingPos.sTurnover = sText

        ' Skontowert berechnen und setzen
        cAmount = rsMain.Fields("CashDiscount").cValue
        ' The cash discount is converted the same way and written in cents, without negation.
        cAmount = Currencies.gcCurrConvert(oclientinfo, cAmount, dtCreationDate, rsMain.Fields("CurrUnitExternal").sValue, 0, "", 0, True)
        sText = StringFunctions.Format(cAmount * 100, "0")
        oBookingPos.sCashDiscount = sText

        ' Buchungstext
        oBookingPos.sText = BasicFunctions.IIf(bReceived, "Zahlungseingang", "Zahlungsausgang")

        ' Returned only after every field has been resolved.
        moGetPaymentBookingPos = oBookingPos
    End Function

#End Region

#Region " Hilfsfunktionen"

    ''' <summary>
    ''' Collects the positions of one tax key into GroupedPos entries, one per combination of
    ''' account, cost center and cost objective, summing net turnover and per-position tax. The sums
    ''' are then matched to the tax entry: differences in tax and in net go to the group with the
    ''' largest tax sum, and groups at zero in both sums are removed. Returns Nothing when the tax
    ''' key has no account assignment or a template gives an empty string.
    ''' </summary>
    Private Function mcolGetGroupedSalesOrderPos(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oSalesOrder As BusinessTasks.Sales.Orders.SalesOrder, ByVal oSalesTax As BusinessTasks.Sales.Orders.SalesOrderTax, ByVal bCostObjective As Boolean) As Sys.Tools.Collection

        Dim lTaxKey, lCount, lAccount, lPosType As Integer
        Dim cDeviation, cTemp, cTaxValue As Decimal
        Dim bAddNew As Boolean
        Dim colGroupedPos, colNewGroupedPos As Sys.Tools.Collection
        Dim oGroupedPos, oNextGroupedPos As GroupedPos
        Dim oSalesOrderPos As BusinessTasks.Sales.Orders.SalesOrderPos

        Dim sAccountNumber, sCurrCostCenter, sCostCenter, sCurrCostObjective, sCostObjective As String

        Dim cTaxSum, cNetSum As Decimal
        Dim sPosFilter, sPosAccountFilter As String

        colGroupedPos = Nothing
        oGroupedPos = Nothing
        oNextGroupedPos = Nothing
        sCostObjective = ""
        sCurrCostObjective = ""
        colNewGroupedPos = Nothing

        ' alle Positionen mit dem angegebenen Steuerschlüssel auswählen

        lTaxKey = oSalesTax.lTaxKey
        ' The order's cost center and cost objective are the defaults for positions without their
        ' own. Without bCostObjective the objective stays empty for every group.
        sCostCenter = DataMethods.gsGetDBValue(oclientinfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" & oSalesOrder.oMember.lProp("CostCenter"))
        If bCostObjective Then
            sCostObjective = DataMethods.gsGetDBValue(oclientinfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" & oSalesOrder.oMember.lProp("CostObjective"))
        End If
        ' Optional account template of the tax key; msFillRevenueTemplate fills its placeholders
        ' from the revenue codes.
        sPosFilter = DataMethods.gsGetDBValue(oclientinfo, "AccountTemplate", "tdTaxAccounts", "SalesTax=-1 AND TaxKey=" & lTaxKey)

        ' Erlöskonto des Steuerschlüssels
        lAccount = DataMethods.glGetDBValue(oclientinfo, "ImpersonalAccount", "tdTaxAccounts", "SalesTax=-1 AND TaxKey=" & lTaxKey)

        ' A tax key without a revenue account stops the grouping, even when every position has its
        ' own SalesAccountID.
        If lAccount = 0 Then

            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Kontenzuordnung für Steuerschlüssel $1 fehlt"), "$1", lTaxKey), "", 1, 0)
            Exit Function
        Else
            ' The account number of the tax key's revenue account is used for positions without
            ' their own account or a template.
            sPosAccountFilter = DataMethods.gsGetDBValue(oclientinfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" & lAccount)
        End If

        ' Alle Positionen durchlaufen
        colGroupedPos = New Sys.Tools.Collection

        For Each oSalesOrderPos In oSalesOrder.Positions
            lPosType = oSalesOrderPos.oMember.lProp("PosType")

            ' Only positions of PosType 1 or 2 with exactly this tax key are grouped; the other
            ' tax entries pick up their own positions.
            If (lPosType = 1 Or lPosType = 2) And lTaxKey = oSalesOrderPos.oMember.lProp("TaxKey") Then

                ' A position cost center of 0 takes the order default.
                If oSalesOrderPos.oMember.lProp("CostCenter") = 0 Then
                    sCurrCostCenter = sCostCenter
                Else
                    sCurrCostCenter = DataMethods.gsGetDBValue(oclientinfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" & oSalesOrderPos.oMember.lProp("CostCenter"))
                End If

                ' With bCostObjective off, sCurrCostObjective keeps its empty start value for all
                ' positions.
                If bCostObjective Then
                    If oSalesOrderPos.oMember.lProp("CostObjective") = 0 Then
                        sCurrCostObjective = sCostObjective
                    Else
                        sCurrCostObjective = DataMethods.gsGetDBValue(oclientinfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" & oSalesOrderPos.oMember.lProp("CostObjective"))
                    End If
                End If

                ' Kontierungsfilter einbauen
                If Not oSalesOrderPos.oMember.lProp("SalesAccountID") = 0 Then

                    ' Spezialangabe erhalten
                    sAccountNumber = DataMethods.gsGetDBValue(oclientinfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" & oSalesOrderPos.oMember.lProp("SalesAccountID"))

                Else
                    ' Accounts are chosen in this order: the position's SalesAccountID, then the
                    ' template filled with the order and position revenue codes, then the tax
                    ' key's revenue account.
                    If Not sPosFilter = "" Then
                        ' Kontierungsfilter auflösen und weiter verarbeiten
                        sAccountNumber = msFillRevenueTemplate(oclientinfo, sPosFilter, oSalesOrder.oMember.sProp("RevenueCode"), oSalesOrderPos.oMember.sProp("RevenueCode"))

                        ' GoTo skips the reconciliation and returns colNewGroupedPos, which is
                        ' still Nothing at this point.
                        If sAccountNumber = "" Then GoTo ErrorEnd

                    Else
                        ' Erlöskonto des Steuerschlüssels verwenden
                        sAccountNumber = sPosAccountFilter
                    End If
                End If

                ' Abgleich, ob ein Element in der Liste der gruppierten Posten
                ' vorhanden ist

                ' Wenn ja, fügen wir nur deren Daten an
                bAddNew = False

                ' bAddNew becomes True on a match, meaning an existing group is reused.
                ' oGroupedPos then stays on that group for the sums below.
                For Each oGroupedPos In colGroupedPos
                    If oGroupedPos.sAccount = sAccountNumber And _
                        oGroupedPos.sCostCenter = sCurrCostCenter And _
                        oGroupedPos.sCostObjective = sCurrCostObjective Then

                        ' Treffer
                        bAddNew = True
                        Exit For
                    End If
                Next

                ' No match: a new group with the position's account and cost assignment is
                ' appended and receives the sums below.
                If Not bAddNew Then
                    ' Element hinzufügen
                    oGroupedPos = New GroupedPos
                    oGroupedPos.sAccount = sAccountNumber
                    oGroupedPos.sCostCenter = sCurrCostCenter
                    oGroupedPos.sCostObjective = sCurrCostObjective
                    colGroupedPos.Add(oGroupedPos)
                End If

                ' Hier trauen wir uns ohne Skonto- bzw. Rabattbetrachtung
                cTemp = oSalesOrderPos.oMember.cProp("Turnover", 0)

                ' Steuer ermitteln
                cTaxValue = Math.Round(Sys.Main.Tax.gcGetTaxValue2(oclientinfo, lTaxKey, cTemp, True), 2)

                ' Turnover is taken without discount handling. Tax is rounded to two decimals per
                ' position before summing, so the total can differ from the order's tax by a few
                ' cents, which the reconciliation corrects. Totals for all groups and for each
                ' group are kept side by side.
                cNetSum = cNetSum + cTemp
                cTaxSum = cTaxSum + cTaxValue

                ' Group sums feed the booking rows; the overall sums only feed the reconciliation.
                oGroupedPos.cNetSum = oGroupedPos.cNetSum + cTemp
                oGroupedPos.cTaxSum = oGroupedPos.cTaxSum + cTaxValue

                ' oNextGroupedPos tracks the group with the largest tax sum so far; with the
                ' strict > the earlier group wins ties. It receives every rounding correction.
                If oNextGroupedPos Is Nothing Then
                    oNextGroupedPos = oGroupedPos
                Else
                    If oGroupedPos.cTaxSum > oNextGroupedPos.cTaxSum Then
                        oNextGroupedPos = oGroupedPos
                    End If
                End If
            End If
        Next

        ' No qualifying positions gives an empty collection, which adds no rows.
        If colGroupedPos.Count() = 0 Then
            ' Keine Erlöspositionen des Steuersatzes
            colNewGroupedPos = colGroupedPos
        Else
            ' Abstimmen der Beträge auf die Netto/Steuersummen des OrderTax
            If Not cTaxSum = oSalesTax.cTaxValue Then

                ' Two positions of 10.00 at 19 percent give 1.90 tax each, 3.80 in total. If the
                ' tax entry says 3.81, the deviation is -0.01 and the largest group's tax rises by
                ' 0.01.
                cDeviation = cTaxSum - oSalesTax.cTaxValue
                ' Only one group is corrected, so its tax can differ from what its own net would
                ' give.
                oNextGroupedPos.cTaxSum = oNextGroupedPos.cTaxSum - cDeviation

            End If

            ' Bei Bruttoverbuchung muss der Misch-Auftakrabatt rausgerechnet werden,
            ' damit die Steuerverbuchung mathematisch aufgeht.
            If Not oSalesOrder.oMember.lProp("PriceType") = 0 Then

                ' With a nonzero PriceType the expected net is cTaxBase minus cTaxValue, otherwise
                ' cTaxBase itself. The difference again goes to the largest-tax group, so a net
                ' sum of 100.00 against an expected 98.50 lowers that group's net by 1.50.
                If Not (cNetSum = (oSalesTax.cTaxBase - oSalesTax.cTaxValue)) Then

                    cDeviation = cNetSum - (oSalesTax.cTaxBase - oSalesTax.cTaxValue)

                    ' The net correction goes to the same group that took the tax correction.
                    oNextGroupedPos.cNetSum = oNextGroupedPos.cNetSum - cDeviation
                End If
            Else

                If Not (cNetSum = oSalesTax.cTaxBase) Then

                    cDeviation = cNetSum - (oSalesTax.cTaxBase)

                    oNextGroupedPos.cNetSum = oNextGroupedPos.cNetSum - cDeviation
                End If
            End If

            ' Nullzeilen löschen

            lCount = colGroupedPos.Count()

            ' The loop runs backwards so removing an entry does not shift entries not yet visited.
            For lCount = lCount - 1 To 0 Step -1
                oGroupedPos = colGroupedPos(lCount)

                ' A group is dropped only when both sums are exactly zero; a group with only tax
                ' left stays.
                If oGroupedPos.cNetSum = 0 And _
                        oGroupedPos.cTaxSum = 0 Then

                    ' Löschen
                    colGroupedPos.Remove(lCount)
                End If
            Next

            ' Only this path sets the return value to a collection.
            colNewGroupedPos = colGroupedPos

        End If
' ErrorEnd is reached both normally and by the GoTo above; only the normal path has set
' colNewGroupedPos.
ErrorEnd:
        Return colNewGroupedPos

    End Function

    ''' <summary>
    ''' Purchase counterpart of mcolGetGroupedSalesOrderPos, using PurchaseAccountID, ExpenseCode
    ''' and the purchase tax accounts (SalesTax=0). Grouping, reconciliation and removal of zero
    ''' groups follow the same rules.
    ''' </summary>
    Private Function mcolGetGroupedPurchaseOrderPos(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal oPurchaseOrder As BusinessTasks.Purchase.Orders.PurchaseOrder, ByVal oPurchaseTax As BusinessTasks.Purchase.Orders.PurchaseOrderTax, ByVal bCostObjective As Boolean) As Sys.Tools.Collection

        Dim lTaxKey, lCount, lAccount, lPosType As Integer
        Dim cDeviation, cTemp, cTaxValue As Decimal
        Dim bAddNew As Boolean
        Dim colGroupedPos, colNewGroupedPos As Sys.Tools.Collection
        Dim oGroupedPos, oNextGroupedPos As GroupedPos
        Dim oPurchaseOrderPos As BusinessTasks.Purchase.Orders.PurchaseOrderPos

        Dim sAccountNumber, sCurrCostCenter, sCostCenter, sCurrCostObjective, sCostObjective As String

        Dim cTaxSum, cNetSum As Decimal

        Dim sPosFilter, sPosAccountFilter As String

        colGroupedPos = Nothing
        oGroupedPos = Nothing
        oNextGroupedPos = Nothing
        sCostObjective = ""
        sCurrCostObjective = ""
        colNewGroupedPos = Nothing

        ' alle Positionen mit dem angegebenen Steuerschlüssel auswählen

        lTaxKey = oPurchaseTax.lTaxKey
        sCostCenter = DataMethods.gsGetDBValue(oclientinfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" & oPurchaseOrder.oMember.lProp("CostCenter"))
        If bCostObjective Then
            sCostObjective = DataMethods.gsGetDBValue(oclientinfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" & oPurchaseOrder.oMember.lProp("CostObjective"))
        End If
        ' The account template and expense account of the tax key come from the SalesTax=0 rows.
        sPosFilter = DataMethods.gsGetDBValue(oclientinfo, "AccountTemplate", "tdTaxAccounts", "SalesTax=0 AND TaxKey=" & lTaxKey)

        lAccount = DataMethods.glGetDBValue(oclientinfo, "ImpersonalAccount", "tdTaxAccounts", "SalesTax=0 AND TaxKey=" & lTaxKey)

        ' A tax key without an expense account stops the grouping with the same message as on the
        ' sales side.
        If lAccount = 0 Then

            oclientinfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oclientinfo, "Kontenzuordnung für Steuerschlüssel $1 fehlt"), "$1", lTaxKey), "", 1, 0)
            Exit Function
        Else
            sPosAccountFilter = DataMethods.gsGetDBValue(oclientinfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" & lAccount)
        End If


        ' Alle Positionen durchlaufen
        colGroupedPos = New Sys.Tools.Collection

        For Each oPurchaseOrderPos In oPurchaseOrder.Positions
            lPosType = oPurchaseOrderPos.oMember.lProp("PosType")

            ' The same PosType 1 or 2 and exact tax key filter as on the sales side.
            If (lPosType = 1 Or lPosType = 2) And lTaxKey = oPurchaseOrderPos.oMember.lProp("TaxKey") Then

                If oPurchaseOrderPos.oMember.lProp("CostCenter") = 0 Then
                    sCurrCostCenter = sCostCenter
                Else
                    sCurrCostCenter = DataMethods.gsGetDBValue(oclientinfo, "CostCenterNumber", "tdCostCenter", "CostCenterID=" & oPurchaseOrderPos.oMember.lProp("CostCenter"))
                End If

                If bCostObjective Then
                    If oPurchaseOrderPos.oMember.lProp("CostObjective") = 0 Then
                        sCurrCostObjective = sCostObjective
                    Else
                        sCurrCostObjective = DataMethods.gsGetDBValue(oclientinfo, "CostObjectiveNumber", "tdCostObjectives", "CostObjectiveID=" & oPurchaseOrderPos.oMember.lProp("CostObjective"))
                    End If
                End If

                ' Kontierungsfilter einbauen
                If Not oPurchaseOrderPos.oMember.lProp("PurchaseAccountID") = 0 Then
                    ' Spezialangabe erhalten
                    sAccountNumber = DataMethods.gsGetDBValue(oclientinfo, "AccountNumber", "tdImpersonalAccounts", "AccountID=" & oPurchaseOrderPos.oMember.lProp("PurchaseAccountID"))
                Else
                    ' Accounts are chosen in this order: PurchaseAccountID, then the template
                    ' filled with the order and position expense codes, then the tax key's expense
                    ' account.
                    If Not sPosFilter = "" Then
                        ' Kontierungsfilter auflösen und weiter verarbeiten
                        sAccountNumber = msFillRevenueTemplate(oclientinfo, sPosFilter, oPurchaseOrder.oMember.sProp("ExpenseCode"), oPurchaseOrderPos.oMember.sProp("ExpenseCode"))

                        If sAccountNumber = "" Then GoTo ErrorEnd
                    Else
                        ' Aufwandskonto des Steuerschlüssels verwenden
                        sAccountNumber = sPosAccountFilter
                    End If
                End If


                ' Abgleich, ob ein Element in der Liste der gruppierten Posten
                ' vorhanden ist
                ' Wenn ja, fügen wir nur deren Daten an
                bAddNew = False
                For Each oGroupedPos In colGroupedPos
                    If oGroupedPos.sAccount = sAccountNumber And _
                        oGroupedPos.sCostCenter = sCurrCostCenter And _
                        oGroupedPos.sCostObjective = sCurrCostObjective Then

                        ' Treffer
                        bAddNew = True
                        Exit For
                    End If
                Next

                If Not bAddNew Then
                    ' Element hinzufügen
                    oGroupedPos = New GroupedPos
                    oGroupedPos.sAccount = sAccountNumber
                    oGroupedPos.sCostCenter = sCurrCostCenter
                    oGroupedPos.sCostObjective = sCurrCostObjective
                    colGroupedPos.Add(oGroupedPos)
                End If

                ' Hier trauen wir uns ohne Skonto- bzw. Rabattbetrachtung
                cTemp = oPurchaseOrderPos.oMember.cProp("Turnover", 0)

                ' Steuer ermitteln
                cTaxValue = Math.Round(Sys.Main.Tax.gcGetTaxValue2(oclientinfo, lTaxKey, cTemp, True), 2)

                cNetSum = cNetSum + cTemp
                cTaxSum = cTaxSum + cTaxValue

                oGroupedPos.cNetSum = oGroupedPos.cNetSum + cTemp
                oGroupedPos.cTaxSum = oGroupedPos.cTaxSum + cTaxValue

                ' Tracks the largest-tax group, which receives the rounding corrections below.
                If oNextGroupedPos Is Nothing Then
                    oNextGroupedPos = oGroupedPos
                Else
                    If oGroupedPos.cTaxSum > oNextGroupedPos.cTaxSum Then
                        oNextGroupedPos = oGroupedPos
                    End If
                End If
            End If
        Next

        ' An empty group collection is returned as it is, with no rows.
        If colGroupedPos.Count() = 0 Then
            ' Keine Positionen des Steuersatzes
            colNewGroupedPos = colGroupedPos
        Else
            ' Abstimmen der Beträge auf die Netto/Steuersummen des OrderTax
            If Not cTaxSum = oPurchaseTax.cTaxValue Then

                cDeviation = cTaxSum - oPurchaseTax.cTaxValue
                oNextGroupedPos.cTaxSum = oNextGroupedPos.cTaxSum - cDeviation
            End If

            If Not oPurchaseOrder.oMember.lProp("PriceType") = 0 Then

                ' Bei Bruttoverbuchung muss der Misch-Auftakrabatt rausgerechnet werden,
                ' damit die Steuerverbuchung mathematisch aufgeht.
                If Not (cNetSum = (oPurchaseTax.cTaxBase - oPurchaseTax.cTaxValue)) Then

                    cDeviation = cNetSum - (oPurchaseTax.cTaxBase - oPurchaseTax.cTaxValue)

                    oNextGroupedPos.cNetSum = oNextGroupedPos.cNetSum - cDeviation
                End If
            Else

                If Not (cNetSum = oPurchaseTax.cTaxBase) Then

                    cDeviation = cNetSum - (oPurchaseTax.cTaxBase)

                    oNextGroupedPos.cNetSum = oNextGroupedPos.cNetSum - cDeviation
                End If
            End If

            ' Nullzeilen löschen

            lCount = colGroupedPos.Count()

            For lCount = lCount - 1 To 0 Step -1
                oGroupedPos = colGroupedPos(lCount)

                If oGroupedPos.cNetSum = 0 And _
                        oGroupedPos.cTaxSum = 0 Then

                    ' Löschen
                    colGroupedPos.Remove(lCount)
                End If
            Next

            ' Set only on the normal path; the GoTo path returns Nothing.
            colNewGroupedPos = colGroupedPos

        End If
ErrorEnd:
        ' Callers read Nothing as failure and an empty collection as nothing to book.
        Return colNewGroupedPos

    End Function

    ' Erlöscodetransformation: Platzhalter x, y, z der Kontovorlage durch Erlöscodes ersetzen
    Private Function msFillRevenueTemplate(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal sRevenueTemplate As String, ByVal sRevenueCodeOrder As String, ByVal sRevenueCodePos As String) As String

        ' Fills placeholder runs in an account template. x takes the position code, y the order
        ' code, and z the position code or, when that is empty, the order code. For each letter
        ' the longest run of up to five is found, and every occurrence of exactly that run is
        ' replaced by the code padded with zeros to the run's width, so template 84xx0 with
        ' position code 7 gives 84070.
        Dim lCount, lMaxPos, lPos As Integer
        Dim sRevenueCode As Char
        Dim sCode, sTemplate As String

        sCode = ""
        sTemplate = sRevenueTemplate

        ' Each letter is handled once; a letter with no run in the template leaves it unchanged.
        For lCount = 1 To 3 ' Positions-, Auftrags-, Positions- oder Auftragserlöscode
            If lCount = 1 Then
                sRevenueCode = "x"c
                sCode = sRevenueCodePos
            ElseIf lCount = 2 Then
                sRevenueCode = "y"c
                sCode = sRevenueCodeOrder
            ElseIf lCount = 3 Then
                sRevenueCode = "z"c
                ' z falls back to the order code only when the position code is empty.
                sCode = BasicFunctions.IIf(Not sRevenueCodePos = "", sRevenueCodePos, sRevenueCodeOrder)
            End If

            ' Erlöscodestelle prüfen

            lMaxPos = 0
            ' Searches from five down to one so the longest run wins; a template with xxx finds
            ' width 3 before 2 and 1.
            For lPos = 5 To 1 Step -1
                If Not StringFunctions.InStr(1, sTemplate, New String(sRevenueCode, lPos)) = 0 Then
                    lMaxPos = lPos
                    Exit For
                End If
            Next

            ' lMaxPos stays 0 when the letter does not occur, and the replacement is then skipped.
            If lMaxPos > 0 Then ' Zulässige Vorlage, sonst bleibt der String unverändert

                ' Passt der Erlöscode in die Stellenzahl?
                If StringFunctions.Len(sCode) > lMaxPos Then
                    ' A code longer than the run adds an error, but processing continues and the
                    ' code is cut to its last digits, so 123 in a two-character run gives 23.
                    oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler bei Konten-Erlöscode-Ermittlung") & " " & sRevenueTemplate & " " & sCode, "", 1, 0)
                End If

                ' Replace auf String anwenden
                sTemplate = StringFunctions.Replace(sTemplate, New String(sRevenueCode, lMaxPos), StringFunctions.Right("00000" & sCode, lMaxPos))
            End If
        Next

        ' Returns the template with all runs it could find filled; a template without x, y or z
        ' comes back unchanged.
        Return sTemplate
    End Function

#End Region

End Class
