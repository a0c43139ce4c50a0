Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Base.General

''' <summary>
''' Manages which payment conditions a shop offers. It stores a shop's allowed conditions in a link
''' table and returns them as a semicolon-separated ID list. If the current customer's own default
''' condition is not already in that list, it is added.
''' </summary>
Public Class ASPWebShopPayCondition

    '---------------------------------------------------
    ' Delete Conditions
    '---------------------------------------------------
    Public Shared Sub gDeleteCondtions(ByVal oItem As ASPWebShopItem)
        ' Deletes every condition row for the shop in one statement, so callers can clear the set
        ' and then rebuild it with gAdd.
        glDBDelete(oItem.oClientInfo, "tdWebShopPaymentConditions", "WebShopID=" & oItem.lShopID)
    End Sub

    '---------------------------------------------------
    ' Add Condition
    '---------------------------------------------------
    Public Shared Sub gAdd(ByVal oItem As ASPWebShopItem, _
            ByVal lConditionID As Integer)
        Dim sSQL As String
        ' The statement is built by text substitution of the two integer values. This method does
        ' no duplicate check, so adding the same condition twice sends a second insert.
        sSQL = "INSERT tdWebShopPaymentConditions(WebShopID, ConditionID) Values($1,$2)"
        sSQL = Replace(sSQL, "$1", gsCStr(oItem.lShopID))
        sSQL = Replace(sSQL, "$2", gsCStr(lConditionID))
        glDBExecute(oItem.oClientInfo, sSQL)
    End Sub

    '---------------------------------------------------
    ' Get Conditions of Shop
    '---------------------------------------------------
    Public Shared Function gsGetCondition(ByVal oItem As ASPWebShopItem) As String
        ' For callers that only need the IDs; the descriptions argument is a throwaway value.
        Return gsGetCondition(oItem, "")
    End Function

    '---------------------------------------------------
    ' Get Conditions of Shop
    '---------------------------------------------------
    Public Shared Function gsGetCondition(ByVal oItem As ASPWebShopItem, ByRef sDescs As String) As String
        Dim sRetVal As String = ""
        Dim orst As Recordset = grsGetDBRecordset( _
                                    oItem.oClientInfo, _
                                    "tdPaymentConditions.ConditionID,tdPaymentConditions.ConditionDesc", _
                                    "tdWebShopPaymentConditions inner join tdPaymentConditions " & _
                                    " on tdWebShopPaymentConditions.ConditionID = tdPaymentConditions.ConditionID", _
                                    "WebShopID=" & oItem.lShopID)
        ' Any value the caller passed in is discarded. IDs and descriptions are built in parallel
        ' with matching separators, so the n-th ID belongs to the n-th description.
        sDescs = ""
        ' Webshop Zahlungskondition
        While Not orst.EOF
            ' A separator goes only before the second and later entries, so IDs 3 and 7 give
            ' "3;7".
            If sRetVal <> "" Then
                sRetVal &= ";"
                sDescs &= ";"
            End If
            sRetVal &= orst.fields("ConditionID").sValue
            sDescs &= orst.fields("ConditionDesc").sValue
            orst.MoveNext()
        End While
        orst = Nothing

        ' Kundenzahlungskondition
        oItem.lCustomerID = glGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, CInt(0))
        ' Reads the customer ID from client values, defaulting to 0, and stores it on the item as
        ' a side effect.
        orst = grsGetDBRecordset( _
                    oItem.oClientInfo, _
                    "PaymentConditions,ConditionDesc", _
                    "tdCustomers inner join tdPaymentConditions on tdCustomers.PaymentConditions = tdPaymentConditions.ConditionID ", _
                    "CustomerID=" & glCInt(oItem.lCustomerID))
        ' If there is no customer row or no joined condition, the shop list is returned unchanged.
        If Not orst.EOF Then
            ' Wrapping both sides in semicolons makes InStr match whole IDs only. For example,
            ' with list "3;12" and customer condition "2", ";3;12;" does not contain ";2;", so 2
            ' is appended, giving "3;12;2".
            If orst.fields("PaymentConditions").sValue <> "" And InStr(1, ";" & sRetVal & ";", ";" & orst.fields("PaymentConditions").sValue & ";") = 0 Then
                If sRetVal <> "" Then
                    sRetVal &= ";"
                    sDescs &= ";"
                End If
                sRetVal &= orst.fields("PaymentConditions").sValue
                sDescs &= orst.fields("ConditionDesc").sValue
            End If
        End If
        Return sRetVal
    End Function

End Class
