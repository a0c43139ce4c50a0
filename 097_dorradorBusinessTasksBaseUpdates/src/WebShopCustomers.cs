/*
 * Keeps a customer's web shop row in tdWebShopCustomers in step with the dialog value
 * chkWebShopCustomerID. Inserts and deletes use shop ID 1. When that value changes, the method
 * either inserts a row built from the dialog XML through a table definition file, or deletes the
 * row. When it stays "-1", the existing row's changed columns are updated. An insert or update
 * that does not affect exactly one row makes the method return false, and every path that does not
 * return false sets bReload.
 */
#region

using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class WebShopCustomers : IBaseUpdate
    {
        #region gbBaseUpdate
        public Boolean gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            
            String sRecordID,sXmlOrig;
            String sXmlNew;
            String sShopID, sExpr = "", sColValues = "", sColNames = "", sErrText = "", sWhere = "";

            sShopID 	  = "1";

            sRecordID = oUpdate.sRecordID;
            sXmlOrig             = oUpdate.sXmlOrigValues;
            sXmlNew              = oUpdate.sXmlNewValues;
            
            // Web-Konto oder nicht?
            String sValueNew     = XmlFunctions.gsGetXMLText(sXmlNew,  "chkWebShopCustomerID", "0");
            // Both reads default to "0" when the element is absent, so a missing node is treated
            // the same as "0".
            String sValueOrig    = XmlFunctions.gsGetXMLText(sXmlOrig, "chkWebShopCustomerID", "0");
            // E-Mail-Adresse
            String sWebShopEMail = XmlFunctions.gsGetXMLText(sXmlNew, "txtWebShopEMail", "");
    
            // Wurde was geändert?
            if (sValueNew != sValueOrig)
            {
                // Only the move from "-1" to "0" reaches the delete branch. Any other change, for
                // example "0" to "-1", inserts a row.
                if (sValueNew != "0" || sValueOrig != "-1")
                { // Neuer WebShop-Kunde
                    
                        // The table definition file is resolved under oUpdate.sAppPath. If
                        // building the expression fails, sErrText is logged as a warning and
                        // nothing is written.
                        if (TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXmlNew, oUpdate.sAppPath+
                            "/ie50/base/Webshop/WebShopCustomers/tableWebShopCustomers.xml", ref sColValues, ref sColNames, ref sErrText,true) == false )
                            { 
                            oClientInfo.oErrors.bAdd(0, sErrText, "",PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
                            return false; 
                            }
                            if(sColValues.bIsNotNullOrEmpty()){
                                // As used here, sColValues supplies the column list and sColNames
                                // the value list, each following CustomerID and WebShopID.
                                sExpr = "INSERT INTO tdWebShopCustomers(CustomerID,WebShopID," + sColValues
							+ ")"
							+ "VALUES (" + DataTypeFunctions.glCInt(sRecordID) + ","+sShopID +"," + sColNames + ")";

                                // Exactly one inserted row counts as success and copies the
                                // customer ID into sNewRecordID. Any other count returns false.
                                if (DataMethods2.glDBExecute(oClientInfo, sExpr) == 1)
                                    oUpdate.sNewRecordID = sRecordID;
                                else
                                     return  false; 
							}
                            else{
                                // When the dialog yields no extra columns, only the two key
                                // columns are inserted.
                                sExpr = "INSERT INTO tdWebShopCustomers(CustomerID,WebShopID)"
							+ "VALUES (" + DataTypeFunctions.glCInt(sRecordID) + ","+sShopID +")";

                                if(DataMethods2.glDBExecute(oClientInfo, sExpr) == 1)
                                    oUpdate.sNewRecordID = sRecordID;
                                else
                                    return  false; 
							}
                }
                else
                {
                    sWhere = "Delete FROM tdWebShopCustomers Where WebShopID="+sShopID+ " AND CustomerID=" + DataTypeFunctions.glCInt(sRecordID);
                    // Deletes the row matching both shop 1 and this customer's ID.
                    DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "WebShopID="+DataTypeFunctions.glCInt(sShopID)+" AND CustomerID="+DataTypeFunctions.glCInt(sRecordID));
                }
            }
            else if (sValueNew == "-1")
            { // Normaler Kunde

                // When the value is unchanged and "-1", an update is built from the difference
                // between the original and new XML, using the same table definition.
                if (TableDefFunctions.gbBuildUpdateExpression(oClientInfo ,sXmlOrig, sXmlNew, oUpdate.sAppPath + 
                      	"/ie50/base/Webshop/WebShopCustomers/tableWebShopCustomers.xml", ref sColValues, 
						ref sErrText, true) == false )
                    {
                          oClientInfo.oErrors.bAdd(0, sErrText, "",PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
                          return false;
                    }

                // If no column changed, no statement runs and the method still succeeds.
                if (sColValues.bIsNotNullOrEmpty())
                {
                    // The WHERE clause filters on CustomerID alone, and a row count other than 1
                    // returns false.
                    if(DataMethods2.glDBUpdate(oClientInfo, "tdWebShopCustomers", sColValues, "CustomerID=" + DataTypeFunctions.glCInt(sRecordID)) != 1)
                        return false;
                }
            }

            // Also reached when the value is unchanged and not "-1", a case in which nothing was
            // written.
            oUpdate.bReload = true;

            return true;
        }
        #endregion
    }
}
