' Stores currency rates for one currency unit from an XML document whose child elements each end
' in a seven-digit financial period and hold a rate. Inside one transaction, each period's row is
' updated or, if no single row matches, inserted with a direction flag read from existing rows.
' Periods are grouped in blocks of 1000. That block decides which rows supply the flag and, when a
' switch is requested, which rows get their direction flipped and their rates inverted. Parse
' errors and an empty unit return False, while an empty document returns True without touching the
' database.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Public Class CurrRatesT

    Public Shared Function gbUpdateCurrencyRates(ByVal oClientInfo As ClientInfo, _
                                                  ByVal sCurrUnit As String, _
                                                  ByVal sXmlValues As String, _
                                                  Optional ByVal bSwitch As Boolean = False) As Boolean

        Dim oXmlVals As XmlDocument
        Dim oXmlValNode As XmlNode
        Dim sInsertStmt As String
        Dim lPeriod As Integer
        Dim bCurrDirection As Boolean
        Dim bCurrDirectionPeriod As Boolean


        Try

            ' An empty unit returns False without opening a transaction.
            If sCurrUnit = "" Then Exit Try

            oXmlVals = New XmlDocument
            If Not oXmlVals.loadXML(sXmlValues) Then
                oClientInfo.LogSysEvent("CurrRatesT: error parsing Values: " & oXmlVals.parseError.reason)
                Exit Try
            End If
            ' With no child elements there is nothing to store, so the call reports success
            ' without starting a transaction.
            If oXmlVals.documentElement.childNodes.length < 1 Then
                gbUpdateCurrencyRates = True
                Exit Try
            End If

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            ' Only the first element's period picks the block used for the direction lookup; for
            ' example, 5000012 gives the range 5000000 to 6000000, with both ends excluded.
            lPeriod = glCInt(Right(oXmlVals.documentElement.childNodes.item(0).nodeName, 7))

            ' If the unit already has rows in this block, the direction comes from them; otherwise
            ' it falls back to the previous block, so a new block inherits the last known
            ' direction.
            bCurrDirectionPeriod = gbDBExists(oClientInfo, _
                                        "CurrRateDirection", "tdCurrencyRates", _
                                         "CurrUnit=" & DataTools.gsStr2Sql(sCurrUnit) & "  AND FinancialPeriod>" & CStr((lPeriod \ 1000) * 1000) & " AND FinancialPeriod<" & CStr(((lPeriod \ 1000) + 1) * 1000))

            If bCurrDirectionPeriod Then
                bCurrDirection = gbDBExists(oClientInfo, _
                "CurrRateDirection", "tdCurrencyRates", _
                 "CurrUnit=" & DataTools.gsStr2Sql(sCurrUnit) & "  AND FinancialPeriod>" & CStr((lPeriod \ 1000) * 1000) & " AND FinancialPeriod<" & CStr(((lPeriod \ 1000) + 1) * 1000) & " AND CurrRateDirection=-1")
            Else
                bCurrDirection = gbDBExists(oClientInfo, _
                    "CurrRateDirection", "tdCurrencyRates", _
                     "CurrUnit=" & DataTools.gsStr2Sql(sCurrUnit) & "  AND FinancialPeriod>" & CStr(((lPeriod \ 1000) - 1) * 1000) & " AND FinancialPeriod<" & CStr((lPeriod \ 1000) * 1000) & " AND CurrRateDirection=-1")
            End If

            For Each oXmlValNode In oXmlVals.documentElement.childNodes
                lPeriod = glCInt(Right(oXmlValNode.nodeName, 7))
                Dim xValue As Double
                ' Text that is not numeric is stored as a zero rate instead of failing the call.
                If IsNumeric(oXmlValNode.text) Then
                    xValue = oXmlValNode.text
                Else
                    xValue = 0.0
                End If

                Dim sDBCriteria As String = " CurrUnit=" & DataTools.gsStr2Sql(sCurrUnit) & " AND FinancialPeriod=" & CStr(lPeriod)

                ' An update that does not report exactly one row is treated as a missing period
                ' and is followed by an insert, where CShort turns the flag into -1 or 0.
                If Not (glDBUpdate(oClientInfo, "tdCurrencyRates", "CurrRate = " & Str(xValue), sDBCriteria) = 1) Then
                    sInsertStmt = "INSERT INTO tdCurrencyRates(CurrUnit,FinancialPeriod,CurrRate,CurrRateDirection)" & _
                                    "VALUES (" & DataTools.gsStr2Sql(sCurrUnit) & "," & lPeriod & "," & Str(xValue) & "," & CShort(bCurrDirection) & ")"
                    If Not (glDBExecute(oClientInfo, sInsertStmt) = 1) Then
                        oClientInfo.LogSysEvent("CurrRatesT: error inserting Value")
                        ' A failed insert rolls back every rate written so far and returns False.
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        Exit Try
                    End If
                End If

            Next

            ' lPeriod now holds the last element's period, so the switch acts on that element's
            ' block, which can differ from the lookup block if the document spans blocks.
            If bSwitch Then
                glDBUpdate(oClientInfo, "tdCurrencyRates", " CurrRateDirection = " & CStr(CShort(Not bCurrDirection)), " CurrUnit=" & DataTools.gsStr2Sql(sCurrUnit) & "  AND FinancialPeriod>" & CStr((lPeriod \ 1000) * 1000) & " AND FinancialPeriod<" & CStr(((lPeriod \ 1000) + 1) * 1000))
                ' Rows with a zero rate are skipped so the reciprocal never divides by zero.
                glDBUpdate(oClientInfo, "tdCurrencyRates", " CurrRate = 1/CurrRate ", " CurrRate<>0  AND CurrUnit=" & DataTools.gsStr2Sql(sCurrUnit) & "  AND FinancialPeriod>" & CStr((lPeriod \ 1000) * 1000) & " AND FinancialPeriod<" & CStr(((lPeriod \ 1000) + 1) * 1000))
            End If
            gbUpdateCurrencyRates = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbUpdateCurrencyRates: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            ' The exception is rethrown after the rollback, so callers get both the log entry and
            ' the error.
            Throw (ex)
        End Try

    End Function

End Class
