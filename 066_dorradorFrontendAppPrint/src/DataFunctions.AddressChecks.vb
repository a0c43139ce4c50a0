' Decides whether two of an order's addresses (delivery, purchase and the customer's own) count as
' the same, reading every field through msAddNodeProp on oDynOrderMember at index 0.
' mbCheckAddressesEqual compares Name1, Name2, Street and Street2 of the chosen pair. When they
' differ, it asks mbCheckAddressesEmpty about each side, and an empty side still makes the pair
' count as equal.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Windows.Forms
Imports dorrador.Sys.Data.DataView
Imports dorrador.Sys.Drawing
Imports dorrador.FrontendApp.Print.ASPPDF
Imports dorrador.FrontendApp.Print.ASPPDF.ASPPDF1
Imports dorrador.FrontendApp.Reports
Imports wfAspTools
Imports wfAspTools.Files
Imports wfAspTools.Mails
Imports wfAspTools.Html
Imports dorrador.Sys.OBJ.Interface
Imports dorrador.BusinessLayer.Forms
Imports dorrador.BusinessLayer.Calculation
Imports dorrador.BusinessLayer
Imports dorrador.FrontendApp.Print.Printing
Imports dorrador.Sys.Common.Errors
Imports dorrador.Sys.Web
Imports dorrador.FrontendApp

Partial Public Class DataFunctions

    '#######################################################################################
    ' DEFINITIONS
    '#######################################################################################

#Region "DataBase"

    '#######################################################################################
    ' DATABASE FUNCTIONS
    '#######################################################################################

#End Region


#Region "Data"

    '#######################################################################################
    ' APPLICATION FUNCTIONS
    '#######################################################################################

    Private Function mbCheckAddressesEqual(ByRef Name1 As String, ByRef Name2 As String) As Boolean

        ' Only three ordered pairs are handled: Delivery/Auftraggeber, Delivery/Purchase and
        ' Auftraggeber/Purchase. Any other pair, including a reversed one such as
        ' Purchase/Delivery, matches no case and returns the Boolean default False.
        Select Case Name1

            Case "Delivery"

                Select Case Name2

                    Case "Auftraggeber"
                        ' Delivery fields carry the "SA" prefix and the customer's fields carry
                        ' none. The plain And evaluates all eight lookups even after one
                        ' comparison has already failed.
                        mbCheckAddressesEqual = msAddNodeProp("SAName1", oDynOrderMember, 0) = msAddNodeProp("Name1", oDynOrderMember, 0) And _
                                                msAddNodeProp("SAStreet", oDynOrderMember, 0) = msAddNodeProp("Street", oDynOrderMember, 0) And _
                                                msAddNodeProp("SAStreet2", oDynOrderMember, 0) = msAddNodeProp("Street2", oDynOrderMember, 0) And _
                                                msAddNodeProp("SAName2", oDynOrderMember, 0) = msAddNodeProp("Name2", oDynOrderMember, 0)

                        ' A mismatch is overridden when either address is empty. For example, if
                        ' SAName1 is "A" and Name1 is "B", they differ. But if SAName1 and SAName2
                        ' are both "", the delivery address is empty and the result becomes True.
                        If mbCheckAddressesEqual = False Then

                            If mbCheckAddressesEmpty("Delivery") = True OrElse mbCheckAddressesEmpty("Auftraggeber") = True Then
                                mbCheckAddressesEqual = True
                            Else
                                ' Reached only when both addresses have content and at least one
                                ' of the four fields differs.
                                mbCheckAddressesEqual = False
                            End If

                        End If

                    Case "Purchase"

                        ' Purchase fields carry the "PA" prefix, so this compares the delivery and
                        ' purchase field sets one to one.
                        mbCheckAddressesEqual = msAddNodeProp("SAName1", oDynOrderMember, 0) = msAddNodeProp("PAName1", oDynOrderMember, 0) And _
                                                msAddNodeProp("SAStreet", oDynOrderMember, 0) = msAddNodeProp("PAStreet", oDynOrderMember, 0) And _
                                                msAddNodeProp("SAStreet2", oDynOrderMember, 0) = msAddNodeProp("PAStreet2", oDynOrderMember, 0) And _
                                                msAddNodeProp("SAName2", oDynOrderMember, 0) = msAddNodeProp("PAName2", oDynOrderMember, 0)

                        If mbCheckAddressesEqual = False Then

                            ' This is the same empty-side rule as the Auftraggeber pair, applied
                            ' to the delivery and purchase addresses.
                            If mbCheckAddressesEmpty("Delivery") = True OrElse mbCheckAddressesEmpty("Purchase") = True Then
                                mbCheckAddressesEqual = True
                            Else
                                mbCheckAddressesEqual = False
                            End If

                        End If

                End Select

            Case "Auftraggeber"

                Select Case Name2

                    Case "Purchase"

                        ' The purchase address is compared against the customer's own unprefixed
                        ' fields.
                        mbCheckAddressesEqual = msAddNodeProp("PAName1", oDynOrderMember, 0) = msAddNodeProp("Name1", oDynOrderMember, 0) And _
                                                msAddNodeProp("PAStreet", oDynOrderMember, 0) = msAddNodeProp("Street", oDynOrderMember, 0) And _
                                                msAddNodeProp("PAStreet2", oDynOrderMember, 0) = msAddNodeProp("Street2", oDynOrderMember, 0) And _
                                                msAddNodeProp("PAName2", oDynOrderMember, 0) = msAddNodeProp("Name2", oDynOrderMember, 0)

                        If mbCheckAddressesEqual = False Then

                            ' The pair again counts as equal when either the customer's or the
                            ' purchase address is empty.
                            If mbCheckAddressesEmpty("Auftraggeber") = True OrElse mbCheckAddressesEmpty("Purchase") = True Then
                                mbCheckAddressesEqual = True
                            Else
                                mbCheckAddressesEqual = False
                            End If

                        End If

                End Select

        End Select

    End Function

    ''' <summary>
    ''' An address counts as empty only when both its Name1 and Name2 fields are empty strings.
    ''' Street fields are ignored, so an address with streets but no names is still empty. Unknown
    ''' names return False.
    ''' </summary>
    Private Function mbCheckAddressesEmpty(ByRef Name1 As String) As Boolean

        Select Case Name1

            ' "Customer" and "Auftraggeber" both read the same unprefixed fields.
            ' mbCheckAddressesEqual only ever passes "Auftraggeber".
            Case "Customer", "Auftraggeber"
                mbCheckAddressesEmpty = msAddNodeProp("Name1", oDynOrderMember, 0) = "" And _
                                        msAddNodeProp("Name2", oDynOrderMember, 0) = ""

            Case "Delivery"
                mbCheckAddressesEmpty = msAddNodeProp("SAName1", oDynOrderMember, 0) = "" And _
                                        msAddNodeProp("SAName2", oDynOrderMember, 0) = ""

            ' The purchase address uses the "PA" prefix, matching the fields compared in
            ' mbCheckAddressesEqual.
            Case "Purchase"
                mbCheckAddressesEmpty = msAddNodeProp("PAName1", oDynOrderMember, 0) = "" And _
                                        msAddNodeProp("PAName2", oDynOrderMember, 0) = ""
        End Select

    End Function

#End Region

End Class
