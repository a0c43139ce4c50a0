/*
 * Returns every column of one tdStockSessions row, chosen by the SessionID query parameter, as
 * child elements of Values/Session. The ReadOnly column is overridden for callers from another
 * division, and a missing row or any exception gives an empty string.
 */
using System;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ASPStockInfo
{
    public class StockInfoSession
    {
        //===============================================================================
        public static string gsXMLSessionInfo(ClientInfo oClientInfo, HttpRequest oRequest)
        {
            try
            {
                string s;
                int i;
                int lSessionID;
                Recordset oRs;
    			
                //Session-ID
                lSessionID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oRequest.QueryString["SessionID"]);
    			
				// i holds the session's own division number, which is compared below against the
				// caller's division.
				i = DataMethods.glGetDBValue(oClientInfo, "DivisionNR", "tdStockSessions",
                    "SessionID=" + lSessionID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
    			
                //Session-Info lesen
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockSessions", 
                    "SessionID=" + lSessionID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                
                if (oRs.EOF) return "";


                //XML-String bilden
                s = "<Values>";
                
                //=====================================================
                s += "<Session>";
                foreach (Field oField in oRs.Fields)
                {
					// Element names come straight from the column names, so the XML shape follows
					// the table's columns.
					s = s +  "<" + oField.Name + ">";
					
					if (oField.Name == "ReadOnly")
					{
						// A caller whose division differs from the session's always sees ReadOnly
						// as -1, for example a caller in division 2 viewing a division 5 session.
						// Otherwise the stored value is passed through.
						if (oClientInfo.oClientProperties.lDivisionNr != i)				
							s += "-1";
						else
							s += oField.sValue;
					}			
					else
						s += XmlFunctions.gsXMLEncodeEx(oField.sValue);
                                
					s = s + "</" + oField.Name + ">";					
                }
                s +="</Session>";
                //=====================================================

                s += "</Values>";  
                
                return s;

            }
            catch
            {
                return "";
            }

        }
    }
}
