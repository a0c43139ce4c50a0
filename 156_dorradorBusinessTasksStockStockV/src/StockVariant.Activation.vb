' Saves activation data for a product's variants from the dialog XML. Validity dates and an active
' flag are written to tdProductVariants, and an after-event is raised for each updated variant.
' The sMatrix flag picks the layout: in matrix mode each "chk" checkbox node carries its variant
' key in its name, and in single mode the key is built from the "cbo" dropdown nodes. Either way
' the variant ID is looked up, the combination is passed to gsXMLGetVariant when dates are given
' or the variant is deactivated, and the row is then updated. The first failure logs an event and
' returns False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Xml

Partial Public Class StockVariant

    ''' <summary>
    ''' Speichert die Aktivierungsinformationen zum Artikel
    ''' </summary>
    Public Shared Function gbSaveVariantActivation(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                                   ByVal lProductID As Integer, ByVal sMatrix As String, _
                                                   ByVal oXML As XmlDocument) As Boolean
        Dim lProductVariantID As Integer
        Dim lTyp, lVariantID As Integer
        Dim bExpired As Boolean
        ' sName holds the valid-from date and sCode the valid-to date, sMenge holds the active
        ' flag in single mode, and sPVS is the variant key such as 12-3_45-6.
        Dim sCode, sName, sSQL, sSQL0, sSQL1, sPVS, sMenge As String
        Dim oParamsNode As XmlNode
        Dim oChildNode As XmlNode
        Dim oParams As Sys.Tools.DynamicObject
        Dim sEventError As String

        sName = ""
        sCode = ""
        sMenge = ""
        oParams = New DynamicObject
        sEventError = ""

        Try
            ' Without a DlgParams node nothing is saved and the method still returns True.
            oParamsNode = oXML.selectSingleNode("//DlgParams")
            sPVS = ""
            'Attribute auswerten
            If Not oParamsNode Is Nothing Then
                'Nur auswerten, wenn Parameter-Node vorhanden ist
                If sMatrix = "true" Then
                    ' Only the exact value "true" selects matrix mode; any other value, including
                    ' an empty one, goes to the single form in case 2.
                    lTyp = "1"
                Else
                    lTyp = "2"
                End If
                Select Case lTyp
                    Case 1
                        '1=Matrix-Form, <chk...> Items
                        'Alle vorhandenen Attribute abarbeiten
                        For Each oChildNode In oParamsNode.childNodes
                            ' Each child whose name contains "chk" is one variant row of the
                            ' matrix; the date text boxes are read by name below instead.
                            If InStr(1, oChildNode.nodeName, "chk", True) Then
                                'Checkbox gefunden
                                'sPVS=Artikelvariante (Productvariantsattributsernr)
                                sPVS = Mid(oChildNode.nodeName, 4)
                                ' The dates belong to the same row because their text box names
                                ' carry the same key suffix, e.g. chk12-3_45-6 leads to
                                ' txtValidFrom12-3_45-6.
                                mbGetNodeValue(oClientInfo, oParamsNode, "txtValidFrom" & sPVS, sName)
                                mbGetNodeValue(oClientInfo, oParamsNode, "txtValidTo" & sPVS, sCode)
                                lVariantID = glGetVariantID(oClientInfo, lProductID, sPVS)
                                ' The combination is only ensured when a date is set or the box is
                                ' unchecked (text "0"); a checked row without dates keeps the ID
                                ' found just above.
                                If (sName & sCode <> "") Or (oChildNode.text = "0") Then
                                    'nur, wenn gültigkeit und Angaben, oder nicht akt. zur Produktvariante gruppe!
                                    'Daten sichern
                                    sSQL = "0" & "$:$" & Replace(Replace(sPVS, "-", "$,$", True), "_", "$;$", True)
                                    ' The key built above has the form 0$:$ followed by the
                                    ' attribute pairs, with "-" turned into "$,$" and "_" into
                                    ' "$;$", so 12-3_45-6 becomes 0$:$12$,$3$;$45$,$6.
                                    gsXMLGetVariant(oClientInfo, lProductID, sSQL, "")
                                    ' The ID is read again after the call; 0 here is treated as a
                                    ' failed creation and aborts the whole save.
                                    lVariantID = glGetVariantID(oClientInfo, lProductID, sPVS)
                                    If lVariantID = 0 Then
                                        'Error
                                        oClientInfo.LogSysEvent("Error creating Variant-Combination:" & sPVS & " ProductID:" & lProductID)
                                        Return False
                                    End If
                                End If

                                'Scheinbar lfd. Variante ungültig. Zugehörige PVS suchen und updaten!
                                If lVariantID <> -1 Then
                                    ' Rows whose ID is -1 get no update and no event. CBool turns
                                    ' the checkbox text "0" into False, which marks the variant
                                    ' expired, and any nonzero number marks it active.
                                    bExpired = CBool(oChildNode.text) = False
                                    sSQL0 = "UPDATE tdProductVariants SET "
                                    ' Empty date fields set the column to Null rather than keeping
                                    ' the old value, e.g. only a valid-to date writes
                                    ' ValidFrom=Null,ValidTo=<date>.
                                    If sName <> "" Then
                                        sSQL1 = "ValidFrom=" & gsDate2Sql(sName)
                                    Else
                                        sSQL1 = "ValidFrom=Null"
                                    End If
                                    If sCode <> "" Then
                                        sSQL1 = sSQL1 & ",ValidTo=" & gsDate2Sql(sCode)
                                    Else
                                        sSQL1 = sSQL1 & ",ValidTo=Null"
                                    End If
                                    sSQL = sSQL0 & sSQL1 & ",IsExpired=" & glCInt(bExpired) & _
                                                " WHERE ProductID=" & lProductID & " AND VariantID=" & lVariantID
                                    ' Exactly one affected row is required; zero or several rows
                                    ' abort the save, and this method does not undo updates
                                    ' already written for earlier checkboxes.
                                    If glDBExecute(oClientInfo, sSQL) <> 1 Then
                                        oClientInfo.LogSysEvent("Error updating ProductVariant (Matrix Save):" & sPVS & " ProductID:" & lProductID & " SQL:" & sSQL)
                                        Return False
                                    End If

                                    'Event - After - aufrufen
                                    oParams = New Sys.Tools.DynamicObject
                                    ' The event receives the raw date strings rather than the
                                    ' SQL-formatted ones, plus the expired flag and the mode in
                                    ' Type.
                                    oParams.Prop("ValidFrom") = sName
                                    oParams.Prop("ValidTo") = sCode
                                    oParams.Prop("IsExpired") = bExpired
                                    oParams.Prop("ProductID") = lProductID
                                    oParams.Prop("VariantID") = lVariantID
                                    oParams.Prop("Type") = lTyp
                                    ' The event key is ProductID;VariantID, e.g. 5;17. A failing
                                    ' handler stops the loop and returns False after this row has
                                    ' already been updated.
                                    If Not gbRaiseAfterEventObject(oClientInfo, "Variants", "Activation", lProductID & ";" & lVariantID, oParams, sEventError) Then
                                        'Fehler beim Speichern
                                        oClientInfo.LogSysEvent("Error Event Variants - Activation:" & sEventError)
                                        Return False
                                    End If

                                End If


                            End If
                        Next

                    Case 2
                        '2=Admin-Form

                        'Prodcuteingabeparameter auswerten
                        For Each oChildNode In oParamsNode.childNodes
                            ' In single mode all dropdown nodes together form one variant key, in
                            ' document order.
                            If InStr(1, oChildNode.nodeName, "cbo", True) Then
                                'Dropdown-Item gefunden
                                If sPVS <> "" Then sPVS = sPVS & "_"
                                ' Each dropdown adds attribute-value with the "cboAll" prefix
                                ' removed, joined by "_", so cboAll12 = 3 and cboAll45 = 6 give
                                ' 12-3_45-6.
                                sPVS = sPVS & Replace(oChildNode.nodeName, "cboAll", "", True) & _
                                  "-" & oChildNode.text
                            End If
                        Next
                        mbGetNodeValue(oClientInfo, oParamsNode, "txtValidFrom", sName)
                        mbGetNodeValue(oClientInfo, oParamsNode, "txtValidTo", sCode)
                        ' chkAktiv holds the activation state; a missing or zero value marks the
                        ' variant expired.
                        mbGetNodeValue(oClientInfo, oParamsNode, "chkAktiv", sMenge)
                        ' sMenge ist in DIE sem fall = aktivierungszustand
                        bExpired = (glCInt(sMenge) = 0) 'Wenn kein Wert, dann = Nicht Aktiv !


                        'Variante suchen. wenn nicht gefunden, dann neu erzeugen!
                        lVariantID = glGetVariantID(oClientInfo, lProductID, sPVS)
                        ' This follows the same rule as the matrix form: the combination is
                        ' ensured when dates are given or the variant is deactivated.
                        If (sName & sCode <> "") Or (bExpired = True) Then
                            'nur, wenn gültigkeit und Angaben, oder nicht akt. zur Produktvariante gruppe!
                            'Daten sichern
                            sSQL = "0" & "$:$" & Replace(Replace(sPVS, "-", "$,$", True), "_", "$;$", True)
                            gsXMLGetVariant(oClientInfo, lProductID, sSQL, "")
                            ' A 0 ID after the creation call is treated as a failure.
                            lVariantID = glGetVariantID(oClientInfo, lProductID, sPVS)
                            If lVariantID = 0 Then
                                'Error
                                oClientInfo.LogSysEvent("Error creating Variant-Combination:" & sPVS & " ProductID:" & lProductID)
                                Return False
                            End If
                        End If

                        'Scheinbar lfd. Variante ungültig. Zugehörige PVS suchen und updaten!
                        If lVariantID <> -1 Then
                            ' A -1 ID leaves the variant untouched, and the method returns True
                            ' without raising the event.
                            sSQL0 = "UPDATE tdProductVariants SET "
                            If sName <> "" Then
                                sSQL1 = "ValidFrom=" & gsDate2Sql(sName)
                            Else
                                sSQL1 = "ValidFrom=Null"
                            End If
                            If sCode <> "" Then
                                sSQL1 = sSQL1 & ",ValidTo=" & gsDate2Sql(sCode)
                            Else
                                sSQL1 = sSQL1 & ",ValidTo=Null"
                            End If
                            sSQL = sSQL0 & sSQL1 & ",IsExpired=" & glCInt(bExpired) & _
                                        " WHERE ProductID=" & lProductID & " AND VariantID=" & lVariantID

                            ' Exactly one row must be affected here as well.
                            If glDBExecute(oClientInfo, sSQL) <> 1 Then
                                oClientInfo.LogSysEvent("Error updating ProductVariant (Single Save):" & sPVS & " ProductID:" & lProductID & " SQL:" & sSQL)
                                Return False
                            End If

                            'Event - After - aufrufen
                            oParams = New Sys.Tools.DynamicObject
                            oParams.Prop("ValidFrom") = sName
                            oParams.Prop("ValidTo") = sCode
                            oParams.Prop("IsExpired") = bExpired
                            oParams.Prop("ProductID") = lProductID
                            oParams.Prop("VariantID") = lVariantID
                            ' Type is 2 here, so handlers can tell the single form from the matrix
                            ' form.
                            oParams.Prop("Type") = lTyp
                            If Not gbRaiseAfterEventObject(oClientInfo, "Variants", "Activation", lProductID & ";" & lVariantID, oParams, sEventError) Then
                                'Fehler beim Speichern
                                oClientInfo.LogSysEvent("Error Event Variants - Activation:" & sEventError)
                                Return False
                            End If
                        End If

                    Case Else

                End Select
            End If


            ' Reached after all rows were processed, or directly when DlgParams is missing.
            Return True
        Catch ex As Exception
            ' After logging, the function ends without a Return, so it yields the Boolean default
            ' False.
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbSaveVariantActivation : " & ex.Message)
        End Try
    End Function

End Class
