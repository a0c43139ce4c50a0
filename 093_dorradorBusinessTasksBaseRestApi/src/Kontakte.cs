/*
 * Serves CRM contact entries on addresses, each with its type, result and topic description and,
 * where one exists, the linked visit's next date and duration. The SQL pieces and the filter from
 * sGetClause go to gsCreatePagedSQL, ordered by contact ID.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Kontakte:IDataAccess
    {
      
        public Kontakte() {sTypeName = "Kontakte";}

        #region public
        public override string gsGetSummary()
        {
            return "Kontakteinträge auf Adressen im CRM";
        }
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.CRM;
        }
        #endregion

        #region private
        protected override dorrador.Sys.Data.Recordset oGetRecordset(dorrador.Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            try
            {
				string sClause="";
                if (oQueryParams.bHeaderOnly)
					sClause="1=2";
				else
					sClause = sGetClause(oClientInfo, oConnectionConfig);

				// IsVisit is shown as 'ja' only when it equals -1; any other value, including
				// null, shows as 'nein'.
				string sSQL = "sc.ContactID as PK_KontaktID,sc.AddressID AS FK_AdresseID,ContactDate AS Kontaktdatum,TypeDesc AS Kontaktart,ResultDesc AS Kontaktergebnis,TopicDesc AS Kontaktthema, ContactDesc as Kontaktbezeichnung,UserName AS FK_BenutzerKurz,RepresentativeID AS FK_VertreterID,ContactPartner AS FK_AnsprechpartnerID,ProjectID AS FK_ProjektID,  AccessFlag AS Zugriffskennzeichen,CASE WHEN IsVisit=-1 THEN 'ja' ELSE 'nein' END AS IstBesuch,  v.NextVisitDate AS naechstesBesuchsdatum, v.VisitDuration AS Besuchsdauer,ContactDescText as Kontaktbeschreibung ";
				// The INNER joins drop contacts whose type, result or topic has no matching row.
				// The LEFT join to tdVisits keeps contacts without a visit, leaving the visit
				// columns null.
				string sTable = " tdSalesContacts sc WITH (NOLOCK)  INNER JOIN tdSalesContactTypes sct WITH (NOLOCK) ON sc.ContactType=sct.TypeID  INNER JOIN tdSalesContactResults scr WITH (NOLOCK) ON sc.ContactResult=scr.ResultID  INNER JOIN tdSalesContactTopics scto WITH (NOLOCK) ON sc.ContactTopic=scto.TopicID  LEFT JOIN tdVisits v WITH (NOLOCK) ON sc.ContactID=v.SalesContactID ";
                string sSort= " sc.ContactID";
                
				return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQL, sTable, sClause, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Kontakte oGetRecordset", ex);
                return null;
            }
		}
        /// <summary>
        /// A null or inactive configuration gives "1=2", which matches nothing. Otherwise the
        /// owner's SalesContacts permission clause is used, with its tdSalesContacts prefix
        /// rewritten to the sc alias, or an empty clause if there is none.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause="";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else if (oConnectionConfig.get_bProp("Active"))
            {
				string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesContacts", oConnectionConfig.get_sProp("Owner"));
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause.Replace("tdSalesContacts.", "sc."));
			}
			else
				sClause = "1=2";

			return sClause;
        }
        #endregion
    }
}
