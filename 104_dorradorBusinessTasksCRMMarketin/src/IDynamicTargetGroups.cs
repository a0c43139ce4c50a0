/*
 * Declares the operations on a dynamic target group, picked by integer ID for a given client. It
 * can be read as a string or a Recordset, a named configuration can be fetched, and an XML update
 * reports success as a bool.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public interface IDynamicTargetGroups
    {
        string gsGetDynamicTargetGroup(ClientInfo oClientInfo,
                                     int lTargetGroupID);
        Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo
                                                , int lTargetGroupID);
        string gsGetConfig(ClientInfo oClientInfo,
                                     int lTargetGroupID,
                                     string sDynamicGroupName);


        bool gbUpdate(ClientInfo oClientInfo, string sXML,
                                                int lTargetGroupID,
                                                string sDynamicGroupName);
    }


}
