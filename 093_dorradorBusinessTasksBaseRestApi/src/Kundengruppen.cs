/*
 * Lists customer groups as a paged recordset, each with its name, description, tree code and the
 * descriptions of its first and second level ancestors. The ancestors are found by joining the
 * same table twice on prefixes of the tree code, cut at five and ten characters. sGetClause only
 * gates access: a missing or inactive config gives 1=2, while an active one adds no filter.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Kundengruppen : IDataAccess
    {
        public Kundengruppen()
        {
            sTypeName = "Kundengruppen";
        }

        public override string gsGetSummary()
        {
            return "";
        }

        public override wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return wfEnumConnectionDataTypes.Customers;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sColumns = " cg.CustomerGroupName AS PK_KundengruppeKurz,cg.CustomerGroupDesc AS KundengruppeBeschreibung,cg.CustomerGroupTree AS KundengruppeBaum " +
                    ", cgMain.CustomerGroupDesc as KundengruppeErsteEbene,cgSub1.CustomerGroupDesc as KundengruppeZweiteEbene";


                // cgMain matches the group whose whole tree code equals the first five characters,
                // and cgSub1 the one equal to the first ten. For the code AAAAABBBBBCCCCC these
                // are AAAAA and AAAAABBBBB. A first-level code AAAAA finds itself as cgMain, while
                // cgSub1 stays NULL because the length check of 10 fails.
                string sTables = "tdCustomerGroups cg  WITH (NOLOCK) " + vbCrLf() +
                      " LEFT JOIN tdCustomerGroups cgMain WITH (NOLOCK) ON LEFT(cg.CustomerGroupTree,5)=cgmain.CustomerGroupTree AND LEN(ISNULL(cgMain.CustomerGroupTree,''))=5 " + vbCrLf() +
                       " LEFT JOIN tdCustomerGroups cgSub1 WITH (NOLOCK) ON LEFT(cg.CustomerGroupTree,10)=cgSub1.CustomerGroupTree AND LEN(ISNULL(cgSub1.CustomerGroupTree,''))=10 " + vbCrLf();

                // Tree code plus name form the key passed to the paging SQL.
                string sPrimaryKey = " cg.CustomerGroupTree,cg.CustomerGroupName";
                Recordset oRecordset = grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sPrimaryKey, oQueryParams));

                return oRecordset;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("API", "Kundengruppen oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                // An active config passes the empty clause on, so every customer group is
                // returned.
                if (oConnectionConfig.get_bProp("Active"))
                {

                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }
}
