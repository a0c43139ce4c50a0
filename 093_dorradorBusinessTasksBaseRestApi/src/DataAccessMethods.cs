/*
 * Shared helpers for the REST API data sources: the connection data-type enum, a name-to-class
 * registry of data access classes, and SQL fragment builders for attribute columns and period or
 * date filters. It also provides a factory that turns a controller class name into an IDataAccess
 * instance and asks it for its EDM entity collection. The factory splits the name on underscores
 * into a class part and a type part. The static oAPIControllers map or a "component§§class" form
 * can change where the class is loaded from. The remaining static methods pass straight through to
 * the IDataAccess instance.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Web.Http.OData;
using System.Net.Http;
using dorrador.Sys.Xml;
using System.Web.Http.Tracing;
using System.Web.Http.Controllers;
using System.Web.Http;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class DataAccessMethods
    {
        /// <summary>
        /// Data sources report one of these categories from goGetConfigDataType; BuchungenKosten,
        /// for example, returns Accounting (16).
        /// </summary>
        public enum wfEnumConnectionDataTypes
        {
            Allways = 0,
            Products = 1,
            Addresses=2,
            Customers=3,
            Suppliers=4,
            Representatives=5,
            SalesInputJournal=6,
            SalesOrderStats=7,
            SalesOpportunities=8,
            SalesPrices=9,
            SalesOrder_Pos=10,
            PurchaseOrderStats=11,
            PurchaseOrder_Pos=12,
            SalesBudgets=13,
            OpenItemsCustomers=14,
            OpenItemsSuppliers=15,
            Accounting =16,
            Projects = 17,
            WarehouseStocks = 18,
            StockMovementsAndDispo = 19,
            User=20,
            CRM=21,
            Service=22,
            Zeiteintraege=23,
            Devices=24,
            SmartReportData=25,
            PPS = 26,
            ResourcesEmployees = 27,
            DocuvitaAddresses = 28
        }
        /// <summary>
        /// A static map shared by every caller, keyed by controller name. When
        /// oCreateEDMByDataAccess finds an entry, it loads the entry's component and its
        /// namespace-qualified class instead of the default.
        /// </summary>
        public static Dictionary<string, APIController> oAPIControllers = new Dictionary<string, APIController>();
        /// <summary>
        /// Builds a new dictionary on each call, mapping each name to the same class name.
        /// Dictionary.Add throws on a repeated key, so each name can appear only once.
        /// </summary>
        public static Dictionary<string,string> gsGetRegisteredDataAccessClasses()
        {
            Dictionary<string, string> oClasses = new Dictionary<string, string>();
            oClasses.Add("Benutzer", "Benutzer");
            oClasses.Add("Projekte", "Projekte");
            oClasses.Add("Projektgruppen", "Projektgruppen");
            oClasses.Add("Projektbudgets", "Projektbudgets");
            oClasses.Add("Artikel", "Artikel");
            oClasses.Add("ArtikelZusatzartikel", "ArtikelZusatzartikel");
            oClasses.Add("ArtikelLieferanten", "ArtikelLieferanten");
            oClasses.Add("Verkaufpreise", "Verkaufpreise");
            oClasses.Add("ArtikelVarianten", "ArtikelVarianten");
            oClasses.Add("ArtikelVariantenDimensionswerte", "ArtikelVariantenDimensionswerte");
            oClasses.Add("Artikelgruppen", "Artikelgruppen");
            oClasses.Add("Betriebsstaetten", "Betriebsstaetten");
            oClasses.Add("Adressen", "Adressen");
            oClasses.Add("Adressgruppen", "Adressgruppen");
            oClasses.Add("Kunden", "Kunden");
            oClasses.Add("Kundengruppen", "Kundengruppen");
            oClasses.Add("Lieferanten", "Lieferanten");
            oClasses.Add("Lieferantengruppen", "Lieferantengruppen");
            oClasses.Add("Vertreter", "Vertreter");
            oClasses.Add("Vertretergruppen", "Vertretergruppen");
            oClasses.Add("EinkaufUmsatzdetails", "EinkaufUmsatzdetails");
            oClasses.Add("Einkaufsbelege", "Einkaufsbelege");
            oClasses.Add("EinkaufsbelegPositionen", "EinkaufsbelegPositionen");
            oClasses.Add("EK_OffeneBelege", "EK_OffeneBelege");
            oClasses.Add("VerkaufAuftragschancen", "VerkaufAuftragschancen");
            oClasses.Add("VerkaufAuftragseingang", "VerkaufAuftragseingang");
            oClasses.Add("VerkaufUmsatzdetails", "VerkaufUmsatzdetails");
            oClasses.Add("Verkaufsbelege", "Verkaufsbelege");
            oClasses.Add("VerkaufsbelegPositionen", "VerkaufsbelegPositionen");
            oClasses.Add("VK_OffeneBelege", "VK_OffeneBelege");
            oClasses.Add("VerkaufBudgetArtikel", "VerkaufBudgetArtikel");
            oClasses.Add("VerkaufBudgetArtikelgruppen", "VerkaufBudgetArtikelgruppen");
            oClasses.Add("VerkaufBudgetBetriebsstaetten", "VerkaufBudgetBetriebsstaetten");
            oClasses.Add("VerkaufBudgetKunden", "VerkaufBudgetKunden");
            oClasses.Add("VerkaufBudgetKundengruppen", "VerkaufBudgetKundengruppen");
            oClasses.Add("VerkaufBudgetVertreter", "VerkaufBudgetVertreter");
            oClasses.Add("VerkaufBudgetVertretergruppen", "VerkaufBudgetVertretergruppen");
            oClasses.Add("Sachkonten", "Sachkonten");
            oClasses.Add("KontoblattSachkonten", "KontoblattSachkonten");
            oClasses.Add("OffenePostenDebitoren", "OffenePostenDebitoren");
            oClasses.Add("OffenePostenKreditoren", "OffenePostenKreditoren");
            oClasses.Add("SachkontoBudget", "SachkontoBudget");
            oClasses.Add("BuchungenKosten", "BuchungenKosten");
            oClasses.Add("Kostenstellen", "Kostenstellen");
            oClasses.Add("Kostentraeger", "Kostentraeger");
            oClasses.Add("Zeiteintraege", "Zeiteintraege");
            oClasses.Add("ZeiteintraegeSpesen", "ZeiteintraegeSpesen");
            oClasses.Add("Dispoeintraege", "Dispoeintraege");
            oClasses.Add("Lagerbestaende", "Lagerbestaende");
            oClasses.Add("Lagerbuchungen", "Lagerbuchungen");
            oClasses.Add("Lagerorte", "Lagerorte");
            oClasses.Add("Kontakte", "Kontakte");
            oClasses.Add("Supportfaelle", "Supportfaelle");
            oClasses.Add("Supportfallaktionen", "Supportfallaktionen");
            oClasses.Add("Zentralregulierer", "Zentralregulierer");
            oClasses.Add("Verkaufsbelegarten", "Verkaufsbelegarten");
            oClasses.Add("Geraete", "Geraete");
            oClasses.Add("DimDatum", "DimDatum");
            oClasses.Add("DimPeriode", "DimPeriode");
            oClasses.Add("Ansprechpartner", "Ansprechpartner");
            oClasses.Add("Produktionsauftraege", "Produktionsauftraege");
            oClasses.Add("MaterialUndArbeitsgaenge", "MaterialUndArbeitsgaenge");
            oClasses.Add("PPSZeiteintraege", "PPSZeiteintraege");
            oClasses.Add("Ressource", "Ressource");
            oClasses.Add("DocuvitaAdressen", "DocuvitaAdressen");
            oClasses.Add("Webshopartikel", "Webshopartikel");






            return oClasses;
        }
        /// <summary>
        /// Runs one query for the attribute names targeted at lEntityID and appends one column per
        /// row, each starting with a comma so the result can follow an existing column list. No
        /// attributes gives "". With alias "p", prefix "Art" and attribute "Farbe Ä", it yields
        /// ",p.ATTR_Farbe Ä AS ATTR_ArtFarbe_ae ". Only the output alias goes through
        /// gsPrepareSQLColumnName.
        /// </summary>
        public static string gsGetAttributeColumns(ClientInfo oClientInfo, int lEntityID, string sFieldPrefix,string sTableAlias)
        {
            string sSQL = "";
            Recordset orsAttr=DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT a.AttributeName " +
                " FROM tdAttributes a INNER JOIN tdAttributeTargets at on a.AttributeName=at.AttributeName " +
                " AND AttributeEntity=" + lEntityID);
            while (!orsAttr.EOF)
            {
                sSQL += "," + ((sTableAlias.Length>0) ? sTableAlias + "." : "") + "ATTR_" + orsAttr["AttributeName"].sValue + " AS ATTR_" + sFieldPrefix + gsPrepareSQLColumnName(orsAttr["AttributeName"].sValue)+" ";
                orsAttr.MoveNext(); 
            }
            return sSQL;
        }

        /// <summary>
        /// Periods are compared as the year followed by a three-digit number, such as Y001. lYear 0
        /// takes the current year and month; a given lYear uses month 1. For example, lYear 0 in
        /// month 5 of year Y with "Last12Month" gives sPeriodTable&gt;(Y-1)005, and an unknown
        /// filter behaves like "CurrentYear".
        /// </summary>
        public static string sGetPeriodClause(ClientInfo oClientInfo, string sYearFilter,string sPeriodTable, int lYear=0)
        {
            string sWhere = "";
            int lMonth = 1;
            if (lYear == 0)
            {
                lYear = DateTime.Now.Year;
                lMonth = DateTime.Now.Month;
            }
            switch (sYearFilter)
            {
                case "CurrentYear":
                    sWhere = DataTools.gsClauseAnd(sWhere, sPeriodTable + ">=" + lYear.ToString() + "001");
                    break;
                case "Last12Month":
                    sWhere = DataTools.gsClauseAnd(sWhere, sPeriodTable + ">" + (lYear - 1).ToString() + lMonth.ToString("000"));
                    break;
                case "Last2Years":
                    sWhere = DataTools.gsClauseAnd(sWhere, sPeriodTable + ">=" + (lYear - 1).ToString() + "001");
                    break;
                case "Last3Years":
                    sWhere = DataTools.gsClauseAnd(sWhere, sPeriodTable + ">=" + (lYear - 2).ToString() + "001");
                    break;
                case "Last4Years":
                    sWhere = DataTools.gsClauseAnd(sWhere, sPeriodTable + ">=" + (lYear - 3).ToString() + "001");
                    break;
                default:
                    sWhere = DataTools.gsClauseAnd(sWhere, sPeriodTable + ">=" + lYear.ToString() + "001");
                    break;
            }
            return sWhere;
        }


        /// <summary>
        /// Always works from the current date, whatever the period settings. "ALL" returns an empty
        /// clause. "Last12Month" and the LastNYears cases compare against the current moment
        /// shifted back. "CurrentYear" and unknown filters keep rows whose YEAR() is the current
        /// year or later.
        /// </summary>
        public static string sGetDateClause(ClientInfo oClientInfo, string sYearFilter, string sDateTable)
        {
            string sWhere = "";
            int lYear = DateTime.Now.Year;
            int lMonth = DateTime.Now.Month;
           
            switch (sYearFilter)
            {
                case "CurrentYear":
                    sWhere = DataTools.gsClauseAnd(sWhere, "YEAR(" + sDateTable + ") >=" + lYear.ToString());
                    break;
                case "Last12Month":
                    sWhere = DataTools.gsClauseAnd(sWhere, sDateTable + ">=" + DataTools.gsDateTime2Sql(DateTime.Now.AddMonths(-12)));
                    break;
                case "Last2Years":
                    sWhere = DataTools.gsClauseAnd(sWhere, sDateTable + ">=" + DataTools.gsDateTime2Sql(DateTime.Now.AddYears(-2)));
                    break;
                case "Last3Years":
                    sWhere = DataTools.gsClauseAnd(sWhere, sDateTable + ">=" + DataTools.gsDateTime2Sql(DateTime.Now.AddYears(-3)));
                    break;
                case "Last4Years":
                    sWhere = DataTools.gsClauseAnd(sWhere, sDateTable + ">=" + DataTools.gsDateTime2Sql(DateTime.Now.AddYears(-4)));
                    break;
                case "ALL":
                    break;
                default:

                    sWhere = DataTools.gsClauseAnd(sWhere, "YEAR(" + sDateTable + ") >=" + lYear.ToString());
                    break;
            }
            return sWhere;
        }
        
        /// <summary>
        /// Unknown names give "". The registry is rebuilt on every lookup.
        /// </summary>
        public static string gsGetControllerClassName(string sControllerName)
        {
            Dictionary<string, string> oClasses = gsGetRegisteredDataAccessClasses();
            if (oClasses.ContainsKey(sControllerName))
                return oClasses[sControllerName];
            return "";
        }
        /// <summary>
        /// Uses the class name as the controller name too, so oAPIControllers is looked up by the
        /// class name.
        /// </summary>
        public static EdmEntityObjectCollection oCreateEDMByDataAccess(string sControlerClassName, string sAppName, HttpRequestMessage oRequest, ServicesContainer oServicesContainer)
        {
            return oCreateEDMByDataAccess(sControlerClassName, sControlerClassName, sAppName, oRequest, oServicesContainer);
        }
        public static EdmEntityObjectCollection oCreateEDMByDataAccess(string sControlerName,string sControlerClassName,string sAppName,HttpRequestMessage oRequest,ServicesContainer oServicesContainer)
        {
            try
            {
                //check for types
                string[] sCatAndType = StringFunctions.Split(sControlerClassName + "_", "_");
                // An underscore is appended before splitting, so sCatAndType always has at least
                // two parts. For VK and EK the underscore belongs to the class name, so the first
                // two parts are joined back and the type is cleared. For example,
                // "…RestApi.VK_OffeneBelege" becomes class "…RestApi.VK_OffeneBelege" with no
                // type.
                if (sCatAndType[0] == "dorrador.BusinessTasks.Base.RestApi.VK")
                {
                    sCatAndType[0] = sCatAndType[0] + "_" + sCatAndType[1];
                    sCatAndType[1] = "";
                }
                else if (sCatAndType[0] == "dorrador.BusinessTasks.Base.RestApi.EK")
                {
                    sCatAndType[0] = sCatAndType[0] + "_" + sCatAndType[1];
                    sCatAndType[1] = "";
                }
                else if (sCatAndType[0] == "dorrador.BusinessTasks.Base.RestApi.SmartReportDataClass")
                {
                    // Joins every part after the first back together with underscores to form the
                    // type. The i < Length-1 check skips the separator before the trailing empty
                    // part. For example, "…SmartReportDataClass_A_B" splits into [cls, "A", "B",
                    // ""], and the loop gives "A", then "A_B", then still "A_B".
                    string sType = "";
                    for(int i=1;i<= sCatAndType.Length -1;i++)
                    {
                        if (sType != "" && i < sCatAndType.Length - 1)
                        {
                            sType += "_";
                        }
                        sType += sCatAndType[i];
                    }
                    sCatAndType[1] = sType;
                }

                string sComponent= "dorrador.BusinessTasks.Base.RestApi";
                string sClass=sCatAndType[0];
                // A registered entry replaces both the component and the class; the lookup uses
                // the controller name, not the parsed class name.
                if( oAPIControllers.ContainsKey(sControlerName) )
                {
                    sComponent = oAPIControllers[sControlerName].sComponent;
                    sClass = oAPIControllers[sControlerName].sNamespace + "." + oAPIControllers[sControlerName].sClass;

                }
                
                // This check runs last, so a "component§§class" value in the first part wins even
                // over a registered entry.
                if (StringFunctions.InStr(-1, sCatAndType[0], "§§", true) > 0)
                {
                    string[] sCatCls = StringFunctions.Split(sCatAndType[0], "§§");
                    sComponent = sCatCls[0];
                    sClass = sCatCls[1];
                }
               
                // A load failure or an object that is not an IDataAccess throws and ends in the
                // catch below. A non-empty type part then becomes the instance's sTypeName.
                IDataAccess oEdmEntity = (IDataAccess)dorrador.Sys.Tools.BasicFunctions.CreateObject(sComponent, sClass);
                //check for types
                if (sCatAndType[1].bIsNotNullOrEmpty())
                    oEdmEntity.sTypeName = sCatAndType[1];

                // The request's services container supplies the trace writer passed along with the
                // request and app name.
                return oEdmEntity.goCreateEDM(oRequest, System.Web.Http.ServicesExtensions.GetTraceWriter(oServicesContainer), sAppName);
            }
            catch (Exception ex)
            {
                // Any failure is logged and gives null.
                BasicFunctions.LogSysEvent("API", "Get Controller", ex);
                return null;
            }
        }        
        public static string sGetEdmEntityFieldSummary(IDataAccess oEdmEntity, Field oFld)
        {
            return oEdmEntity.gsGetFieldSummary(oFld.Name);
        }
        public static string gsGetEdmEntitySummary(IDataAccess oEdmEntity)
        {
            return oEdmEntity.gsGetSummary();
        }
        /// <summary>
        /// A plain pass-through to the entity's goGetRecordset.
        /// </summary>
        public static Recordset goGetEdmEntityRecordset(ClientInfo oClientInfo, IDataAccess oEdmEntity, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            return oEdmEntity.goGetRecordset(oClientInfo, oConnectionConfig,oQueryParams);
        }
        /// <summary>
        /// Replaces German umlauts and spaces so the name can serve as a column alias; Ä maps to
        /// lowercase "ae" while Ö and Ü keep an uppercase first letter. Other characters stay as
        /// they are, so "Größe Ü" becomes "Groeße_Ue".
        /// </summary>
        public static string gsPrepareSQLColumnName(string sColumnName)
        {
            sColumnName = StringFunctions.Replace(sColumnName, "ä", "ae", false);
            sColumnName = StringFunctions.Replace(sColumnName, "Ä", "ae", false);
            sColumnName = StringFunctions.Replace(sColumnName, "Ü", "Ue", false);
            sColumnName = StringFunctions.Replace(sColumnName, "ü", "ue", false);
            sColumnName = StringFunctions.Replace(sColumnName, "Ö", "Oe", false);
            sColumnName = StringFunctions.Replace(sColumnName, "ö", "oe", false);
            sColumnName = StringFunctions.Replace(sColumnName, " ", "_", false);
            return sColumnName;
        }
    }

}
