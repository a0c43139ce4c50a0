/*
 * Returns one tdStockSessionPos row, chosen by the PosID query parameter and converted to XML by
 * DataTools.gsRecord2Xml, or an empty string if the database or conversion call throws.
 */
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ASPStockInfo
{
    public class StockSessionPos
    {
        
        //===============================================================================
        public static string gsXMLSessionPos(ClientInfo oClientInfo, HttpRequest oRequest)
        {
            string s;
            int lPosID = 0;
            // A PosID that fails to convert leaves lPosID at 0, and the query still runs with that
            // value.
            try
            {
                lPosID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oRequest.QueryString["PosID"]);
            }
            catch { }

            try
            {
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*",
                    "tdStockSessionPos", "PosID=" + lPosID,
                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                s = DataTools.gsRecord2Xml(rs);

                return s;

            }
            catch
            {
                return "";
            }

        }

    }
}
