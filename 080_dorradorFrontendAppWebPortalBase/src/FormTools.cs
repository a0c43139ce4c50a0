using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Elements.Forms
{
    /// <summary>The values of a portal form: the fields the visitor posted.</summary>
    public class FormTools
    {
        public static string gsGetFormDataValue(PortalInfo oPortalInfo, string sField)
        {
            bool bSet = false;
            return gsGetFormDataValue(oPortalInfo, sField, ref bSet);
        }

        public static string gsGetFormDataValue(PortalInfo oPortalInfo, string sField, ref bool bSet)
        {
            string sValue = oPortalInfo.oRequest.Form[sField];
            bSet = sValue != null;
            return sValue ?? "";
        }

        /// <summary>
        /// Loads the record of a form's data source (the table it names) that the clause selects
        /// into the session's form values (WebPortal/Form/CurrentDynValues), which the form's
        /// fields are drawn from; false when there is none.
        /// </summary>
        public static bool gbGetDataSourceRecord(PortalInfo oPortalInfo, string sDataSource, int lElementID, string sFields, string sClause)
        {
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            Recordset rs = string.IsNullOrEmpty(sDataSource) ? null :
                DataMethods.grsGetDBRecordset(oClientInfo, string.IsNullOrEmpty(sFields) ? "*" : sFields, sDataSource, sClause);
            var oValues = new DynamicObject();
            bool bFound = rs != null && !rs.EOF && DynamicObjectTools.gbInit(oValues, rs);
            oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentDynValues", bFound ? oValues : null);
            return bFound;
        }
    }
}
