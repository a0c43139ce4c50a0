/*
 * Runs after a text record is saved and, when the save created a copy of another text, copies the
 * source text's dependent data onto the new ID. gbBaseUpdate reads the copy source and works out
 * copy mode from the record IDs. It then calls four helpers in turn: per-language contents, linked
 * documents with their references, catalog-name links, and attribute values. Each helper catches
 * its own exceptions and returns false, but gbBaseUpdate ignores those results and always returns
 * true.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class WPTexts : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sRecordID;
            bool bIsCopy = false;
            int lNewRecordID;
            int lCopySourceID;
            
            lCopySourceID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
            sRecordID = oUpdate.sRecordID;

            // Kopiervorgang?
            if (sRecordID.bIsNullOrEmpty())
            {
                // An empty sRecordID means an insert, and a positive sNewRecordID selects copy
                // mode; e.g. "" and "12" with copy source "5" copies the data of text 5 to text
                // 12.
                sRecordID = oUpdate.sNewRecordID;
                // Neuer Datensatz - dieser existiert bereits!
                if (sRecordID.glCInt() > 0)
                    bIsCopy = true;
            }

            // Without a positive copy source, a normal insert leaves the dependent tables
            // untouched.
            if (bIsCopy && lCopySourceID > 0)
            {
                lNewRecordID = sRecordID.glCInt();

                // Each helper runs its own statements, so a failure in one does not stop the ones
                // after it.
                bCopyTextContents(oClientInfo, lCopySourceID, lNewRecordID);
                bCopyTextDocuments(oClientInfo, lCopySourceID, lNewRecordID);
                bCopyTextCatalogTexts(oClientInfo, lCopySourceID, lNewRecordID);
                bCopyTextAttributes(oClientInfo, lCopySourceID, lNewRecordID);
            }
            return true;
        }

        private bool bCopyTextAttributes(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            Recordset rs;

            //EntityID = 5700: Texte
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", "EntityID=5700 AND RecordID=" + lSourceRecordID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
                return true;

            try
            {
                // The rows are serialized to XML and inserted again through gbInsertFromXML with
                // RecordID set to the new ID; if the XML fails to load, nothing is inserted and
                // true is still returned.
                string sXML = DataTools.gsRecordset2XmlCData(rs);
                XmlDocument xml = new XmlDocument();
                if (xml.loadXML(sXML))
                    DataTools.gbInsertFromXML(oClientInfo, "tdAttributeValues", xml.documentElement, "RecordID", DataTypeFunctions.gsCStr(lNewRecordID));
            }
            catch (System.Exception) 
            {
                return false;
            }

            return true;
        }

        private bool bCopyTextCatalogTexts(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            // Copies every catalog name linked to the source text.
            string sSQL = "INSERT INTO tdwptextcatalogTexts (TextID, CatalogName) SELECT " + lNewRecordID.ToString() + ", CatalogName FROM tdwptextcatalogTexts where TextID = " + lSourceRecordID.ToString();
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

        private bool bCopyTextDocuments(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            string sSQL = "INSERT INTO tdwptextdocuments (TextID, DocumentID, PosIndex, ShowImage) SELECT " + lNewRecordID.ToString() + ", DocumentID, PosIndex, ShowImage FROM tdwptextdocuments where TextID = " + lSourceRecordID.ToString();
            string sSQL2 = "INSERT INTO tdDocumentReferences (ReferenceID, DocumentID, TypeID, IsMainPicture) SELECT " + lNewRecordID.ToString() + ",DocumentID, TypeID, IsMainPicture FROM tdDocumentReferences WHERE TypeID = 42 AND ReferenceID= " + lSourceRecordID.ToString();

            try
            {
                // Both inserts share one try, so if the document-list insert throws, the TypeID 42
                // reference insert is skipped and false is returned.
                DataMethods2.glDBExecute(oClientInfo, sSQL);
                DataMethods2.glDBExecute(oClientInfo, sSQL2);
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }

        private bool bCopyTextContents(dorrador.Sys.Data.ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            // Copies every language row, DirectCallName included, so the copy carries the same
            // direct-call names as its source.
            string sSQL = "INSERT INTO tdwPtextContents (TextID, LanguageID, TextHeader, TextShort, TextLong, DirectCallName, MetaDescription, MetaKeywords) SELECT " + lNewRecordID.ToString() + ", LanguageID, TextHeader, TextShort, TextLong, DirectCallName, MetaDescription, MetaKeywords FROM tdwPtextContents where TextID = " + lSourceRecordID.ToString();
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
