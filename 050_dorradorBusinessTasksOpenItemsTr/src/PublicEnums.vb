''' <summary>
''' The enum set of Sys.Data with the values the DATEV transfer of booking sessions reads:
''' tdBookingSessionPos.TaxType (1 output tax, 2 input tax as the journal holds them, 3 reverse
''' charge), the transfer type of a booking-record transfer (FBOP booking file, dated like the
''' document types 1 and 2).
''' </summary>
Public Class PublicEnums
    Inherits dorrador.Sys.Data.PublicEnums

    Public Enum wfEnumTaxType
        wfTaxTypeReverseCharge = 3
    End Enum

    Public Enum wfEnumTransferAccountingTransferType
        wfTransferAccountingTransferTypeRec = 1
    End Enum
End Class

''' <summary>
''' tdBookingSessionPos.OpenItemType: 1 the position makes an open item, 2 it clears open items
''' (a payment).
''' </summary>
Public Enum wfEnumOpenItemType
    wfOpenItemTypeOpenItem = 1
    wfOpenItemTypeAutomatic = 2
End Enum
