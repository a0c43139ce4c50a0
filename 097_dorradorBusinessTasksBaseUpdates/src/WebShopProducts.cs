/*
 * Keeps a product's web shop data in step with the product form after it is saved. gbBaseUpdate
 * reads the original and new XML values and checks the direct-call name. Then, depending on the
 * web shop flag in both versions, it updates the existing tdWebShopProducts row, inserts a new
 * one, or deletes it and writes a change-log entry. Afterwards it deletes the product's 'D'
 * description row and inserts it again only when text was submitted, clearing LastSearchCache if a
 * web shop row exists. Validation failures add a translated error and return false, while failed
 * update or insert statements return false; bReload is set only on success.
 */
using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Base.Updates.General;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.General;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class WebShopProducts : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            int lRecordID;
            string sOrigValues, sNewValues, sSQLCols, sSQLValues, sSQL, sWebShopID, sNewProductInWebShop, sOrigProductInWebShop, sError, sDirectCallName;
            sError = "";
            sSQL = "";
            sSQLCols = "";
            sSQLValues = "";
            sWebShopID = "";
            sDirectCallName = "";

            // The shop ID is fixed here and used by the insert and delete statements below.
            sWebShopID = "1";

            // Existing records use sRecordID; when that converts to 0, the ID falls back to
            // sNewRecordID.
            lRecordID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
            if (lRecordID == 0)
                lRecordID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);

            //---Die ganzen XML-Daten holen
            sOrigValues = oUpdate.sXmlOrigValues;
            sNewValues = oUpdate.sXmlNewValues;

            //--Webshopflag
            sNewProductInWebShop = XmlFunctions.gsGetXMLText(sNewValues, "chkWebShopProductID", "0");
            sOrigProductInWebShop = XmlFunctions.gsGetXMLText(sOrigValues, "chkWebShopProductID", "0");

            string sWebDescription = XmlFunctions.gsGetXMLText(sNewValues, "txtWebDescription", "");

            // check direct-call-name
            sDirectCallName = XmlFunctions.gsGetXMLText(sNewValues, "txtDirectCallName", "");
            if (sDirectCallName.bIsNotNullOrEmpty())
            {
                // Checks run in order: format first, then uniqueness in tdWebShopProducts, then in
                // tdWebShopProductDirectNames, each excluding this product; the first failure adds
                // its error and returns before any write.
                if (!BasicFunctions.gbCheckDirectNameFormat(sDirectCallName))
                {
                    string sError2 = Dictionary.gsTranslate(oClientInfo, "Für Direktnamen sind nur Buchstaben, Zahlen, '-' und '_' erlaubt.");
                    oClientInfo.oErrors.bAdd(sError2);
                    return false;
                }
                else if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdWebShopProducts", "DirectCallName=" + DataTools.gsStr2Sql(sDirectCallName) + " AND ProductID<>" + lRecordID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    string sError2 = Dictionary.gsTranslate(oClientInfo, "Der Direktname '$1' wurde bereits vergeben.");
                    // The translated message contains a $1 placeholder that is replaced with the
                    // rejected name.
                    sError2 = StringFunctions.Replace(sError2, "$1", sDirectCallName);
                    oClientInfo.oErrors.bAdd(sError2);
                    return false;
                } 
                else if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdWebShopProductDirectNames", "DirectCallName=" + DataTools.gsStr2Sql(sDirectCallName) + " AND ProductID<>" + lRecordID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    string sError2 = Dictionary.gsTranslate(oClientInfo,"Der Direktname '$1' wurde bereits vergeben.");
                    sError2 = StringFunctions.Replace(sError2, "$1", sDirectCallName);
                    oClientInfo.oErrors.bAdd(sError2);
                    return false;
                }

            }

            // New and original flags both "-1" updates the existing row; any other new value
            // except "0" inserts (e.g. new "-1", original "0"); new "0" deletes, even when the
            // original was already "0".
            if (sNewProductInWebShop == "-1" && sOrigProductInWebShop == "-1")
            {
                //--Artikel exisitert bereits in der Tabelle tdWebShopProducts
                //--Felder tdWebShopProducts
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sOrigValues, sNewValues, oUpdate.sAppPath + "/ie50/base/Webshop/WebShopProducts/tableWebShopProducts.xml", ref sSQL, ref sError, true, -1))
                {
                    oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                //--Update ausführen
                if (sSQL.bIsNotNullOrEmpty())
                {
                    // LastSearchCache is reset with every non-empty update.
                    sSQL = sSQL + ",LastSearchCache = NULL" ;

                    // Exactly one row must be affected; otherwise the method returns false without
                    // adding an error.
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdWebShopProducts", sSQL, "ProductID=" + lRecordID.ToString()) != 1)
                        return false;
                }
            }
            else if (sNewProductInWebShop != "0")
            {
                //--Artikel existiert noch nicht in der Tabelle tdWebShopProducts
                //--neu anlegen

                //--Felder tdWebShopProducts
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, sNewValues, oUpdate.sAppPath + "/ie50/base/Webshop/WebShopProducts/tableWebShopProducts.xml", ref sSQLCols, ref sSQLValues, ref sError, true, -1))
                {
                    oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                if (sSQLCols.bIsNotNullOrEmpty())
                {
                    // ProductID and WebShopID are put in front of the generated columns; on
                    // exactly one inserted row, sNewRecordID is set to the product ID.
                    sSQL = "INSERT INTO tdWebShopProducts(ProductID,WebShopID," + sSQLCols + ")VALUES (" +
                        lRecordID.ToString() + "," +
                        DataTypeFunctions.glCInt(sWebShopID).ToString() + "," +
                        sSQLValues +
                        ")";
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
                        oUpdate.sNewRecordID = lRecordID.ToString();
                    else
                        return false;
                }
                else
                {
                    // With no generated columns, only the two key columns are inserted.
                    sSQL = "INSERT INTO tdWebShopProducts(ProductID,WebShopID)VALUES (" +
                        lRecordID.ToString() + "," +
                        DataTypeFunctions.glCInt(sWebShopID).ToString() + ")";
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
                        oUpdate.sNewRecordID = lRecordID.ToString();
                    else
                        return false;
                }
            }
            else
            {
                // delete product from webshop product table
                DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "WebShopID=" + DataTypeFunctions.glCInt(sWebShopID).ToString() + " AND ProductID=" + lRecordID.ToString());
                // The delete result is not checked, and the change-log delete entry is written in
                // every case.
                ChangeLogMethods.glWriteChangeLogDelete(oClientInfo, "WebShopProducts", lRecordID.ToString(), "", "");
            }

            // Runs on every path that reaches here; removing the 'D' row first keeps the insert
            // below from adding a second one, and an empty description leaves no row.
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDesc", "Language='D' AND ProductID=" + lRecordID.ToString());

            // create tdWebShopProductDesc entry in case a text exists
            if (sWebDescription.bIsNotNullOrEmpty())
            {
                sSQL = "INSERT INTO tdWebShopProductDesc(ProductID,Language,WebDescription)VALUES (" +
                    lRecordID.ToString() +
                    ",'D'," +
                    DataTools.gsStr2Sql(sWebDescription) +
                    ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);

                // The cache is cleared only when a web shop row exists, so after the delete branch
                // no update is issued.
                if (DataMethods.gbDBExists(oClientInfo, "1", "tdWebShopProducts", "ProductID=" + lRecordID.ToString()))
                    DataMethods2.glDBUpdate(oClientInfo, "tdWebShopProducts", "LastSearchCache = NULL", "ProductID=" + lRecordID.ToString());
            }

            // Reached only when no earlier step returned false.
            oUpdate.bReload = true;
            return true;
        }
    }
}
