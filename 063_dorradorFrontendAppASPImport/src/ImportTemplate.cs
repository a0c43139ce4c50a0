/*
 * Stores and restores named import dialog settings as XML templates in the table
 * tdBaseImportTemplates. gbSaveTemplate reads each dialog's settings from client values keyed by
 * import type plus dialog name. It wraps them under an Addresses or Products root, lets
 * before-save event handlers change the data, inserts or updates the row and writes the XML into
 * the TemplateData memo. gbLoadTemplate reverses this by writing each stored dialog's Call element
 * back into the same client value keys. glImportFormat adds a template from an XmlDocument or from
 * an uploaded file in a per-database folder, gsExportFormat returns the stored XML, and
 * gsGetTemplateList and gbExists query template names.
 */
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ASPImport
{
    /// <summary>
    /// Every member is static, so no state is kept between calls; all data lives in client values
    /// and in tdBaseImportTemplates.
    /// </summary>
    public class ImportTemplate
    {
        //*************************************************************************
        //liefert Liste der Formate
        public  static string  gsGetTemplateList(ClientInfo oClientInfo,string sImportType)
        {
            // Each name is prefixed with ";", so two templates A and B give ";A;B" with a leading
            // separator; when no row matches, the result stays the empty string.
            string sRet = string.Empty;
            // Names are filtered by import type and sorted by TemplateName; "Product" is the
            // type "Products", as gbSaveTemplate stores it.
            if (sImportType == "Product") sImportType = "Products";
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "TemplateName", "tdBaseImportTemplates", "ImportType=" + sImportType.gs2Sql(), "", "TemplateName", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Rows arrive in TemplateName order because of the sort argument passed to
            // grsGetDBRecordset.
            while (!rs.EOF)
            {
                sRet = sRet + ";"+ rs.get_Fields("TemplateName").sValue;
                rs.MoveNext();
            }
            rs.Close();

            return sRet;
        }
        //*************************************************************************
        //Prüft, ob eine Datei vorhanden ist
        public static bool gbExists(ClientInfo oClientInfo, string sFile)
        {
            // The check is by TemplateName alone, across all import types, which matches the
            // name-only lookup gbSaveTemplate uses to pick between update and insert.
            return DataMethods.gbDBExists(oClientInfo, "TemplateName", "tdBaseImportTemplates", "TemplateName=" + sFile.gs2Sql(), PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        //*************************************************************************
        //Speicher die Dialogeinstellung unter dem Namen
        public static bool gbSaveTemplate(ClientInfo  oClientInfo,string sImportType, string sFile, string sDesc)
        {
            // oData accumulates the template XML as plain text; each dialog section is appended in
            // call order, and gbLoadTemplate later walks the root's children in that same order.
            FastString oData = new FastString();
           
            //  value of fields for all dialogs
            switch (sImportType)
            {
                // Result shape:
                // <Addresses><GetDataSource><Call…/></GetDataSource><AddrRepresentative><Call…/></AddrRepresentative>…</Addresses>,
                // with any dialog that has no stored Call simply absent.
                case "Addresses":
                    oData.bAppend("<Addresses>");
                    //Source
                    XmlDocument oDocument = moLoadConfig(oClientInfo, sImportType, "GetDataSource");
                    // "//Call" finds the first Call element anywhere in the GetDataSource
                    // settings; when there is none, the whole GetDataSource section is left out of
                    // the template.
                    XmlNode oNode = oDocument.selectSingleNode("//Call");
                    if (oNode != null)
                    {
                    //remove File+Templates
                    XmlNode oNode2 = oNode.selectSingleNode("Params/DlgParams");
                    // txtSource and cboTemplates are removed so the template stores neither the
                    // source file nor the selected template; the removal acts only on the document
                    // freshly parsed by moLoadConfig, so the client value itself keeps both.
                    XmlNode oNodeToRemove = oNode2.selectSingleNode("txtSource");
                    oNode2.removeChild(oNodeToRemove);
                    oNodeToRemove = oNode2.selectSingleNode("cboTemplates");
                    oNode2.removeChild(oNodeToRemove);

                    oData.bAppend("<GetDataSource>");
                    oData.bAppend(oNode.xml);
                    oData.bAppend("</GetDataSource>");
                    }

                    // Each call reads the client value "Addresses" + node name, e.g.
                    // "AddressesCountry", and appends a section only if that value holds a Call
                    // element.
                    mbAddTemplateData(oClientInfo, sImportType, "AddrRepresentative", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseAddresses", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseAttributes", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseProspects", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseCustomers", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseContacts", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseSuppliers", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseMarketingGroups", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "CentralTransactor", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Country", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "CostCenter", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "CostObjective", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ContactCompanyCountry", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ContactLanguage", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Currency", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "CustomerCountry", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "DiscountList", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "DiscountListScales", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "FreezeType", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "InvoiceTo", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Language", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Payment", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PriceList", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PriceListScales", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PriceType", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PrintGroup", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PrintVariant", oData);                    
                    mbAddTemplateData(oClientInfo, sImportType, "PriceGroupCustomer", oData);                    
                    mbAddTemplateData(oClientInfo, sImportType, "ProspRepresentative", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ReminderCondition", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Representative", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ShipmentCondition", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierCountry", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierCostCenter", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierCostObjective", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierCurrency", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierPriceType", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierPayment", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierPrintGroup", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierPrintVariant", oData);                    
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierRepresentative", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierShipmentCondition", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierTax", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierWarehouse", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Tax", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "Warehouse", oData);
                    oData.bAppend("</Addresses>");
                    break;

                // "Product" is handled like "Products"; the reassignment below makes the client
                // value keys, the root element and the stored ImportType all use "Products".
                case "Products":
                case "Product":
                    sImportType = "Products";
                    oData.bAppend("<Products>");
                    //Source
                    XmlDocument oDocument2 = moLoadConfig(oClientInfo, sImportType, "GetDataSource");
                    XmlNode oNode3 = oDocument2.selectSingleNode("//Call");
                    if (oNode3 != null)
                    {

                    //remove File+Templates
                    XmlNode oNode4 = oNode3.selectSingleNode("Params/DlgParams");
                    XmlNode oNodeToRemove2 = oNode4.selectSingleNode("txtSource");
                    oNode4.removeChild(oNodeToRemove2);
                    oNodeToRemove2 = oNode4.selectSingleNode("cboTemplates");
                    oNode4.removeChild(oNodeToRemove2);

                    oData.bAppend("<GetDataSource>");
                    oData.bAppend(oNode3.xml);
                    oData.bAppend("</GetDataSource>");
                    }
                    mbAddTemplateData(oClientInfo, sImportType, "BaseProduct", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseProductIntraCommodity", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "BaseAttributes", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "SupplierScalePrices", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PriceList", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "PriceListScales", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "DiscountList", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "DiscountListScales", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductStockInfo", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductTypes", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductDescName1", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductDescName2", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductDescDescriptionText", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductDescDimensionText", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductDescAdditionalText", oData);                    
                    mbAddTemplateData(oClientInfo, sImportType, "ProposalFlag", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "QuantityFormula", oData);
                    mbAddTemplateData(oClientInfo, sImportType, "ProductCatalog", oData);
                    oData.bAppend("</Products>");
                    break;
                default:
                    // Any other import type stores an empty placeholder element, while the row's
                    // ImportType is still saved with the value passed in.
                    oData.bAppend("<Empty></Empty>");
                    break;
            }

            //speichern
            DynamicObject oConfigObject = new DynamicObject();
            // Returns 0 when no template has this name, which selects the insert branch below; the
            // lookup uses sFile as passed, before a handler could change File.
            int lTemplateID = DataMethods.glGetDBValue(oClientInfo, "TemplateID", "tdBaseImportTemplates", "TemplateName=" + sFile.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            oConfigObject.set_Prop("XML", oData.sString);
            oConfigObject.set_Prop("ImportType", sImportType);
            oConfigObject.set_Prop("File", sFile);
            oConfigObject.set_Prop("Desc", sDesc);


            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ASPImport", "Save", lTemplateID.ToString(), oConfigObject);

            // From here on the handler-adjusted values replace the locally built ones, including
            // the XML that is written to TemplateData.
            string sSaveData = oConfigObject.get_sProp("XML");
            sImportType = oConfigObject.get_sProp("ImportType");
            sFile = oConfigObject.get_sProp("File");
            sDesc = oConfigObject.get_sProp("Desc");

            FastString oSQL= new FastString();

            if (lTemplateID == 0)
            {
                // A new row gets its ID from glGetNextRecordID; the XML is not part of the INSERT
                // and is written afterwards with gbUpdateMemo.
                lTemplateID = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportTemplates");
                oSQL.bAppend("INSERT INTO tdBaseImportTemplates(TemplateID,ImportType,TemplateName,TemplateDesc) VALUES(");
                oSQL.bAppend(lTemplateID);
                oSQL.bAppend(",");
                oSQL.bAppend(sImportType.gs2Sql());
                oSQL.bAppend(",");
                oSQL.bAppend(sFile.gs2Sql(50));
                oSQL.bAppend(",");
                oSQL.bAppend(sDesc.gs2Sql(200));
                oSQL.bAppend(")");
            }
            else
            {
                // The UPDATE sets only ImportType and TemplateDesc, so a File value changed by a
                // handler does not rename an existing template.
                oSQL.bAppend("UPDATE tdBaseImportTemplates SET ImportType=");
                oSQL.bAppend(sImportType.gs2Sql());
                oSQL.bAppend(",TemplateDesc=");
                oSQL.bAppend(sDesc.gs2Sql(200));
                oSQL.bAppend(" WHERE TemplateID=");
                oSQL.bAppend(lTemplateID);
            }

            DataMethods2.glDBExecute(oClientInfo, oSQL.sString);
            // The memo is written by TemplateID, which is the ID just created or the one found by
            // name.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdBaseImportTemplates","TemplateData",sSaveData, "TemplateID="+ lTemplateID.ToString());

            // The values are set again before the after event, so its handlers see the same data
            // that was written to the database.
            oConfigObject.set_Prop("XML", sSaveData);
            oConfigObject.set_Prop("ImportType", sImportType);
            oConfigObject.set_Prop("File", sFile);
            oConfigObject.set_Prop("Desc", sDesc);

            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ASPImport", "Save", lTemplateID.ToString(), oConfigObject);

            // The method returns true on every path that reaches this line; it has no failure
            // return.
            return true;
        }

        //lade Dialogdaten für Template
        private static bool mbAddTemplateData(ClientInfo oClientInfo, string sImportType, string sNodeName, FastString oData)
        {
            // The key is sImportType + sNodeName, e.g. "Products" + "BaseProduct" gives
            // "ProductsBaseProduct", which is the same key gbLoadTemplate writes.
            XmlDocument oDocument = moLoadConfig(oClientInfo, sImportType, sNodeName);
            XmlNode oNode;

            if (oDocument != null)
            {
                // Only the first Call element is kept, wrapped in an element named after the
                // dialog, e.g. <BaseProduct><Call…/></BaseProduct>.
                oNode = oDocument.selectSingleNode("//Call");

                if (oNode != null)
                {
                    oData.bAppend("<");
                    oData.bAppend(sNodeName);
                    oData.bAppend(">");
                    oData.bAppend(oNode.xml);
                    oData.bAppend("</");
                    oData.bAppend(sNodeName);
                    oData.bAppend(">");
                    return true;
                } 
            }
            // Returns false and appends nothing when the settings contain no Call; gbSaveTemplate
            // ignores the result, so such dialogs are just missing from the template.
            return false;
        }
        //*************************************************************************
        public static bool gbLoadTemplate(ClientInfo oClientInfo,string sImportType, string sFile)
        {
            // An empty template name counts as success and leaves every client value untouched.
            if (sFile.bIsNullOrEmpty() == true) return true;

            // Loads by TemplateName only, matching gbSaveTemplate; "" is the default when no row
            // has this name.
            string sLoad = DataMethods.gsGetDBValue(oClientInfo, "TemplateData", "tdBaseImportTemplates", "TemplateName=" + DataTools.gsStr2Sql(sFile), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

        
            XmlDocument oDocument = new XmlDocument();
            oDocument.loadXML(sLoad);
            // sImportType must match the root written at save time, "Addresses" or "Products";
            // "Product" is mapped to "Products" as gbSaveTemplate does.
            if (sImportType == "Product") sImportType = "Products";
            XmlNode oNode = oDocument.selectSingleNode("//"+sImportType);

            // Each child of the root, e.g. <Country>, becomes the client value "Addresses" +
            // "Country" holding its Call element, which is the exact form moLoadConfig parses and
            // mbAddTemplateData searches with "//Call".
            foreach (XmlNode oTempNode in oNode.childNodes())
            {
                XmlNode oTemplate = oTempNode.selectSingleNode("Call");
                // The value is cleared before it is set, so the previous dialog setting under that
                // key is replaced rather than kept.
                ClientValues.gbClearClientValue(oClientInfo, sImportType+oTempNode.nodeName);
                ClientValues.gbSetClientValue(oClientInfo, sImportType+oTempNode.nodeName, oTemplate.xml);
            }
            return true;
        }
        //Dialogeinstellungen laden
        private static XmlDocument moLoadConfig(ClientInfo oClientInfo, string sImportType, string sKey)
        {
            // The default is the empty string; any exception from gsGetClientValue is swallowed
            // and leaves sConfig as "".
            string sConfig = "";

            try
            {
                sConfig = ClientValues.gsGetClientValue(oClientInfo, sImportType + sKey, "");
            }
            catch
            {
            }

            // A new document is returned even when sConfig is empty or cannot be parsed; callers
            // decide on content by searching it for a Call element.
            XmlDocument oXml = new XmlDocument();
            oXml.loadXML(sConfig);
            return oXml;
        }
        //*************************************************************************
        //liefert Textstring mit Importformat zum Export
        public static string gsExportFormat(ClientInfo oClientInfo, int lTemplateID)
        {
            // Returns the stored TemplateData XML unchanged, or "" when no row has this
            // TemplateID.
            return DataMethods.gsGetDBValue(oClientInfo, "TemplateData", "tdBaseImportTemplates", "TemplateID=" + lTemplateID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        //*************************************************************************
        //liefert den Dateinamen der Hochgeladenen Datei
        private static string msGetFileName(ClientInfo oClientInfo, string sFile)
        {
            // The base folder is sDocPath, then the gsEncryptString result of the current database
            // name, then "BaseImportTemplates"; GetFullPath resolves any "." or ".." segments
            // before the check below.
            string sBaseFolder = System.IO.Path.GetFullPath(System.IO.Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "BaseImportTemplates"));
            string sPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(sBaseFolder, sFile));
            // The trailing separator keeps a sibling folder such as "BaseImportTemplatesX" from
            // passing the prefix test.
            string sBasePrefix = sBaseFolder.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;

            // A name like "..\a.xml" resolves outside the base folder, fails this case-insensitive
            // prefix test and throws ArgumentException instead of returning a path.
            if (!sPath.StartsWith(sBasePrefix, System.StringComparison.OrdinalIgnoreCase))
            {
                throw new System.ArgumentException("Invalid file name.", "sFile");
            }

            return sPath;
        }
        //*************************************************************************
        //löscht temp. Datei
        private static void mFileDelete(ClientInfo oClientInfo, string sFile)
        {
            // The path goes through msGetFileName, so the same folder check applies here as it
            // does when the file is read.
            dorrador.Sys.FileObjects.FileSystem.DeleteFile(msGetFileName(oClientInfo, sFile), true);
        }
        //*************************************************************************
        //*************************************************************************
        //import Formatdatei
        public static int glImportFormat(ClientInfo oClientInfo, XmlDocument oXml,string sTemplateName, string sTemplateDesc)
        {
            //Prüfen ob Datei vom Typ Formatdatei für Import
            if (oXml == null || oXml.documentElement == null)
            {
                // On any rejection the method adds a translated message to oClientInfo.oErrors and
                // returns 0, which callers can treat as "no template created".
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler: ungültiges Dateiformat."));
                return 0;
            }

            XmlNode oNode = oXml.selectSingleNode("//Addresses");
            string sType;

            if (oNode == null)
            {
                //prüfen ob Produkte-Format
                oNode = oXml.selectSingleNode("//Products");
                if (oNode == null)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler: ungültiges Dateiformat."));
                    return 0;
                }
                sType = "Products";
            }
            else
            {
                sType = "Addresses";
            }
           
            //In DB speichern
            FastString oSQL = new FastString();
            // Always inserts a new row with the next record ID; unlike gbSaveTemplate, it does no
            // lookup by name first.
            int lTemplateID = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportTemplates");
            oSQL.bAppend("INSERT INTO tdBaseImportTemplates(TemplateID,ImportType,TemplateName,TemplateDesc) VALUES(");
            oSQL.bAppend(lTemplateID);
            oSQL.bAppend(",");
            oSQL.bAppend(sType.gs2Sql());
            oSQL.bAppend(",");
            oSQL.bAppend(sTemplateName.gs2Sql(50));
            oSQL.bAppend(",");
            oSQL.bAppend(sTemplateDesc.gs2Sql(200));
            oSQL.bAppend(")");

            DataMethods2.glDBExecute(oClientInfo, oSQL.sString);
            // The whole document's XML is stored, not only the matched Addresses or Products node,
            // so gbLoadTemplate finds the root again with "//" + type.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdBaseImportTemplates", "TemplateData", oXml.xml,"TemplateID=" + lTemplateID.ToString());
            return lTemplateID;
        }
        //*************************************************************************
        public static int glImportFormat(ClientInfo oClientInfo, string sFileName, string sTemplateName, string sTemplateDesc)
        {
            //speicherort
            string sOutFile = msGetFileName(oClientInfo,sFileName);

            string sMsg;
            //File laden
            using (System.IO.TextReader oReader = new System.IO.StreamReader(sOutFile))
            {
                sMsg=oReader.ReadToEnd();
            }
            
            // The uploaded file is deleted right after it is read, before the content is checked,
            // so it is gone even when the import fails below.
            mFileDelete(oClientInfo, sFileName);
            
            // An empty file adds "Fehler beim Lesen der Daten." and returns 0.
            if(string.IsNullOrEmpty(sMsg)==true)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Lesen der Daten."));
                return 0;
            }

            XmlDocument oXml = new XmlDocument();

            // Content that loadXML rejects is reported as an invalid format and returns 0;
            // otherwise the XmlDocument overload validates the root and stores the template.
            if(oXml.loadXML(sMsg)==false)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler: ungültiges Dateiformat."));
                return 0;
            }

            return glImportFormat(oClientInfo, oXml, sTemplateName, sTemplateDesc);
        }
    }
}
