using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Who calls through the business link (tdBusinessLinkPasswords.EntityID, the caller type):
    /// 0 organisation, 100 customer, 110 supplier, 120 applicant, 130 employee, as the entry
    /// (075 BusinessLinkMethods) names them; 140 partner is chosen.
    /// </summary>
    public enum wfEnumEntityTypes
    {
        Organisation = 0,
        Customers = 100,
        Suppliers = 110,
        Applicants = 120,
        Employees = 130,
        Partners = 140
    }

    /// <summary>
    /// The business link's request journal (tdBusinessLinkRequestJournal): every call of a partner
    /// system with its method, caller and data, and what became of it (the caller's record, the
    /// result: 0 failed, 2 accepted, -1 done; a message).
    /// </summary>
    public class BusinessLinks
    {
        /// <summary>Journals a call; its RequestID.</summary>
        public static int glWriteRequestJournal(ClientInfo oClientInfo, string sMethod, string sRecordNumber, int lEntityID, string sData)
        {
            int lRequestID = RecordID.glGetNextRecordID(oClientInfo, "tdBusinessLinkRequestJournal");
            var oParams = new QueryParams("RequestID", lRequestID);
            oParams.AddParamDateTime("RequestDate", DateTime.Now);
            oParams.AddParamString("RequestMethod", sMethod);
            oParams.AddParamString("RecordNumber", sRecordNumber);
            oParams.AddParamInt("EntityID", lEntityID);
            oParams.AddParamString("RequestData", sData);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBusinessLinkRequestJournal (RequestID,RequestDate,RequestMethod,RecordNumber,EntityID,RequestData,RecordID,Result) " +
                "VALUES (@RequestID,@RequestDate,@RequestMethod,@RecordNumber,@EntityID,@RequestData,0,0)", oParams);
            return lRequestID;
        }

        /// <summary>
        /// Calls sMethod with sParams in a supplier's system through the business link: the link
        /// of the supplier (its tdBusinessLinkPasswords row: OutURL, the access area, our number
        /// there and the password it expects) gets the call as a form post (AccessArea,
        /// CallerNumber, CallerType 100 as its customer, Password, Method, Params, RecordID),
        /// waiting lTimeout milliseconds; sResult is its answer. False when the supplier has no
        /// link, the call fails or the far side refuses it (sResult then says why).
        /// </summary>
        public static bool gbSendSupplierMethod(ClientInfo oClientInfo, int lSupplierID, string sMethod, string sParams, int lRecordID, int lTimeout, ref string sResult)
        {
            var oParams = new QueryParams("RecordID", lSupplierID);
            oParams.AddParamInt("EntityID", (int)wfEnumEntityTypes.Suppliers);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "OutURL,OutAccessArea,OutCallerNumber,OutPassword", "tdBusinessLinkPasswords",
                "RecordID=@RecordID AND EntityID=@EntityID", oParams, "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rs.EOF || rs["OutURL"].sValue == "")
            {
                sResult = Dictionary.gsTranslate(oClientInfo, "Für diesen Lieferanten ist kein Business-Link eingerichtet.");
                return false;
            }
            string sForm = "AccessArea=" + Uri.EscapeDataString(rs["OutAccessArea"].sValue) + "&CallerNumber=" + Uri.EscapeDataString(rs["OutCallerNumber"].sValue) +
                "&CallerType=" + (int)wfEnumEntityTypes.Customers + "&Password=" + Uri.EscapeDataString(rs["OutPassword"].sValue) +
                "&Method=" + Uri.EscapeDataString(sMethod) + "&Params=" + Uri.EscapeDataString(sParams ?? "") + "&RecordID=" + lRecordID;
            try
            {
                var oRequest = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(rs["OutURL"].sValue);
                oRequest.Method = "POST";
                oRequest.ContentType = "application/x-www-form-urlencoded";
                if (lTimeout > 0) oRequest.Timeout = lTimeout;
                byte[] abBody = System.Text.Encoding.UTF8.GetBytes(sForm);
                using (var oStream = oRequest.GetRequestStream()) oStream.Write(abBody, 0, abBody.Length);
                System.Net.WebResponse oResponse;
                bool bOK = true;
                try { oResponse = oRequest.GetResponse(); }
                catch (System.Net.WebException ex) when (ex.Response != null) { oResponse = ex.Response; bOK = false; }
                using (oResponse)
                using (var oReader = new System.IO.StreamReader(oResponse.GetResponseStream(), System.Text.Encoding.UTF8)) sResult = oReader.ReadToEnd();
                return bOK;
            }
            catch (Exception ex)
            {
                sResult = ex.Message;
                return false;
            }
        }

        /// <summary>Sets one column of a journalled call: Message (text), RecordID or Result (numbers).</summary>
        public static bool gbUpdateRequestJournal(ClientInfo oClientInfo, int lRequestID, string sField, string sValue)
        {
            var oParams = new QueryParams("RequestID", lRequestID);
            if (sField == "Message") oParams.AddParamString("Value", sValue);
            else oParams.AddParamInt("Value", DataTypeFunctions.glCInt(sValue));
            return DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdBusinessLinkRequestJournal SET " + sField + "=@Value WHERE RequestID=@RequestID", oParams) == 1;
        }
    }
}
