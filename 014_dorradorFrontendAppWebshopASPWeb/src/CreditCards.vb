''' <summary>
''' The check of a credit card number by its card's check type (tdCreditCards.CheckType).
''' </summary>
Public Module CreditCards

    Public Enum wfEnumCreditCardTypes
        none = 0
        ''' <summary>The number's check digit follows the Luhn (modulus 10) rule.</summary>
        wfCreditCardLuhn = 1
    End Enum

    ''' <summary>
    ''' Whether the number (blanks and dashes ignored) passes the check of its type; a type
    ''' without a check takes any number.
    ''' </summary>
    Public Function gbCheckCreditCardNumber(ByVal oClientInfo As ClientInfo, ByVal sNumber As String, ByVal eType As wfEnumCreditCardTypes) As Boolean
        Dim sDigits As String = sNumber.Replace(" ", "").Replace("-", "")
        Dim lSum As Integer = 0
        If eType = wfEnumCreditCardTypes.none Then Return True
        If sDigits = "" Or Not sDigits.All(AddressOf Char.IsDigit) Then Return False
        For i As Integer = 0 To sDigits.Length - 1
            Dim lDigit As Integer = AscW(sDigits(sDigits.Length - 1 - i)) - AscW("0"c)
            If i Mod 2 = 1 Then lDigit = lDigit * 2 - If(lDigit > 4, 9, 0)
            lSum += lDigit
        Next
        Return lSum Mod 10 = 0
    End Function

End Module
