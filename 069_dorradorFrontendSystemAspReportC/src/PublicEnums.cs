using SalesPosTypes = dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes;
using SalesPosDiscountType = dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosDiscountType;

namespace dorrador.FrontendSystem.AspReportCustomFields
{
    /// <summary>
    /// The enumerations the custom fields read under names declared in none of the parts, on the
    /// values of the sales order (144) and the SmartReport (071); the data sources are those of
    /// Sys.Data. Taxation: 0 domestic, 1 to 3 the EU/non-EU cases; tax calculation 1 is inclusive.
    /// </summary>
    public class PublicEnums : dorrador.Sys.Data.PublicEnums
    {
        public enum wfEnumPosTypes
        {
            wfPOT_ArticlePos = SalesPosTypes.wfSalesPosTypeProduct,
            wfPOT_FreePos = SalesPosTypes.wfSalesPosTypeManual,
            wfPOT_ArticlePackage = SalesPosTypes.wfSalesPosTypeAlternative,
            wfPOT_TextPos = SalesPosTypes.wfSalesPosTypeText,
            wfPOT_ExtPos = SalesPosTypes.wfSalesPosTypeAdditional
        }

        public enum wfEnumPosExtType
        {
            wfPEXT_CHARGE_P = SalesPosDiscountType.wfSalesPosDiscountTypeExtraCharge
        }

        public enum wfEnuTaxTypTaxation
        {
            wfTTG_TaxationEU_EU = 1,
            wfTTG_TaxationNonEU_EU = 2,
            wfTTG_TaxationEU_NonEU = 3
        }

        public enum wfEnuTaxTypTaxCalculation
        {
            wfTTG_TaxINCL = 1
        }

        public enum wfEnumReportDataSourceTypes
        {
            rdsttSp = dorrador.FrontendSystem.AspReports.wfReportDataSourceTypes.SQLDataSource
        }
    }
}
