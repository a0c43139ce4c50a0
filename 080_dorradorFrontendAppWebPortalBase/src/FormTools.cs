using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Elements.Forms
{
    /// <summary>
    /// The values of a portal form: the fields the visitor posted, else the form's current values
    /// (WebPortal/Form/CurrentDynValues) or record (WebPortal/Form/CurrentRecord) that the form element
    /// put into the session before its fields draw.
    /// </summary>
    public class FormTools
    {
        public static string gsGetFormDataValue(PortalInfo oPortalInfo, string sField)
        {
            bool bNoValue = false;
            return gsGetFormDataValue(oPortalInfo, sField, ref bNoValue);
        }

        /// <summary>bNoValue: set when neither the form nor the current values or record hold the field.</summary>
        public static string gsGetFormDataValue(PortalInfo oPortalInfo, string sField, ref bool bNoValue)
        {
            string sValue = oPortalInfo.oRequest.Form[sField];
            SessionCache oCache = oPortalInfo.oClientInfo.oSessionCache;
            var oValues = oCache.gvntGetValue("WebPortal", "Form", "CurrentDynValues", null) as DynamicObject;
            if (sValue == null && oValues != null && oValues.bPropExists(sField)) sValue = oValues.get_sProp(sField, "");
            var rs = oCache.gvntGetValue("WebPortal", "Form", "CurrentRecord", null) as Recordset;
            if (sValue == null && rs != null && !rs.EOF && rs.Fields.get_bItemExists(sField)) sValue = rs[sField].sValue;
            bNoValue = sValue == null;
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
