using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// The numbers of base data records (customer, address, lead numbers ...) as
    /// tdBaseNumberFormats describes them per entity: NumberPrefix, NumberDigits, Numeric.
    /// </summary>
    public class BaseNumberFormat
    {
        private static Recordset mrsFormat(ClientInfo oClientInfo, string sEntity)
        {
            return DataMethods.grsGetDBRecordsetCachePQ(oClientInfo, "NumberPrefix,NumberDigits,Numeric", "tdBaseNumberFormats", "EntityName=@EntityName",
                new QueryParams("EntityName", sEntity ?? ""));
        }

        /// <summary>
        /// The next number of the entity (counted in tsRecordIDs as "BaseNumber_" + entity),
        /// NumberDigits wide. sFormat "*" gives prefix + number; in any other format the "*" is
        /// replaced by the number, e.g. "WS-*" gives "WS-00042".
        /// </summary>
        public static string gsFormatBaseNumberNew(ClientInfo oClientInfo, string sFormat, string sEntity)
        {
            Recordset rs = mrsFormat(oClientInfo, sEntity);
            int lDigits = rs.EOF ? 0 : rs["NumberDigits"].lValue;
            string sNumber = RecordID.glGetNextRecordID(oClientInfo, "BaseNumber_" + sEntity).ToString().PadLeft(lDigits, '0');
            if (string.IsNullOrEmpty(sFormat) || sFormat == "*") return (rs.EOF ? "" : rs["NumberPrefix"].sValue) + sNumber;
            return sFormat.Replace("*", sNumber);
        }

        /// <summary>
        /// A number as entered for a search: for a numeric format, digits alone get the prefix
        /// and the leading zeros ("42" gives "K00042"); anything else stays as entered.
        /// </summary>
        public static string gsFormatBaseNumberSearch(ClientInfo oClientInfo, string sValue, string sEntity)
        {
            Recordset rs = mrsFormat(oClientInfo, sEntity);
            if (rs.EOF || !rs["Numeric"].bValue || string.IsNullOrEmpty(sValue)) return sValue;
            foreach (char c in sValue) if (!char.IsDigit(c)) return sValue;
            return rs["NumberPrefix"].sValue + sValue.PadLeft(rs["NumberDigits"].lValue, '0');
        }

        /// <summary>
        /// A date as entered in short forms ("150324", "-2" days, "31.4"), as
        /// DataTypeFunctions.gdtCalcDate reads them.
        /// </summary>
        public static DateTime gdtCalcDateEx(ClientInfo oClientInfo, string sDate)
        {
            return DataTypeFunctions.gdtCalcDate(sDate);
        }
    }
}
