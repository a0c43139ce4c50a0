/*
 * Serves the device master: each device with its state description, customer, location, project,
 * supplier, contract, purchase and guarantee data and audit fields. It also carries any attribute
 * columns defined for the device entity. oGetRecordset assembles columns, tables and sort key and
 * passes them with the filter from sGetClause to gsCreatePagedSQL. sGetClause limits the result to
 * the owner's device permissions, or matches nothing.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Geraete:IDataAccess
    {
        /// <summary>
        /// Entity number that ties both the generated attribute columns and the attribute-value
        /// join to devices; both uses read this one constant, so they stay consistent.
        /// </summary>
        private const int lEntityID = 1400148;

        public Geraete() {sTypeName = "Geraete";}

        #region public
        public override string gsGetSummary()
        {
            return "Gerätestamm";
        }
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Devices;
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

				string sExtendedFields = "";
                // The generated columns are built for the alias av and the prefix "Projekt_". They
                // are appended after the fixed columns in sSQL and match the av join in sTable.
                sExtendedFields = DataAccessMethods.gsGetAttributeColumns(oClientInfo, lEntityID, "Projekt_", "av");
				
				string sSQL = " DeviceID AS PK_GeraeteID,DeviceNumber AS Geratenummer, d.InActive AS Inaktiv," + StringFunctions.vbCrLf() +
                                " ds.StateDesc as Gereatestatus,CustomerID as FK_KundeID,LocationAddressID as FK_StandortadresseID,ProjectID as FK_ProjektID, " + StringFunctions.vbCrLf() +
                                " CustomerProductNumber as ArtikelnummerKunde,CustomerProductName1 as ArtikelbezeichnungKunde,CustomerProductName2 as ArtikelbezeichnungZusatzKunde," + StringFunctions.vbCrLf() +
                                "CustomerProductSerialNumber as ArtikelSeriennummerKunde, " + StringFunctions.vbCrLf() +
                                "SupplierID as FK_LieferantID,MemoText,MaintenanceAgreement as Wartungsvertrag,SalesOrderContractID as FK_VertragID,PurchaseDate as Kaufdatum," + StringFunctions.vbCrLf() +
                                " Guarantee as Garantie, GuaranteeTimeMonth as GarantiezeitInMonaten, ServiceIntervalDays as ServiceintervallInTagen, " + StringFunctions.vbCrLf() +
                                " d.CreationDate as Anlagedatum,d.CreationUser as FK_AnlagebenutzerKurz, " + StringFunctions.vbCrLf() +
                                " d.ChangeDate as Aenderungsdatum,d.ChangeUser as FK_AenderungsbenutzerKurz "
                                + sExtendedFields;
				// Attribute values are LEFT joined on record ID and entity ID together, so only
				// values of this entity match and devices without any values still appear. The
				// state join is also LEFT, so a device without a matching state gets a null
				// status.
				string sTable = " tdDevices d  WITH (NOLOCK)" + StringFunctions.vbCrLf() +
                                " LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON d.DeviceID=av.RecordID and av.EntityID="+lEntityID.ToString() + StringFunctions.vbCrLf() +
                                " LEFT JOIN tdDeviceStates ds  WITH (NOLOCK) ON d.DeviceStateID=ds.StateID ";
                string sSort= " DeviceID";
                
				return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQL, sTable, sClause, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Geraete oGetRecordset", ex);
                return null;
            }
		}
        /// <summary>
        /// Besides Active, a non-empty Owner is required. A null config, an inactive one or an
        /// empty owner gives "1=2", which matches nothing. Otherwise the owner's Devices permission
        /// clause is used, with tdDevices rewritten to the d alias, or an empty clause if none
        /// exists.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause="";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else if (oConnectionConfig.get_bProp("Active") && oConnectionConfig.get_sProp("Owner").Length > 0)
            {
				string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Devices", oConnectionConfig.get_sProp("Owner"));
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause.Replace("tdDevices.","d."));
			}
			else
				sClause = "1=2";

			return sClause;
        }
        #endregion
    }
}
