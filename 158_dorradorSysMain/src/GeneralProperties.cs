/*
 * Reads and writes named program options per division and fiscal year, keeps long texts in a
 * separate memo table, and reads program constants from the system data source. All option reads
 * go through gvntGetGeneralProperty, which the typed getters convert. The Cache getters hold the
 * value of division 0 and year 0 in the session cache under the option name. Each option write or
 * clear drops that cached copy first, so the next cached read goes back to the table. Writes
 * update the keyed row when it exists and insert it otherwise.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Program options kept in tdGeneralProperties (PropertyName, DivisionNr, FiscalYear,
    /// PropertyValue): one row per name, division (0 = all) and fiscal year (0 = all).
    /// </summary>
    public class GeneralProperties
    {
        private const string msTable = "tdGeneralProperties";

        /// <summary>
        /// Builds the three key parameters whose names msKeyClause refers to; get, set and clear
        /// all find a row through this pair.
        /// </summary>
        private static QueryParams moKey(string sName, int lDivision, int lYear)
        {
            QueryParams oParams = new QueryParams("PropertyName", sName);
            oParams.AddParam("DivisionNr", lDivision);
            oParams.AddParam("FiscalYear", lYear);
            return oParams;
        }

        private const string msKeyClause = "PropertyName=@PropertyName AND DivisionNr=@DivisionNr AND FiscalYear=@FiscalYear";

        /// <summary>
        /// vntYear is the fiscal year, or the level (Data.PublicEnums.wfConvLevel): DivisionConvLevel
        /// reads the division's row (fiscal year 0), where the division has none the row for all
        /// divisions.
        /// </summary>
        public static object gvntGetGeneralProperty(ClientInfo oClientInfo, string sName, object vntDefault = null, int lDivision = 0, object vntYear = null)
        {
            // Any wfConvLevel value, not only DivisionConvLevel, takes the fallback path below,
            // while every other vntYear is converted to a number and read with exactly that key.
            // The calls below pass no year, so they take this direct read and the recursion stops
            // after one level.
            if (!(vntYear is Data.PublicEnums.wfConvLevel))
                return DataMethods.gvntGetDBValuePQ(oClientInfo, "PropertyValue", msTable, msKeyClause, moKey(sName, lDivision, DataTypeFunctions.glCInt(vntYear)), vntDefault);
            // A missing row reads as DBNull.
            object vntValue = gvntGetGeneralProperty(oClientInfo, sName, null, lDivision);
            // Division 0 was read already, so the fallback runs only for another division: for
            // division 3 without a row (name, 3, 0) the row (name, 0, 0) is read, and when that is
            // missing too vntDefault is returned.
            if ((vntValue == null || vntValue is System.DBNull) && lDivision != 0) vntValue = gvntGetGeneralProperty(oClientInfo, sName);
            return vntValue == null || vntValue is System.DBNull ? vntDefault : vntValue;
        }

        public static string gsGetGeneralProperty(ClientInfo oClientInfo, string sName, string sDefault = "", int lDivision = 0, object vntYear = null)
        {
            // A null sDefault becomes an empty string before the read, so a missing row gives ""
            // rather than a converted null.
            return DataTypeFunctions.gsCStr(gvntGetGeneralProperty(oClientInfo, sName, sDefault ?? "", lDivision, vntYear));
        }

        public static int glGetGeneralProperty(ClientInfo oClientInfo, string sName, int? lDefault = null, int lDivision = 0, object vntYear = null)
        {
            // Without lDefault a missing row yields 0.
            return DataTypeFunctions.glCInt(gvntGetGeneralProperty(oClientInfo, sName, lDefault ?? 0, lDivision, vntYear));
        }

        public static bool gbGetGeneralProperty(ClientInfo oClientInfo, string sName, bool bDefault = false, int lDivision = 0, object vntYear = null)
        {
            return DataTypeFunctions.gbCBool(gvntGetGeneralProperty(oClientInfo, sName, bDefault, lDivision, vntYear));
        }

        /// <summary>
        /// The value of the division; where the division has no row, the value for all divisions.
        /// </summary>
        public static string gsGetGeneralPropertyDefault(ClientInfo oClientInfo, string sName, string sDefault, int lDivision)
        {
            // Null is passed as default so that a missing row comes back as null, which is how
            // sDefault gets chosen; a stored empty text returns "" instead of sDefault.
            object vntValue = gvntGetGeneralProperty(oClientInfo, sName, null, lDivision, Data.PublicEnums.wfConvLevel.DivisionConvLevel);
            return vntValue == null ? sDefault : DataTypeFunctions.gsCStr(vntValue);
        }

        /// <summary>
        /// Read once per session (division and year 0), then served from the session cache.
        /// </summary>
        private static object mvntGetCache(ClientInfo oClientInfo, string sName, object vntDefault)
        {
            // The cache is keyed by name alone, so it only holds division 0, year 0. When the row
            // is missing, the first caller's default is stored, and later calls for that name
            // receive it whatever default they pass.
            if (oClientInfo.oSessionCache.gbExistsValue("GeneralProperties", "Value", sName))
                return oClientInfo.oSessionCache.gvntGetValue("GeneralProperties", "Value", sName, vntDefault);
            object vntValue = gvntGetGeneralProperty(oClientInfo, sName, vntDefault);
            oClientInfo.oSessionCache.gbSetValue("GeneralProperties", "Value", sName, vntValue);
            return vntValue;
        }

        public static bool gbGetGeneralPropertyCache(ClientInfo oClientInfo, string sName, bool bDefault = false)
        {
            return DataTypeFunctions.gbCBool(mvntGetCache(oClientInfo, sName, bDefault));
        }

        public static int glGetGeneralPropertyCache(ClientInfo oClientInfo, string sName, int lDefault = 0)
        {
            return DataTypeFunctions.glCInt(mvntGetCache(oClientInfo, sName, lDefault));
        }

        public static string gsGetGeneralPropertyCache(ClientInfo oClientInfo, string sName, string sDefault = "")
        {
            return DataTypeFunctions.gsCStr(mvntGetCache(oClientInfo, sName, sDefault));
        }

        /// <summary>
        /// Writes the value, inserting the row when there is none, and drops the session copy.
        /// </summary>
        public static bool gbSetGeneralProperty(ClientInfo oClientInfo, string sName, object vntValue, int lDivision = 0, int lYear = 0)
        {
            return mbSet(oClientInfo, sName, "PropertyValue", DataTypeFunctions.gsCStr(vntValue), lDivision, lYear);
        }

        public static bool gbClearGeneralProperty(ClientInfo oClientInfo, string sName, int lDivision = 0, int lYear = 0)
        {
            oClientInfo.oSessionCache.gbClearValue("GeneralProperties", "Value", sName);
            // A delete that matches no row still returns true, as a count of 0 passes the test.
            return DataMethods2.glDBDeletePQ(oClientInfo, msTable, msKeyClause, moKey(sName, lDivision, lYear)) >= 0;
        }

        // Long texts stand in tdGeneralPropertiesMemo (PropertyName, PropertyMemo), where the callers read them.
        public static string gsGetGeneralPropertyMemo(ClientInfo oClientInfo, string sName, string sDefault = "")
        {
            return DataMethods.gsGetDBValuePQ(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=@PropertyName", new QueryParams("PropertyName", sName), sDefault);
        }

        public static bool gbSetGeneralPropertyMemo(ClientInfo oClientInfo, string sName, string sText)
        {
            QueryParams oParams = new QueryParams("PropertyName", sName);
            oParams.AddParam("Value", sText ?? "");
            if (DataMethods.gbDBExistsPQ(oClientInfo, "PropertyName", "tdGeneralPropertiesMemo", "PropertyName=@PropertyName", oParams))
                return DataMethods2.glDBUpdatePQ(oClientInfo, "tdGeneralPropertiesMemo", "PropertyMemo=@Value", "PropertyName=@PropertyName", oParams) == 1;
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdGeneralPropertiesMemo (PropertyName,PropertyMemo) VALUES(@PropertyName,@Value)", oParams) == 1;
        }

        /// <summary>
        /// A constant of the program (e.g. "PeriodNames", the month names separated by ";") from
        /// tsSysConstants.
        /// </summary>
        public static object gvntGetSysConstant(ClientInfo oClientInfo, string sName, object vntDefault)
        {
            // Unlike the other reads here, this one names the system data source explicitly.
            return DataMethods.gvntGetDBValuePQ(oClientInfo, "ConstantValue", "tsSysConstants", "ConstantName=@ConstantName",
                new QueryParams("ConstantName", sName), vntDefault, Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        }

        private static bool mbSet(ClientInfo oClientInfo, string sName, string sColumn, string sValue, int lDivision, int lYear)
        {
            oClientInfo.oSessionCache.gbClearValue("GeneralProperties", "Value", sName);
            QueryParams oParams = moKey(sName, lDivision, lYear);
            oParams.AddParam("Value", sValue ?? "");
            if (DataMethods.gbDBExistsPQ(oClientInfo, "PropertyName", msTable, msKeyClause, oParams))
                return DataMethods2.glDBUpdatePQ(oClientInfo, msTable, sColumn + "=@Value", msKeyClause, oParams) == 1;
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO " + msTable + "(PropertyName,DivisionNr,FiscalYear," + sColumn +
                ") VALUES(@PropertyName,@DivisionNr,@FiscalYear,@Value)", oParams) == 1;
        }
    }
}
