/*
 * Nests an enum of three SEPA advice types inside a class extending the shared public enums.
 */
namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
    class PublicEnums : dorrador.Sys.Data.PublicEnums
    {
        public enum wfEnumSEPAAdviceTypes
        {
            CORE,
            B2B,
            COR1
        }
    }
}
