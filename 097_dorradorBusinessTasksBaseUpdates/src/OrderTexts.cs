/*
 * After an order text is saved, aligns the order text defaults with its division and, for a new
 * copy, duplicates its language texts. A division other than 0 removes this text from the header
 * and footer defaults of every other division. Division 0 is written back to tdOrderTexts instead.
 * Language rows are copied by a single INSERT … SELECT in bCopyOrderTextLanguages.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class OrderTexts : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            int lRecordID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
            int lDivisionNr;
            bool bIsCopy = false;
            int lCopySourceID = 0;

            #region get ids

            // An ID of 0 marks a new record. Only then is the new ID used, and a copy is
            // recognised by a positive source ID.
            if (lRecordID == 0)
            {
                lRecordID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
                lCopySourceID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                bIsCopy = (lRecordID > 0 && lCopySourceID > 0);
            }

            #endregion get ids

            // Wenn Div <> 0 => DivNr. vererben
            lDivisionNr = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboDivisionNr", ""));
            // For example, with division 3, defaults of division 5 whose HeaderText or FooterText
            // is this TextID are set to NULL, while defaults of division 3 keep the reference.
            if (lDivisionNr != 0)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdOrderTextDefaults", "HeaderText=NULL", "HeaderText=" + lRecordID.ToString() + " AND DivisionNr<>" + lDivisionNr.ToString());
                DataMethods2.glDBUpdate(oClientInfo, "tdOrderTextDefaults", "FooterText=NULL", "FooterText=" + lRecordID.ToString() + " AND DivisionNr<>" + lDivisionNr.ToString());
            }
            else
                // Bausteintyp (projektübergreifend) sonst leeren Wert
                DataMethods2.glDBUpdate(oClientInfo, "tdOrderTexts", "DivisionNr=0", "TextID=" + lRecordID.ToString());

            // Kopierrecordset

            if (bIsCopy) return bCopyOrderTextLanguages(oClientInfo, lCopySourceID, lRecordID);

            return true;
        }

        #endregion Public Methods

        #region Private Methods

        private bool bCopyOrderTextLanguages(ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            // Copies every language row of the source text under the new TextID in one statement.
            // A source with no rows still returns true, and an exception returns false.
            string sSql = "INSERT INTO tdOrderTextLanguages (TextID, Language, TextContent) SELECT " + lNewRecordID.ToString() + ", Language, TextContent FROM tdOrderTextLanguages where TextID = " + lSourceRecordID.ToString();
            try
            {
                DataMethods2.glDBExecute(oClientInfo, sSql);
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }

        #endregion Private Methods
    }
}
