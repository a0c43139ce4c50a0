/*
 * Declares a fixed set of named setting keys as one enum with no explicit values.
 */
namespace dorrador.BusinessTasks.Sales.POS
{
    public enum MainConfigSettings
    {
        /// <summary>
        /// Members number from 0 in declaration order, so DefaultCustomerID is 0 and
        /// TelSearchAPIKey is 15; inserting or reordering members shifts every later value.
        /// </summary>
        DefaultCustomerID,
        TemplateCustomerID,
        OrderType,
        OrderTypeCancel,
        OrderTypeInvoice,
        OrderTypeCancelInvoice,
        DiscountID,
        CustomerCreationFastMode,
        PaymentConditionIDInvoice,
        BookingJournalID_Completion,
        BookingTemplateID_PayingIn,
        BookingTemplateID_PayingOut,
        BookingTemplateID_Abschoepfung,
        BookingTemplateID_DifferenceIn,
        BookingTemplateID_DifferenceOut,
        TelSearchAPIKey
    }
}
