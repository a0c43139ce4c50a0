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
            oParams.AddParamDate("RequestDate", DateTime.Now);
            oParams.AddParamString("RequestMethod", sMethod);
            oParams.AddParamString("RecordNumber", sRecordNumber);
            oParams.AddParamInt("EntityID", lEntityID);
            oParams.AddParamString("RequestData", sData);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBusinessLinkRequestJournal (RequestID,RequestDate,RequestMethod,RecordNumber,EntityID,RequestData,RecordID,Result) " +
                "VALUES (@RequestID,@RequestDate,@RequestMethod,@RecordNumber,@EntityID,@RequestData,0,0)", oParams);
            return lRequestID;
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
