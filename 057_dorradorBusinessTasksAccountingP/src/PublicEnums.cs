namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
    class PublicEnums
    {
        public enum wfEnumSEPAAdviceTypes
        {
            CORE,
            B2B,
            COR1
        }
    }
}
