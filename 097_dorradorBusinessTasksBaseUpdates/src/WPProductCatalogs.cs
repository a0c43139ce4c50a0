/*
 * Checks a product catalog save and, when the save created a catalog as a copy of another, copies
 * the source catalog's product assignments and document references onto the new catalog ID.
 * gbBaseUpdate first works out copy mode from the record IDs. It then rejects a direct-call name
 * already used by another catalog in either of two tables. Only after that does it run the copy
 * helpers, each of which issues one INSERT ... SELECT and returns false instead of throwing when
 * the statement fails.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class WPProductCatalogs : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sRecordID;
            bool bIsCopy = false;
            int lNewRecordID;
            string sDirectCallname;

            sRecordID = oUpdate.sRecordID;

            // Kopiervorgang?
            if (sRecordID.bIsNullOrEmpty())
            {
                // An empty sRecordID means the record was just inserted, so the ID comes from
                // sNewRecordID; e.g. "" and "57" gives bIsCopy true with ID 57.
                sRecordID = oUpdate.sNewRecordID;
                // Neuer Datensatz - dieser existiert bereits!
                if (sRecordID.glCInt() > 0)
                    bIsCopy = true;
            }
           
            // Direktruf-Name prüfen
            sDirectCallname = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDirectCallName");
            if (!string.IsNullOrEmpty(sDirectCallname))
            {                
                // The name is quoted with gs2Sql and looked up in the catalog table and the
                // description table, excluding the current catalog; a hit in either stops the save
                // with a translated error before any copy runs.
                if ( DataMethods.gbDBExists(oClientInfo, "CatalogID", "tdProductCatalogs", ("DirectCallName=" + sDirectCallname.gs2Sql() + " AND CatalogID <>" +  sRecordID.glCInt().ToString()))
                    || DataMethods.gbDBExists(oClientInfo, "CatalogID", "tdProductCatalogDesc", ("DirectCallName=" + sDirectCallname.gs2Sql() + " AND CatalogID <>" +  sRecordID.glCInt().ToString())))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dieser Direktname wurde bereits einem anderen Artikelkatalog zugeordnet"));
                    return false;
                }
            }

            int lCopySourceID = oUpdate.sCopySourceID.glCInt();
            // Copying needs both a positive new ID and a positive source ID; the helpers' results
            // are not used, so the method returns true even if one of them fails.
            if (bIsCopy && lCopySourceID > 0)
            {
                lNewRecordID = sRecordID.glCInt();
                bCopyCatalogProducts(oClientInfo, lCopySourceID, lNewRecordID);
                bCopyDocumentReferences(oClientInfo, lCopySourceID, lNewRecordID);
            }
            
            return true;
        }

        private bool bCopyCatalogProducts(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            // Copies every product row of the source catalog with its sort order, replacing only
            // CatalogID.
            string sSQL = "INSERT INTO tdProductCatalogProducts (CatalogID,ProductID,ProductSortOrder) SELECT " + lNewRecordID.ToString() + ", ProductID, ProductSortOrder FROM tdProductCatalogProducts where CatalogID = " + lSourceRecordID.ToString();
            try
            {
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }

        private bool bCopyCatalogAttributes(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            // Copies the source catalog's attribute names onto the new CatalogID, returning false
            // if the statement throws.
            string sSQL = "INSERT INTO tdProductCatalogAttributes (CatalogID,AttributeName) SELECT " + lNewRecordID.ToString() + ",AttributeName FROM tdProductCatalogAttributes where CatalogID =" + lSourceRecordID.ToString();
            try
            {
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }


        private bool bCopyDocumentReferences(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            // Only references with TypeID 3 for the source catalog are duplicated, keeping
            // DocumentID, TypeID and IsMainPicture.
            string sSQL = "INSERT INTO tdDocumentReferences (ReferenceID,DocumentID,TypeID,IsMainPicture) SELECT " + lNewRecordID.ToString() + ",DocumentID,TypeID,IsMainPicture FROM tdDocumentReferences where TypeID = 3 and ReferenceID =" + lSourceRecordID.ToString();
            
            try
            {
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }
    }
}
