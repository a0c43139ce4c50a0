/*
 * Serves support cases as a read-only service data source. oGetRecordset builds a select list, a
 * FROM part with lookup joins and an ordering. It hands these, together with the filter from
 * sGetClause, to the inherited gsCreatePagedSQL, and DataMethods.grsGetDBRecordsetDirect runs the
 * resulting SQL. Every lookup is a LEFT JOIN, so a case with an unmatched state, category,
 * priority or other code still appears, with NULL in that column. Beyond the activation check, no
 * row filter of its own is applied.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;




namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Supportfaelle : IDataAccess
    {
    /// <summary>
    /// Entity number of support cases in the attribute tables. It both selects the attribute
    /// columns in gsGetAttributeColumns and restricts the av join, so the two uses share this one
    /// value and read attributes of the same entity.
    /// </summary>
    private const int lEntityID = 7600;
    public Supportfaelle()
    {
      sTypeName = "Supportfaelle";
    }

    public override string gsGetSummary()
    {
      return "alle Supportfälle";
    }

    public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
    {
      return DataAccessMethods.wfEnumConnectionDataTypes.Service;
    }

    protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
    {
      try
      {
        string sSqlClause = "";
        // A header-only request gets the always-false predicate 1=2, so the query yields the
        // column layout without rows and sGetClause is not consulted.
        if (oQueryParams.bHeaderOnly)
          sSqlClause = "1=2";
        else
          sSqlClause = sGetClause(oClientInfo, oConnectionConfig);

        string sAttributeColumns = "";
        // Attribute columns are prefixed Supportfall_ and qualified with the alias av, which must
        // match the alias given to tdAttributeValues in the FROM part below.
        sAttributeColumns = DataAccessMethods.gsGetAttributeColumns(oClientInfo, lEntityID, "Supportfall_", "av");
        string sSqlL;
        string sSqlF;
        string sSqlO;
        sSqlL = " CaseID AS PK_FallID,CaseNumber AS Supportfallnummer,sc.CreationDate as Anlagedatum,CaseDesc AS Kurzbeschreibung,AddressID AS FK_AdresseID,ContactID AS FK_AnsprechpartnerID,scs.CaseStateDesc as Status,TakingUser AS FK_AufgenommenDurchBenutzerKurz,HandlingUser AS FK_BearbeiterBenutzerKurz,ProductID AS FK_ArtikelID,ProjectID AS FK_ProjektID,scat1.CategoryDesc AS Kategorie1,sCat2.CategoryDesc AS Kategorie2,scat3.CategoryDesc AS Kategorie3,sPrio.PriorityDesc AS Prioritaet,SupplierID AS FK_LieferantID,ReferenceAddressID AS FK_ReferenzAdresseID,DueDate AS Faelligkeitsdatum,CompletedDate AS GeschlossenAm,sDep.DepartmentDesc AS Abteilung,sSrc.SourceDesc AS Herkunft,sCompSign.SignDesc AS Abschlusskennzeichen,sComType.TypeDesc AS Abschlusstyp,IsActive AS Aktiv,sCustState.StateDesc AS Kundenstatus " + sAttributeColumns;

        // The category table is joined three times, each join limited to CategoryType 1, 2 or 3,
        // so Kategorie1 to Kategorie3 only show a description from the matching category level.
        sSqlF = " tdSupportCases sc  WITH (NOLOCK)  " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON sc.CaseID=av.RecordID and av.EntityID=" + lEntityID + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCaseStates AS scs WITH (NOLOCK)  ON sc.CaseState=scs.CaseStateID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCategories AS sCat1 WITH (NOLOCK)  ON sc.Category1=sCat1.CategoryID AND sCat1.CategoryType=1 " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCategories AS sCat2 WITH (NOLOCK)  ON sc.Category2=sCat2.CategoryID AND sCat2.CategoryType=2 " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCategories AS sCat3 WITH (NOLOCK)  ON sc.Category3=sCat3.CategoryID AND sCat3.CategoryType=3 " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCasePriorities AS sPrio WITH (NOLOCK)  ON sc.CasePriority=sPrio.PriorityID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportDepartments AS sDep WITH (NOLOCK)  ON sc.SupportDepartment=sDep.DepartmentID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportSources AS sSrc WITH (NOLOCK)  ON sc.SupportSource=sSrc.SourceID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCaseCompletedSigns AS sCompSign WITH (NOLOCK)  ON sc.CompletedSign=sCompSign.SignID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCaseCompletedTypes AS sComType WITH (NOLOCK)  ON sc.CompletedType=sComType.TypeID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSupportCustomerStates AS sCustState WITH (NOLOCK)  ON sc.CustomerState=sCustState.StateID ";
        // Rows are sorted by case ID; this sort is what gsCreatePagedSQL receives as its ordering.
        sSqlO = " sc.CaseID ";
        return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSqlL, sSqlF, sSqlClause, "", sSqlO, oQueryParams));
      }
      catch (Exception e)
      {
        // Any failure while building or running the query is logged under API and turned into a
        // null result, so callers get null rather than an exception.
        oClientInfo.LogSysEvent("API", "Supportfaelle oGetRecordset", e);
        return null;
      }
    }

    /// <summary>
    /// Returns 1=2 when there is no configuration or its Active flag is not set (default false).
    /// Otherwise it returns an empty clause that adds no restriction.
    /// </summary>
    private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
    {
      string sSqlClause = "";
      if (oConnectionConfig == null)
        sSqlClause = "1=2";
      else
      {
        if (!oConnectionConfig.get_bProp("Active", false))
          sSqlClause = "1=2";
      }
      return sSqlClause;
    }

    }
}
