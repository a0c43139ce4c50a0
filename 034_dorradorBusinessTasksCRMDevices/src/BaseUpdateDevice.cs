/*
 * Checks and completes a device record before the base update saves it. gbBaseUpdate first rejects
 * a new device whose number is empty or already used for the same product. It then fills three
 * customer-specific product fields that are empty in the new-values XML, taking them from
 * tdProductCustomers when the product or customer changed. The XML string oUpdate.sXmlNewValues is
 * the shared state: it is read for every check and reassigned on the update object, so later steps
 * and the save see the filled values.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.CRM.Devices
{
    public class BaseUpdateDevice:IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // The uniqueness check runs first; when it fails, the method returns false before any
            // field is filled.
            if (!mbCheckUniqueDevice(oClientInfo, oUpdate)) return false;

            mFillEmptyCustomerProductField(oClientInfo, oUpdate, "CustomerProductNumber");
            mFillEmptyCustomerProductField(oClientInfo, oUpdate, "CustomerProductName1");
            mFillEmptyCustomerProductField(oClientInfo, oUpdate, "CustomerProductName2");

            return true;
        }

        private bool mbCheckUniqueDevice( ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // A nonzero record ID means an existing record, which passes without a check, so only
            // new devices are tested for a duplicate number.
            if (DataTypeFunctions.glCInt( oUpdate.sRecordID)!=0) return true;

            XmlDocument oXML=new XmlDocument();

            // When the new-values XML cannot be parsed, the update fails without adding an error
            // message.
            if (!oXML.loadXML(oUpdate.sXmlNewValues)) return false;

            Int32 lProdID=XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues,"//txtProductID");
            String sDevNumber =XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues,"//txtDeviceNumber");

            if (sDevNumber.bIsNullOrEmpty())
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Gerätenummer an."));
                return false;
            }
            // Numbers are unique per product only, and ISNULL maps devices without a product to 0.
            // For example, product 5 with number "A1" already stored rejects a second "A1" for
            // product 5 but allows it for product 6.
            Boolean bExists = DataMethods.gbDBExists(oClientInfo, "DeviceNumber", "tdDevices", "ISNULL(ProductID,0)=" + lProdID.ToString() + " AND DeviceNumber=" + DataTools.gsStr2Sql( sDevNumber)); 
            if (bExists) oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten: Die Gerätenummer wurde für diesen Artikel bereits vergeben, Bitte wählen Sie eine andere Gerätenummer."));
            return !bExists;
        }

        private void mFillEmptyCustomerProductField(ClientInfo oClientInfo, BaseUpdateInfo oUpdate, string sFieldName)
        {
            // A value the user entered is never overwritten.
            if(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues,("//txt" + sFieldName)).bIsNotNullOrEmpty()) return; //Wenn bereits ein Wert im Feld steht soll nichts gemacht werden
            string sCustomerProdFieldValue;
            string sCustomerProdFieldName;
            Int32 lProdID, lCustID;

            //Nur wenn sich der Artikel oder der Kunde geändert hat, muss ein Wert für das Artikel/Kunde Feld aus tdProductCustomers geholt werden.

            if (XmlFunctions.glGetXMLTextValue(oUpdate.sXmlOrigValues,"//txtProductID") == XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues,"//txtProductID")
                && XmlFunctions.glGetXMLTextValue(oUpdate.sXmlOrigValues,"//txtCustomerID") == XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues,"//txtCustomerID")) return;

            // This point is reached only when the product ID or customer ID differs between the
            // original and new XML.
            sCustomerProdFieldValue = "";
            sCustomerProdFieldName = "";


            // The field name is matched case-insensitively to its column in tdProductCustomers,
            // and an unknown name leaves the XML unchanged.
            if (sFieldName.ToUpper() == "CustomerProductNumber".ToUpper())
            {
                sCustomerProdFieldName = "ReferenceNumber";
            }
            else if (sFieldName.ToUpper() == "CustomerProductName1".ToUpper())
            {
                sCustomerProdFieldName = "Name1";
            }
            else if (sFieldName.ToUpper() == "CustomerProductName2".ToUpper())
            {
                sCustomerProdFieldName = "Name2";
            }
            else
            {
                return;
            }

            lProdID = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "//txtProductID");
            lCustID = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "//txtCustomerID");
            // The database value is XML-escaped so characters such as & or < keep the XML valid
            // once the value is spliced into the string.
            sCustomerProdFieldValue = global::System.Security.SecurityElement.Escape(DataMethods.gsGetDBValue(oClientInfo, ("DISTINCT " + sCustomerProdFieldName), "tdProductCustomers", "ProductID=" + lProdID.ToString() + " AND CustomerID=" + lCustID.ToString()));

            

            // An existing empty element is replaced; otherwise a new element is inserted before
            // the closing DlgParams tag. An empty database result still writes an empty element.
            if (oUpdate.sXmlNewValues.Contains("<txt" + sFieldName + "></txt" + sFieldName + ">"))
                oUpdate.sXmlNewValues = oUpdate.sXmlNewValues.Replace("<txt" + sFieldName + "></txt" + sFieldName + ">","<txt" + sFieldName + ">" + sCustomerProdFieldValue + "</txt" + sFieldName + ">"); 
            else
               oUpdate.sXmlNewValues = oUpdate.sXmlNewValues.Replace("</DlgParams>", "<txt" + sFieldName + ">" + sCustomerProdFieldValue + "</txt" + sFieldName + "></DlgParams>");
        }

    }
}
