/*
 * Replaces the document list of one product in web shop 1 with the rows submitted from the dialog.
 * It first deletes all tdWebShopProductDocuments rows for the product. It then walks the children
 * of DlgParams/txtXmlMasterPage2/DlgParams and inserts one row for each child with a non-zero ID,
 * adding the Master, Detail, ShopImage and ebay columns only when the child has the matching
 * element. The method returns true on every path.
 */
#region

using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

#endregion
namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class WebShopDocuments : IBaseUpdate
    {
        #region gbBaseUpdate
        public Boolean gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            Int32 lngProductID;
            String strOrigValues, strNewValues, strSQL, strValues;
            String strShopID = "1";
            String strWhere = string.Empty;
            XmlDocument objXML;
            XmlNode objMenu;
            Int32 lngMaster, lngDetail;
            Int32 lngID;
            Int32 lngPosID;
            Int32 lngShopImageID;
            Int32 lngEbay = 0;
            Boolean blnEbaySet = false;

            // Falls back to sNewRecordID when sRecordID converts to 0, so the same code serves
            // both insert and edit.
            lngProductID = DataTypeFunctions.glCInt(oUpdate.sRecordID);

            if (lngProductID == 0)
                lngProductID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);

            strOrigValues = oUpdate.sXmlOrigValues;
            strNewValues = oUpdate.sXmlNewValues;

            strWhere = "WebShopID=$1 AND ProductID=$2";
            strWhere = Sys.Tools.StringFunctions.Replace(strWhere, "$1", strShopID, true);
            strWhere = Sys.Tools.StringFunctions.Replace(strWhere, "$2", lngProductID, true);

            // The delete runs before the XML is read, so a missing menu node leaves the product
            // with no documents at all.
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDocuments", strWhere);

            objXML = new XmlDocument();

            objXML.loadXML(strNewValues);

            // Positions start just above -1000 and grow by one per inserted row. For example,
            // children with IDs 5, 0 and 7 get PosID -999 and -998, and the ID 0 child is skipped
            // without using a position.
            lngPosID = -1000;

            objMenu = objXML.selectSingleNode("//DlgParams/txtXmlMasterPage2/DlgParams");

            if (objMenu != null)
            {
                #region Produktdokumente
                foreach (XmlNode objXMLMenu in objMenu.childNodes())
                {
                    lngMaster = 0;
                    lngDetail = 0;
                    lngShopImageID = 0;
                    lngID = 0;
                    // All per-row values are reset here, so a child lacking an element cannot
                    // inherit the previous child's value.
                    lngEbay = 0;

                    //Wurde eine gültige ID angegeben?
                    if (objXMLMenu.selectSingleNode("ID") != null)
                        lngID = DataTypeFunctions.glCInt(objXMLMenu.selectSingleNode("ID").text);

                    // Children without an ID node, or whose ID converts to 0, insert nothing.
                    if (lngID != 0)
                    {
                        lngPosID = lngPosID + 1;
                        strSQL = "WebShopID,ProductID,DocumentID,PosID";
                        strValues = strShopID + "," + lngProductID + "," + lngID + "," + lngPosID;

                        if (objXMLMenu.selectSingleNode("cboMaster") != null)
                        {
                            lngMaster = DataTypeFunctions.glCInt(objXMLMenu.selectSingleNode("cboMaster").text);
                            strSQL = strSQL + ",Master";
                            strValues = strValues + "," + lngMaster;
                        }

                        if (objXMLMenu.selectSingleNode("cboDetail") != null)
                        {
                            lngDetail = DataTypeFunctions.glCInt(objXMLMenu.selectSingleNode("cboDetail").text);
                            strSQL = strSQL + ",Detail";
                            strValues = strValues + "," + lngDetail;
                        }

                        if (objXMLMenu.selectSingleNode("cboDocumentShop") != null)
                        {
                            lngShopImageID = DataTypeFunctions.glCInt(objXMLMenu.selectSingleNode("cboDocumentShop").text);
                            strSQL = strSQL + ",ShopImage";
                            strValues = strValues + "," + lngShopImageID;
                        }

                        if (objXMLMenu.selectSingleNode("cboebay") != null)
                        {
                            // Once one child has a positive ebay value, every later positive value
                            // is written as 0. For example, ebay values 1, 1, 0 across three
                            // children become 1, 0, 0.
                            lngEbay = DataTypeFunctions.glCInt(objXMLMenu.selectSingleNode("cboebay").text);

                            // nur ein Dokument darf für ebay markiert sein
                            if (blnEbaySet && lngEbay > 0)
                                lngEbay = 0;

                            if (lngEbay > 0)
                                blnEbaySet = true;

                            strSQL = strSQL + ",ebay";
                            strValues = strValues + "," + lngEbay;
                        }

                        // The column names and values were built in step, so each optional column
                        // sits at the same position in both lists.
                        strSQL = "Insert INTO tdWebShopProductDocuments(" + strSQL + ") VALUES(" + strValues + ")";

                        DataMethods2.glDBExecute(oClientInfo, strSQL);
                    }
                }
                #endregion
            }

            return true;
        }
        #endregion
    }
}
