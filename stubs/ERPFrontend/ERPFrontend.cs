// Stands for the ERP frontend connector (dorrador.BusinessTasks.ERPFrontend, not among the parts),
// which the web shop calls to exchange customers, products and orders with a separately run ERP:
// only the called members. Whether the shop uses it is the general property the caller names; with
// no ERP to reach, every exchange reports an error and returns false.
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.ERPFrontend
{
    public class Tools
    {
        public static bool gbERPOption(ClientInfo oClientInfo, string sOption)
        {
            return GeneralProperties.gbGetGeneralProperty(oClientInfo, sOption, false);
        }
    }

    public class MainMethods
    {
        static bool mbNoERP(ClientInfo oClientInfo)
        {
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es ist kein ERP angebunden."));
            return false;
        }

        public static bool gbRefreshCustomer(ClientInfo oClientInfo, int lCustomerID, string sCustomerNumber) { return mbNoERP(oClientInfo); }
        public static bool gbRefreshRepresentative(ClientInfo oClientInfo, int lRepresentativeID, string sCustomerNumber) { return mbNoERP(oClientInfo); }
        public static bool gbInsertOrder(ClientInfo oClientInfo, int lOrderID) { return mbNoERP(oClientInfo); }
        public static bool gbRefreshProduct(ClientInfo oClientInfo, int lProductID) { return mbNoERP(oClientInfo); }
        public static bool gbGetProductStock(ClientInfo oClientInfo, int lProductID, string sOption = "") { return mbNoERP(oClientInfo); }
        public static bool gbGetProductDocumentsOption(ClientInfo oClientInfo, int lProductID, string sOption = "", bool bDocuments = false, bool bAvailability = false,
            bool bComplete = false, bool bRefresh = false, bool bDetail = false) { return mbNoERP(oClientInfo); }
    }
}
