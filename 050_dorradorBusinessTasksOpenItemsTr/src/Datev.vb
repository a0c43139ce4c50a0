' Exports booking sessions to a Datev output file through the SELF32Lib writer. gbTransferSessions
' opens the transfer through AccInterface, adds a row to tdDatevTransferBatches and passes each
' session to mbTransferSession. That method walks the session's positions that have not been
' exported yet and calls mbTransferSessionPos for each one. mbTransferSessionPos asks
' mcolGetPositions to turn the position into one or more BookingPos records, with msAccount
' resolving each account ID to an output account string. It then writes the records and stamps the
' position with the batch ID. The shared clsTransfer object carries the writer and the format
' switches, chiefly bKNE, that every step reads, and failures are reported by adding messages to
' oClientInfo.oErrors and returning False or Nothing.
Option Strict Off
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.OpenItems.TransferAccounting
Imports dorrador.BusinessTasks.Accounting.Main

''' <summary>
''' Holds one output record as preformatted strings; mcolGetPositions fills it and
''' mbTransferSessionPos copies each field into the writer's temp set under a fixed field name.
''' </summary>
Public Class BookingPos

    Public sAccount As String
    Public sAccount2 As String
    ''' <summary>
    ''' Filled only in KNE mode, where it holds the tax code; in the other layout the code is
    ''' prefixed to sAccount2 instead. It may gain a leading 2 for negative amounts.
    ''' </summary>
    Public sTaxKey As String
    ''' <summary>
    ''' Amount in hundredths as a whole number, e.g. 12.34 becomes 1234; a negative amount keeps its
    ''' minus sign.
    ''' </summary>
    Public sTurnover As String
    Public sOrderNumber As String
    ''' <summary>
    ''' Day and month only, as DDMM.
    ''' </summary>
    Public sDate As String
    Public sText As String
    ''' <summary>
    ''' In KNE mode this is the currency unit text; otherwise it is 1 for EUR and 2 for anything
    ''' else.
    ''' </summary>
    Public sCurrUnit As String
    Public sEUID As String
    Public sCostCenter As String
    Public sCostObjective As String
    ''' <summary>
    ''' Set only for single postings with automatic open items.
    ''' </summary>
    Public sCashDiscount As String
    ''' <summary>
    ''' Due date as ddMMyy, written to Belegfeld2 only when not empty.
    ''' </summary>
    Public sDueDate As String

End Class
''' <summary>
''' Transfer settings plus the open writer, created by AccInterface.goInitTransfer and passed to
''' every method below.
''' </summary>
Public Class clsTransfer

    ''' <summary>
    ''' Writer whose temp set is created once per position, reset for each record, filled field by
    ''' field and written with WriteTempSet.
    ''' </summary>
    Public oWrite As SELF32Lib.SELFWrite
    ''' <summary>
    ''' Passed to every SetField and WriteTempSet call of the writer.
    ''' </summary>
    Public lErrCount As Integer
    ''' <summary>
    ''' Selects the KNE layout: tax code in its own field, 12-character document number, currency
    ''' unit kept as text. Otherwise the tax code is folded into the contra account, the document
    ''' number is cut to 6 characters and the currency becomes 1 or 2.
    ''' </summary>
    Public bKNE As Boolean
    ''' <summary>
    ''' Passed to the tax key lookups.
    ''' </summary>
    Public lAppType As Integer
    ''' <summary>
    ''' Target account length; impersonal accounts are padded or cut to one character less than
    ''' this.
    ''' </summary>
    Public lTransformLength As Integer
    Public lTransformMethod As Integer
    Public lDivisionNr As Integer
    Public sFilePath As String
    Public lTransferType As Integer
    Public lBatchID As Integer
    Public lDiskNumber As Integer
    Public bCostObjectives As Boolean
    ''' <summary>
    ''' When set, the record date comes from DocumentDate instead of BookingDate.
    ''' </summary>
    Public bUseOrderDate As Boolean
    Public bNoClearing As Boolean
    ''' <summary>
    ''' When set, negative amounts are marked with a leading 2 on the tax key (KNE) or on the contra
    ''' account.
    ''' </summary>
    Public bNegativeReverseTag As Boolean
    Public bPurchaseFixOrderNumber As Boolean
    Public bPurchaseNoDueDate As Boolean

End Class
Public Class FMSTransfer

    ''' <summary>
    ''' Transfers the semicolon-separated session IDs in sItems within one transfer and one new
    ''' batch. The date range given to gbStartTransfer is the booking period of the first listed
    ''' session only. A failing session does not stop the loop; the remaining sessions are still
    ''' sent, and the result is False if any session failed.
    ''' </summary>
    Public Shared Function gbTransferSessions(ByVal oClientInfo As ClientInfo, ByVal sItems As String) As Boolean

        'Funktion:
        '
        '   Übergibt die übergebenen Buchungssitzungen an die Datev-Ausgabedatei
        '
        'Übergabeparameter:
        '
        '   oClientInfo as ClientInfo
        '   sItems as String                    Buchungssitzungen
        '
        'Rückgabewerte:
        '
        '   True/False

        Dim sItemArray() As String
        Dim bErrors As Boolean
        Dim bSuccess As Boolean
        Dim lSessionIndex As Integer
        Dim lBatchID As Integer
        Dim oAccInterface As TransferAccounting.AccInterface
        Dim oTransfer As clsTransfer
        Dim oProperties As New DynamicObject
        Dim lDate As Integer
        Dim sSql As String

        gbTransferSessions = False

        bErrors = False

        ' An empty list adds an error and returns False before any transfer is started.
        sItemArray = StringFunctions.Split(sItems, ";")

        If Sys.Tools.BasicFunctions.UBound(sItemArray) < 0 Then

            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine Buchungssitzung angegeben"))
            Exit Function

        End If

        oAccInterface = New AccInterface
        oTransfer = oAccInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)

        'Buchungsperiode der ersten Sitzung
        lDate = DataMethods.glGetDBValue(oClientInfo, "BookingPeriod", "tdBookingSessions", "SessionID=" & DataTypeFunctions.glCInt(sItemArray(0)), , PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' Receivables transfer with batch 0; DateFrom and DateTo are the bounds of the first
        ' session's period, chosen by the True/False argument of gdtPeriod2Date.
        oProperties.Prop("TransferType") = PublicEnums.wfEnumTransferAccountingTransferType.wfTransferAccountingTransferTypeRec
        oProperties.Prop("BatchID") = 0
        oProperties.Prop("DateFrom") = Period.gdtPeriod2Date(oClientInfo, lDate, True)
        oProperties.Prop("DateTo") = Period.gdtPeriod2Date(oClientInfo, lDate, False)

        ' If the transfer cannot start, the function returns False and no batch row is created.
        If Not oAccInterface.gbStartTransfer(oClientInfo, oTransfer, oProperties, True) Then Exit Function

        ' The batch row is written before any position so that its ID can be stamped into every
        ' exported position; it is also stored as the client value DatevTransferBatchID.
        lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdDatevTransferBatches")

        sSql = "INSERT INTO tdDatevTransferBatches(BatchID,DivisionNr,UserName,CreationDate) " & _
            "VALUES (" & lBatchID & ", " & oClientInfo.oClientProperties.lDivisionNr & ", " & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ", " & DataTools.gsDate2Sql(Date.Today) & ")"

        DataMethods2.glDBExecute(oClientInfo, sSql)

        ClientValues.gbSetClientValue(oClientInfo, "DatevTransferBatchID", lBatchID)

        For lSessionIndex = 0 To Sys.Tools.BasicFunctions.UBound(sItemArray)

            bSuccess = mbTransferSession(oClientInfo, oTransfer, DataTypeFunctions.glCInt(sItemArray(lSessionIndex)), lBatchID)

            If Not bSuccess Then

                bErrors = True

            End If

        Next

        ' Closed after all sessions, whether or not any of them failed.
        oAccInterface.gCloseTransfer(oClientInfo, oTransfer)

        gbTransferSessions = (Not bErrors)

    End Function
    ''' <summary>
    ''' Marks the session as in progress with DatevTransferFlag 1, sends its unexported positions in
    ''' PosID order, and raises the flag to 2 only if all of them succeeded. A session left at 1 can
    ''' be sent again, and only its still unstamped positions are picked up, because successful
    ''' positions already carry the batch ID.
    ''' </summary>
    Private Shared Function mbTransferSession(ByVal oClientInfo As ClientInfo, ByVal oTransfer As clsTransfer, _
     ByVal lSessionID As Integer, ByVal lBatchID As Integer) As Boolean

        'Funktion:
        '
        '   Übergabe der Buchungspositionen der Buchungssitzung an der Datev-Ausgabedatei
        '
        'Übergabeparameter:
        '
        '   oClientInfo as ClientInfo
        '   oTransfer as clsTransfer            Übergabeobjekt
        '   lSessionID as integer               Buchungssitzung
        '   lBatchID as integer                 Übergabestapel
        '
        'Rückgabewerte:
        '
        '   True/False

        Dim rs As Recordset
        Dim bErrors As Boolean
        Dim bSuccess As Boolean

        bErrors = False

        DataMethods2.glDBUpdate(oClientInfo, "tdBookingSessions", "DatevTransferFlag=1", "SessionID=" & lSessionID)

        ' Positions with DatevBatchID 0 or NULL are the ones not yet exported.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "PosID", "tdBookingSessionPos", _
            "SessionID=" & lSessionID & " AND (DatevBatchID=0 OR DatevBatchID IS NULL)", "", "PosID", PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF

            bSuccess = mbTransferSessionPos(oClientInfo, oTransfer, rs.Item("PosID").lValue, lBatchID)

            ' A failed position is remembered, but the remaining positions are still processed.
            If Not bSuccess Then

                bErrors = True

            End If

            rs.MoveNext()

        Loop

        If Not bErrors Then

            DataMethods2.glDBUpdate(oClientInfo, "tdBookingSessions", "DatevTransferFlag=2", "SessionID=" & lSessionID)

        End If

        mbTransferSession = Not bErrors

    End Function
    ''' <summary>
    ''' Writes every record of one position, then stamps the position with the batch ID. Returns
    ''' False if the temp set cannot be created, the position cannot be built, an account is invalid
    ''' or a write fails.
    ''' </summary>
    Private Shared Function mbTransferSessionPos(ByVal oClientInfo As ClientInfo, ByVal oTransfer As clsTransfer, _
     ByVal lPosID As Integer, ByVal lBatchID As Integer) As Boolean

        'Funktion:
        '
        '   Überträgt die angegebene Buchungsposition an die Datevausgabedatei
        '
        'Übergabeparameter:
        '
        '   oClientInfo as ClientInfo
        '   oTransfer as clsTransfer            Übergabeobjekt
        '   lPosID as integer                   Buchungsposition
        '   lBatchID as integer                 Übergabestapel
        '
        'Rückgabewerte:
        '
        '   True/False

        Dim lError As Integer
        Dim oCol As dorrador.Sys.Tools.Collection
        Dim oPos As BookingPos

        ' The temp set name selects the record layout that matches bKNE.
        If oTransfer.bKNE Then

            lError = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz-KNE")

        Else

            lError = oTransfer.oWrite.CreateTempSet("Datev-FBOP-Buchungssatz")

        End If

        ' On this error path the return value stays at its default of False.
        If lError <> 0 Then

            mErrorText(oClientInfo, lError)

        Else

            oCol = mcolGetPositions(oClientInfo, oTransfer, lPosID)

            If oCol Is Nothing Then

                mbTransferSessionPos = False
                Exit Function

            End If

            For Each oPos In oCol

                ' Both accounts of every record must be numeric and non-zero. If not, the position
                ' fails before any of its records is written and stays unstamped.
                If Not DataTypeFunctions.IsNumeric(oPos.sAccount) Or Not DataTypeFunctions.IsNumeric(oPos.sAccount2) Then

                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ungültige Buchungskonten."))
                    Return False

                End If
                If CLng(oPos.sAccount) = 0 Or CLng(oPos.sAccount2) = 0 Then

                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ungültige Buchungskonten."))
                    Return False

                End If

            Next oPos

            ' Each record starts with ResetTempSet before its fields are set.
            For Each oPos In oCol

                oTransfer.oWrite.ResetTempSet()
                oTransfer.oWrite.SetField("Konto", oPos.sAccount, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Gegenkonto", oPos.sAccount2, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("BU-Schluessel", oPos.sTaxKey, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Umsatz", oPos.sTurnover, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Belegfeld1", oPos.sOrderNumber, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Datum", oPos.sDate, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Text", oPos.sText, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Skonto", oPos.sCashDiscount, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Waehrungskennung", oPos.sCurrUnit, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("EG-ID", oPos.sEUID, oTransfer.lErrCount)
                oTransfer.oWrite.SetField("Kost1", oPos.sCostCenter, oTransfer.lErrCount)

                ' Kost2 and Belegfeld2 are set only when a value exists; all other fields are set
                ' even when empty.
                If oPos.sCostObjective <> "" Then

                    oTransfer.oWrite.SetField("Kost2", oPos.sCostObjective, oTransfer.lErrCount)

                End If

                If oPos.sDueDate <> "" Then

                    oTransfer.oWrite.SetField("Belegfeld2", oPos.sDueDate, oTransfer.lErrCount)

                End If

                lError = oTransfer.oWrite.WriteTempSet(oTransfer.lErrCount)

                ' A failed write returns at once; records of this position written before it stay
                ' in the output, while the position is not stamped.
                If lError <> 0 Then

                    mErrorText(oClientInfo, lError)
                    Return False

                End If

            Next oPos

            ' Stamping happens only after every record has been written. A position whose
            ' collection is empty, because all its splits had zero turnover, is still stamped and
            ' counts as success.
            DataMethods2.glDBUpdate(oClientInfo, "tdBookingSessionPos", "DatevBatchID=" & lBatchID, "PosID=" & lPosID)

            mbTransferSessionPos = True

        End If

    End Function
    ''' <summary>
    ''' Builds the output records for one position: one per split with non-zero turnover for split
    ''' postings, otherwise exactly one. Returns Nothing when the position cannot be loaded or a tax
    ''' key has no transformation, which makes the whole position fail.
    ''' </summary>
    Private Shared Function mcolGetPositions(ByVal oClientInfo As ClientInfo, ByVal oTransfer As clsTransfer, _
     ByVal lPosID As Integer) As dorrador.Sys.Tools.Collection

        'Funktion:
        '
        '   Liefert eine Collection mit eingelesenen Buchungspositionen
        '
        'Übergabeparameter:
        '
        '   oClientInfo as ClientInfo
        '   oTransfer as clsTransfer        Übergabeobjekt
        '   lPosID as integer               Buchungsposition
        '
        'Rückgabewerte:
        '
        '   Tools.Collection

        Dim bUnknownAccount As Boolean
        Dim bUnknownAccount2 As Boolean

        Dim lTax As Integer
        Dim dTurnover As Decimal
        Dim dCashDiscount As Decimal
        Dim dtExcemption As Date
        Dim oPos As New SessionPos
        Dim colPos As New dorrador.Sys.Tools.Collection
        Dim oBookingPos As BookingPos
        Dim oSplit As SessionPosSplit
        Dim oOpenItem As SessionPosOpenItem
        Dim sEUVATNumber As String = ""
        Dim oPosMember As DynamicObject

        If Not oPos.bLoad(oClientInfo, lPosID, True) Then

            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der Buchungsposition"))
            Return Nothing

        End If

        ' For a debit split, each split account becomes Konto and the position's credit account
        ' becomes Gegenkonto; for a credit split, the position's debit account becomes Konto and
        ' each split account becomes Gegenkonto.
        If oPos.bDebitSplit Or oPos.bCreditSplit Then

            For Each oSplit In oPos.oSplits

                oBookingPos = New BookingPos

                dTurnover = 0
                oPosMember = oPos.oMember

                If oPos.bDebitSplit Then

                    ' Split accounts are always looked up as impersonal accounts (type 1), which
                    ' never return an EU ID.
                    oBookingPos.sAccount = msAccount(oClientInfo, oTransfer, oSplit.oMember.lProp("AccountID", 0), 1, bUnknownAccount, "")
                    oBookingPos.sAccount2 = msAccount(oClientInfo, oTransfer, oPosMember.lProp("CreditAccount", 0), oPosMember.lProp("CreditAccountType", 0), bUnknownAccount2, sEUVATNumber)

                    If sEUVATNumber <> "" Then

                        oBookingPos.sEUID = sEUVATNumber

                    End If

                Else

                    oBookingPos.sAccount = msAccount(oClientInfo, oTransfer, oPosMember.lProp("DebitAccount", 0), oPosMember.lProp("DebitAccountType", 0), bUnknownAccount2, sEUVATNumber)

                    If sEUVATNumber <> "" Then

                        oBookingPos.sEUID = sEUVATNumber

                    End If

                    oBookingPos.sAccount2 = msAccount(oClientInfo, oTransfer, oSplit.oMember.lProp("AccountID", 0), 1, bUnknownAccount, "")

                End If

                ' The tax code is resolved only when neither account has the DatevAutomatic flag
                ' and the split carries a tax key; otherwise no tax code is written.
                If Not bUnknownAccount And Not bUnknownAccount2 And Not oSplit.oMember.lProp("TaxKey", 0) = 0 Then
                    'ja, KORREKT !!!

                    If oPos.oMember.lProp("TaxType", 0) = PublicEnums.wfEnumTaxType.wfTaxTypeReverseCharge Then

                        ' Reverse charge postings use the second lookup; both lookups take the
                        ' booking date.
                        lTax = Tax.glGetTaxKeyTaxCode2(oClientInfo, oTransfer.lAppType, oSplit.oMember.lProp("TaxKey", 0), oPosMember.dtProp("BookingDate", Nothing))

                    Else

                        lTax = Tax.glGetTaxKeyTaxCode(oClientInfo, oTransfer.lAppType, oSplit.oMember.lProp("TaxKey", 0), oPosMember.dtProp("BookingDate", Nothing))

                    End If

                    ' A missing transformation aborts the whole position, not just this split.
                    If lTax = -1 Then

                        oClientInfo.oErrors.bAdd(0, _
                            StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", oSplit.oMember.sProp("TaxKey", ""), True), _
                            "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                        Return Nothing

                    End If

                    If oTransfer.bKNE Then

                        oBookingPos.sTaxKey = lTax

                    Else

                        ' In the non-KNE layout the tax code is prefixed to the last five digits
                        ' of the contra account, e.g. code 9 and account 1200 give 9 & 01200 =
                        ' 901200.
                        oBookingPos.sAccount2 = lTax & StringFunctions.Format(CDec(StringFunctions.Right(oBookingPos.sAccount2, 5)), "00000")

                    End If

                End If

                ' With BookingSplitNet the split's tax amount is added to its booking amount
                ' before conversion to hundredths, e.g. 12.34 plus 2.34 gives 1468.
                If oPos.oMember.bProp("BookingSplitNet", False) Then

                    dTurnover = (oSplit.oMember.cProp("BookingAmountInternal") + oSplit.oMember.cProp("TaxAmountInternal")) * 100

                Else

                    dTurnover = oSplit.oMember.cProp("BookingAmountInternal") * CDec(100)

                End If

                oBookingPos.sTurnover = StringFunctions.Format(dTurnover, "0")

                If oTransfer.bKNE Then

                    ' KNE keeps the last 12 characters of the document number; the other layout
                    ' keeps the last 6.
                    oBookingPos.sOrderNumber = StringFunctions.Right(oPosMember.sProp("DocumentNumber", ""), 12)

                Else

                    oBookingPos.sOrderNumber = StringFunctions.Right(oPosMember.sProp("DocumentNumber", ""), 6)

                End If

                dtExcemption = oPosMember.dtProp("BookingDate", Nothing)

                If oTransfer.bUseOrderDate = True Then dtExcemption = oPosMember.dtProp("DocumentDate", Nothing)

                ' Day and month only, e.g. the 5th of March gives 0503.
                oBookingPos.sDate = StringFunctions.Format(DataTypeFunctions.Day(dtExcemption), "00") & StringFunctions.Format(DataTypeFunctions.Month(dtExcemption), "00")
                oBookingPos.sText = StringFunctions.Left(oPosMember.sProp("BookingText", ""), 30)
                oBookingPos.sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oPosMember.lProp("BookingPeriod", 0))

                If Not oTransfer.bKNE Then

                    oBookingPos.sCurrUnit = Sys.Tools.BasicFunctions.IIf(oBookingPos.sCurrUnit = "EUR", "1", "2")

                End If

                ' A due date is set only for open-item postings: the first open item's ValutaDate
                ' plus PaymentTarget days, as ddMMyy. For example, a valuta on the 28th of a
                ' 31-day month plus 14 days gives day 11 of the following month.
                If oPosMember.lProp("OpenItemType", 0) = wfEnumOpenItemType.wfOpenItemTypeOpenItem Then

                    If oPos.oOpenItems.lCount > 0 Then

                        oOpenItem = oPos.oOpenItems.oItem(0)

                        dtExcemption = oOpenItem.oMember.dtProp("ValutaDate", Nothing)
                        dtExcemption = dtExcemption.AddDays(CDbl(oOpenItem.oMember.lProp("PaymentTarget")))

                        oBookingPos.sDueDate = dtExcemption.ToString("ddMMyy")

                    End If

                End If

                ' Negative amounts get a leading 2. In KNE it goes on the tax key, where an empty
                ' key becomes 0 first, so empty gives 20 and 9 gives 29; otherwise it goes on the
                ' contra account, so 901200 becomes 2901200. The minus sign stays in sTurnover.
                If dTurnover < 0 And oTransfer.bNegativeReverseTag Then

                    If oTransfer.bKNE Then

                        If oBookingPos.sTaxKey = "" Then oBookingPos.sTaxKey = "0"

                        oBookingPos.sTaxKey = "2" & oBookingPos.sTaxKey

                    Else

                        oBookingPos.sAccount2 = "2" & oBookingPos.sAccount2

                    End If

                End If

                oPosMember = Nothing

                ' Splits with zero turnover are dropped, so a split posting can yield an empty
                ' collection.
                If dTurnover <> 0 Then

                    colPos.Add(oBookingPos)

                End If

            Next oSplit

        Else

            ' Single posting: exactly one record, built from the position's own debit and credit
            ' accounts.
            oBookingPos = New BookingPos
            oPosMember = oPos.oMember

            oBookingPos.sAccount = msAccount(oClientInfo, oTransfer, oPosMember.lProp("DebitAccount", 0), oPosMember.lProp("DebitAccountType", 0), bUnknownAccount, sEUVATNumber)

            If sEUVATNumber <> "" Then

                oBookingPos.sEUID = sEUVATNumber

            End If

            ' The credit side is read after the debit side, so its EU ID replaces the debit one
            ' when both are set.
            oBookingPos.sAccount2 = msAccount(oClientInfo, oTransfer, oPosMember.lProp("CreditAccount", 0), oPosMember.lProp("CreditAccountType", 0), bUnknownAccount2, sEUVATNumber)

            If sEUVATNumber <> "" Then

                oBookingPos.sEUID = sEUVATNumber

            End If

            ' Same tax handling as in the split branch, but using the position's own tax key.
            If Not bUnknownAccount And Not bUnknownAccount2 And Not oPosMember.lProp("TaxKey", 0) = 0 Then
                'ja, Korrekt !!

                If oPos.oMember.lProp("TaxType", 0) = PublicEnums.wfEnumTaxType.wfTaxTypeReverseCharge Then

                    lTax = Tax.glGetTaxKeyTaxCode2(oClientInfo, oTransfer.lAppType, oPosMember.lProp("TaxKey", 0), oPosMember.dtProp("BookingDate", Nothing))

                Else

                    lTax = Tax.glGetTaxKeyTaxCode(oClientInfo, oTransfer.lAppType, oPosMember.lProp("TaxKey", 0), oPosMember.dtProp("BookingDate", Nothing))

                End If

                If lTax = -1 Then

                    oClientInfo.oErrors.bAdd(0, _
                        StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Die Steuercodetransformation für Schlüssel '$1' ist nicht angelegt"), "$1", oPosMember.sProp("TaxKey", ""), True), _
                        "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                    Return Nothing

                End If

                If oTransfer.bKNE Then

                    oBookingPos.sTaxKey = lTax

                Else

                    oBookingPos.sAccount2 = lTax & StringFunctions.Format(CDec(StringFunctions.Right(oBookingPos.sAccount2, 5)), "00000")

                End If

            End If

            ' No net handling on this path: only the booking amount is converted to hundredths.
            oBookingPos.sTurnover = StringFunctions.Format(oPosMember.cProp("BookingAmountInternal") * CDec(100), "0")

            If oTransfer.bKNE Then

                oBookingPos.sOrderNumber = StringFunctions.Right(oPosMember.sProp("DocumentNumber", ""), 12)

            Else

                oBookingPos.sOrderNumber = StringFunctions.Right(oPosMember.sProp("DocumentNumber", ""), 6)

            End If

            dtExcemption = oPosMember.dtProp("BookingDate", Nothing)

            If oTransfer.bUseOrderDate = True Then dtExcemption = oPosMember.dtProp("DocumentDate", Nothing)

            oBookingPos.sDate = StringFunctions.Format(DataTypeFunctions.Day(dtExcemption), "00") & StringFunctions.Format(DataTypeFunctions.Month(dtExcemption), "00")
            oBookingPos.sText = StringFunctions.Left(oPosMember.sProp("BookingText", ""), 30)
            oBookingPos.sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oPosMember.lProp("BookingPeriod", 0))

            If Not oTransfer.bKNE Then

                oBookingPos.sCurrUnit = Sys.Tools.BasicFunctions.IIf(oBookingPos.sCurrUnit = "EUR", "1", "2")

            End If

            If oPosMember.lProp("OpenItemType", 0) = wfEnumOpenItemType.wfOpenItemTypeOpenItem Then

                If oPos.oOpenItems.lCount > 0 Then

                    oOpenItem = oPos.oOpenItems.oItem(0)

                    dtExcemption = oOpenItem.oMember.dtProp("ValutaDate", Nothing)
                    dtExcemption = dtExcemption.AddDays(CDbl(oOpenItem.oMember.lProp("PaymentTarget")))

                    oBookingPos.sDueDate = dtExcemption.ToString("ddMMyy")

                End If

            ElseIf oPosMember.lProp("OpenItemType", 0) = wfEnumOpenItemType.wfOpenItemTypeAutomatic Then

                ' For automatic open items, the cash discounts of all open items are summed and
                ' converted to hundredths.
                dCashDiscount = CDec(0)

                For Each oOpenItem In oPos.oOpenItems

                    dCashDiscount = dCashDiscount + oOpenItem.oMember.cProp("CashDiscountInternal")

                Next oOpenItem

                oBookingPos.sCashDiscount = StringFunctions.Format(dCashDiscount * 100, "0")

            End If

            ' The sign test uses the raw booking amount. The record is added even when that amount
            ' is zero.
            If oPosMember.cProp("BookingAmountInternal") < 0 And oTransfer.bNegativeReverseTag Then

                If oTransfer.bKNE Then

                    If oBookingPos.sTaxKey = "" Then oBookingPos.sTaxKey = "0"

                    oBookingPos.sTaxKey = "2" & oBookingPos.sTaxKey

                Else

                    oBookingPos.sAccount2 = "2" & oBookingPos.sAccount2

                End If

            End If

            oPosMember = Nothing

            colPos.Add(oBookingPos)

        End If

        Return colPos

    End Function
    ''' <summary>
    ''' Turns an account ID into the output account string according to its type: 1 reads
    ''' tdImpersonalAccounts, 2 tdCustomers and 3 tdSuppliers; any other type gives an empty string.
    ''' bAutomatic reports the impersonal account's DatevAutomatic flag and sEUVATNumber the
    ''' partner's EU VAT number; both are reset on every call.
    ''' </summary>
    Private Shared Function msAccount(ByVal oClientInfo As ClientInfo, ByVal oTransfer As clsTransfer, _
     ByVal lAccountID As Integer, ByVal lAccountType As Integer, ByRef bAutomatic As Boolean, _
     ByRef sEUVATNumber As String) As String

        'Funktion:
        '
        '   Liefert das Kontenfeld für die Übergabe
        '
        'Übergabeparameter:
        '
        '   oClientInfo as ClientInfo
        '   oTransfer as clsTransfer            Übergabeobjekt
        '   lAccountID as integer               Konto-ID
        '   lAccountType as integer             Kontoart
        '   bAutomatic as boolean               Gibt Automatikflag zurück
        '
        'Rückgabewerte:
        '
        '   String

        Dim sAccount As String
        Dim sAccountNumber As String
        Dim rs As Recordset

        bAutomatic = False
        sEUVATNumber = ""

        If lAccountType = 1 Then

            rs = DataMethods.grsGetDBRecordset(oClientInfo, "DatevAccount,AccountNumber,DatevAutomatic", "tdImpersonalAccounts", "AccountID=" & lAccountID, , , PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' A missing impersonal account adds an error and returns an empty string.
            If rs.EOF Then

                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sollkonto konnte nicht ermittelt werden."))
                Return ""

            End If

            ' A filled DatevAccount takes precedence over AccountNumber.
            If rs.Item("DatevAccount").sValue = "" Then

                sAccount = rs.Fields("AccountNumber").sValue

            Else

                sAccount = rs.Fields("DatevAccount").sValue

            End If

            If rs.Item("DatevAutomatic").bValue Then bAutomatic = True

            ' Padded with zeros and cut to one character less than lTransformLength; e.g. with
            ' length 5, 12 becomes 1200 and 123456 becomes 1234.
            sAccount = StringFunctions.Left(sAccount & "000000000", oTransfer.lTransformLength - 1)

            msAccount = sAccount

        ElseIf lAccountType = 2 Then

            sAccountNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Customer numbers go through the shared account transformation. An empty result adds
            ' an error, but the empty string is still returned.
            sAccount = Tools.gsTransformAccountNumber(oClientInfo, sAccountNumber, oTransfer.lTransformLength, oTransfer.lTransformMethod, True)

            If sAccount = "" Then

                oClientInfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", sAccountNumber, True), _
                    "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)

            End If

            ' The EU VAT number falls back to the EU country code; a value of DE is cleared, so no
            ' EU ID is written for it.
            sEUVATNumber = DataMethods.gsGetDBValue(oClientInfo, "EUVATNumber", "tdCustomers", "CustomerID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            If sEUVATNumber = "" Then

                sEUVATNumber = DataMethods.gsGetDBValue(oClientInfo, "TAXEUCountry", "tdCustomers", "CustomerID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            End If

            If sEUVATNumber = "DE" Then

                sEUVATNumber = ""

            End If

            msAccount = sAccount

        ElseIf lAccountType = 3 Then

            sEUVATNumber = DataMethods.gsGetDBValue(oClientInfo, "EUVATNumber", "tdSuppliers", "SupplierID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            sAccountNumber = DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdSuppliers", "SupplierID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Suppliers use the same transformation with False as the last argument, where
            ' customers pass True.
            sAccount = Tools.gsTransformAccountNumber(oClientInfo, sAccountNumber, oTransfer.lTransformLength, oTransfer.lTransformMethod, False)

            If sAccount = "" Then

                oClientInfo.oErrors.bAdd(0, StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Kontentransformation von Konto '$1'"), "$1", sAccountNumber, True), _
                    "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)

            End If

            sEUVATNumber = DataMethods.gsGetDBValue(oClientInfo, "EUVATNumber", "tdSuppliers", "SupplierID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            If sEUVATNumber = "" Then

                sEUVATNumber = DataMethods.gsGetDBValue(oClientInfo, "TAXEUCountry", "tdSuppliers", "SupplierID=" & lAccountID, , PublicEnums.wfEnumDataSources.wfDataSourceData)

            End If

            If sEUVATNumber = "DE" Then

                sEUVATNumber = ""

            End If

            msAccount = sAccount

        Else

            ' An unknown account type yields an empty account with no error message.
            msAccount = ""
            Exit Function

        End If

    End Function
    ''' <summary>
    ''' Adds the translated Datev transfer message followed by the writer's numeric error code; a
    ''' code of 0 adds nothing.
    ''' </summary>
    Private Shared Sub mErrorText(ByVal oclientinfo As ClientInfo, ByVal lError As Integer)

        If lError <> 0 Then oclientinfo.oErrors.bAdd(0, Dictionary.gsTranslate(oclientinfo, "Fehler bei Datev-Übergabe") & " " & lError, _
        "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)

    End Sub

End Class
