''' <summary>
''' Holds one tax key with its tax amount and price. Nothing here computes or checks the values.
''' </summary>
Public Class ASPWebShopTax
	Public lTaxKey As Integer
	Public cTax As Decimal
	Public cPrice As Decimal
End Class
