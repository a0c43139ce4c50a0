''' <summary>The kind of price or discount a variant price list belongs to (the dialog types 1 to 5).</summary>
Public Enum wfEnumBasesystemTypes
    wfPriceListPrice = 1
    wfDiscountListDiscount = 1
    wfSupplierPrice = 2
    wfCustomerSpecialPrice = 3
    wfProjectPrice = 4
    wfSupplierProjectPrice = 5
End Enum

''' <summary>The value type of a product dimension (tdProductDimensions.ValueType); 0 is free text.</summary>
Public Enum wfValueTypes
    TextValue = 0
    IntegerValue = 1
    DecimalValue = 2
    DateValue = 3
End Enum
