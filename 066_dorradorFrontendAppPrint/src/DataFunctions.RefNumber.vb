' Builds a reference number for the current order from the digits of the invoiced customer's
' number and the order number, plus division-level account properties, arranged by a configurable
' letter pattern for a 16- or 27-character layout. After the layout step, the number can have its
' leading zeros stripped, gets a check digit appended, and can be split into five-character
' groups, in that order. moClientInfo and oDynOrderMember must already be set.
Option Strict Off
Option Explicit On

Imports dorrador.BusinessTier
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Partial Public Class DataFunctions

#Region "BuildAddress"
    ''' <summary>
    ''' Trimming runs before the check digit so the checksum covers exactly the digits returned, and
    ''' grouping runs last so the inserted spaces never enter the checksum.
    ''' </summary>
    Private Function msGetRefNumber(Optional ByVal bMakeBlocks As Boolean = False, Optional ByVal bTrimNulls As Boolean = False, Optional ByVal bWithCheck As Boolean = True) As String
        Dim sRN As String = ""
        Dim sBESR As String = GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "PTT_account", "", moClientInfo.oClientProperties.lDivisionNr)
        Dim sBESR_pc As String = GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "BESR_pc_account", "", moClientInfo.oClientProperties.lDivisionNr)
        Dim sBESR_member As String = GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "BESR_member", "", moClientInfo.oClientProperties.lDivisionNr)
        ' Only sizes 16 and 27 are handled; any other size skips the layout and leaves sRN empty.
        Dim iRNSize As Integer = glCInt(GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "RefNumberSize", "27", moClientInfo.oClientProperties.lDivisionNr))
        Dim sRNFormat As String = GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "RefNrFormat", "BBBBBBNNNKKKKKKNXXXXXXXXXN", moClientInfo.oClientProperties.lDivisionNr)
        Dim iCNSize As Integer
        Dim iBNSize As Integer

        Dim sCustomerNumber, sOrderNumber As String
        ' A nonzero InvoiceTo means another customer is billed, so that customer's number is read
        ' from tdCustomers; otherwise the order member's own CustomerNumber is used.
        Dim lInvoiceTo As Integer = oDynOrderMember.lProp("InvoiceTo", 0)
        If lInvoiceTo <> 0 Then
            sCustomerNumber = DataMethods.gsGetDBValue(moClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & lInvoiceTo, "", wfEnumDataSources.wfDataSourceData)
        Else
            sCustomerNumber = msAddNodeProp("CustomerNumber", oDynOrderMember, 0)
        End If
        sOrderNumber = msAddNodeProp("OrderNumber", oDynOrderMember, 0)

        Dim sCN As String = ""
        Dim sBN As String = ""
        Dim iPos As Integer
        ' Only digit characters are kept, so an order number "A-123" contributes "123".
        For iPos = 1 To Len(sOrderNumber)
            If IsNumeric(Mid(sOrderNumber, iPos, 1)) Then sBN = sBN & Mid(sOrderNumber, iPos, 1)
        Next
        For iPos = 1 To Len(sCustomerNumber)
            If IsNumeric(Mid(sCustomerNumber, iPos, 1)) Then sCN = sCN & Mid(sCustomerNumber, iPos, 1)
        Next
        iCNSize = Len(sCN)
        iBNSize = Len(sBN)
        Select Case iRNSize
                Case 16
                    If sRNFormat <> "" Then
                        Dim iCNPos As Integer = 1
                        Dim iBNPos As Integer = 1
                        Dim iBESRPos As Integer = 1
                        ' Each format letter takes the next character from its source: C or K from
                        ' customer digits, O from order digits, T from the PTT account, and N adds
                        ' a literal zero. Any other letter adds nothing here. A source that runs
                        ' out adds nothing, because Mid past the end returns an empty string.
                        For iPos = 1 To Len(sRNFormat)
                            If Mid(sRNFormat, iPos, 1) = "C" Or Mid(sRNFormat, iPos, 1) = "K" Then
                                sRN = sRN & Mid(sCN, iCNPos, 1)
                                iCNPos = iCNPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "O" Then
                                sRN = sRN & Mid(sBN, iBNPos, 1)
                                iBNPos = iBNPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "T" Then
                                sRN = sRN & Mid(sBESR, iBESRPos, 1)
                                iBESRPos = iBESRPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "N" Then
                                sRN = sRN & "0"
                            End If
                        Next
                        ' Left-padding to 15 makes 16 once the check digit is appended.
                        sRN = ToolFunctions.gsCharToString("0", 15 - Len(sRN)) & sRN
                    Else
                        ' With no format, a customer "123" and an order "4567" give eight zeros
                        ' followed by "1234567".
                        sRN = ToolFunctions.gsCharToString("0", 15 - iCNSize - iBNSize) & Right(sCN, iCNSize) & Right(sBN, iBNSize)
                    End If
                Case 27
                    If sRNFormat <> "" Then
                        Dim iCNPos As Integer = 1
                        Dim iBNPos As Integer = 1
                        Dim iBESR_pcPos As Integer = 1
                        Dim iBESRPos As Integer = 1
                        For iPos = 1 To Len(sRNFormat)
                            If Mid(sRNFormat, iPos, 1) = "C" Or Mid(sRNFormat, iPos, 1) = "K" Then
                                sRN = sRN & Mid(sCN, iCNPos, 1)
                                iCNPos = iCNPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "O" Then
                                sRN = sRN & Mid(sBN, iBNPos, 1)
                                iBNPos = iBNPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "B" Then
                                sRN = sRN & Mid(sBESR_pc, iBESR_pcPos, 1)
                                iBESR_pcPos = iBESR_pcPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "T" Then
                                sRN = sRN & Mid(sBESR, iBESRPos, 1)
                                iBESRPos = iBESRPos + 1
                            End If
                            If Mid(sRNFormat, iPos, 1) = "N" Then
                                sRN = sRN & "0"
                            End If
                        Next
                        sRN = ToolFunctions.gsCharToString("0", 26 - Len(sRN)) & sRN
                    Else
                        sRN = ToolFunctions.gsCharToString("0", 15 - iCNSize - iBNSize) & Right(sCN, iCNSize) & Right(sBN, iBNSize)
                        ' The bank number is padded to 11, so with the 15 digits the check digit makes 27.
                        sRN = ToolFunctions.gsCharToString("0", 11 - Len(sBESR_pc)) & sBESR_pc & sRN
                    End If
            End Select

            ' Drops leading zeros only. An all-zero or empty number becomes an empty string,
            ' because Mid past the end returns "", which differs from "0" and ends the loop.
            If bTrimNulls Then
                Dim s_Rn As String
                iPos = 1
                s_Rn = ""
                Do
                    If Mid(sRN, iPos, 1) <> "0" Then
                        s_Rn = s_Rn & Mid(sRN, iPos)
                        Exit Do
                    End If
                    iPos = iPos + 1
                Loop
                sRN = s_Rn
            End If

            If bWithCheck Then
                sRN = sRN & ToolFunctions.gsGetCheckSum(sRN)
            End If
            If bMakeBlocks Then
                ' Spaces are inserted from the right so that positions not yet visited are not
                ' shifted. A 27-character number splits at 22, 17, 12, 7 and 2, leaving a
                ' two-character first group. A 16-character number leaves a one-character first
                ' group.
                For iPos = Len(sRN) - 5 To 1 Step -5
                    sRN = Left(sRN, iPos) & " " & Mid(sRN, iPos + 1)
                Next
            End If
            Return sRN
    End Function
#End Region

End Class
