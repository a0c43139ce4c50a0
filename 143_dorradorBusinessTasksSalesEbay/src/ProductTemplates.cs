/*
 * Saves a new eBay product template for the current site under a description that must not already
 * exist, and returns the new record ID, or 0 on failure. Validation and duplicate checks throw
 * wfAppException, which is reported to the client as a translated message. Any other exception is
 * written to the system log and reported with a generic translated error.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class ProductTemplates
    {
        public static int glCreateProductTemplate(ClientInfo oClientInfo, string sDescription, string sXml)
        {
            try
            {
                if (string.IsNullOrEmpty(sDescription)) throw new wfAppException("Es wurde keine Bezeichnung angegeben!");
                if (string.IsNullOrEmpty(sXml)) throw new wfAppException("Keine Vorlage zum Speichern vorhanden!");
                // The duplicate check filters on TemplateDesc only, not on SiteID, so a
                // description already used by any site is rejected.
                if (DataMethods.gbDBExists(oClientInfo, "TemplateID", "tdebayProductTemplates", "TemplateDesc=" + DataTools.gsStr2Sql(sDescription), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) throw new wfAppException("Eine Vorlage mit dieser Bezeichnung existiert bereits!");

                var nSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
                var nID = RecordID.glGetNextRecordID(oClientInfo, "tdebayProductTemplates");
                // The row is inserted with NULL XML and the template text is then stored through
                // gbUpdateMemo, keyed by the new TemplateID, so this insert has to succeed first.
                var sSQL = "INSERT tdebayProductTemplates(SiteID,TemplateID,TemplateDesc,TemplateXml)VALUES($03,$01,$02,NULL)";
                // The placeholders are filled by plain text replacement; for example, nID 42 turns
                // "$01" into 42, and the description is quoted through gsStr2Sql.
                sSQL = StringFunctions.Replace(sSQL, "$01", DataTypeFunctions.gsCStr(nID), true);
                sSQL = StringFunctions.Replace(sSQL, "$02", DataTools.gsStr2Sql(sDescription), true);
                sSQL = StringFunctions.Replace(sSQL, "$03", nSiteID, true);
                DataMethods2.glDBExecute(oClientInfo, sSQL);
                DataMethods2.gbUpdateMemo(oClientInfo, "tdebayProductTemplates", "TemplateXml", sXml, "TemplateID=" + nID.ToString());
                return nID;
            }
            catch (wfAppException ex)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, ex.Message));
                // A return of 0 means failure, and the reason is held in oErrors.
                return 0;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent( ex.Message);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es ist ein Fehler bei der Verarbeitung aufgetreten!"));
                return 0;
            }
        }
    }
}
