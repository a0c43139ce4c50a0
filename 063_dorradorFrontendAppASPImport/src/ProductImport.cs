/*
 * Imports product master data from a delimited text source into the product tables. The settings
 * come from dialog XML that earlier steps store per section as client values under "Products" plus
 * a section name. gbImport opens an import record, hands the text stream to mbRunImport and then
 * closes the record. mbRunImport first turns the base-product, Intrastat and attribute mappings
 * into SQL templates that hold $...$ column placeholders. For each data row it then resolves or
 * creates looked-up master data, fills the placeholders and writes the product and its units, web
 * shop, catalog, attributes, prices, discounts, supplier data and descriptions. Created master
 * data is logged against mlImportID, which every helper reads, so gbImport has to set it before
 * the run starts.
 */
using System;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.Products;
using System.Data.Common;
using System.Globalization;
using dorrador.Sys.FileObjects;
using dorrador.BusinessTasks.Base.Updates.General;
using System.Collections.Generic;
using System.Linq;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.FrontendApp.ASPImport
{

	/// <summary>
	/// Keeps the state of one import run in public fields. gbImport is the entry point for a run;
	/// gbSaveTemplate, gbLoadTemplate, gbTemplateExists and gsGetTemplateList move the same
	/// client-value sections to and from tdBaseImportTemplates.
	/// </summary>
	public class ProductImport
	{
		/// <summary>
		/// ID of the tdBaseImports row for the current run. gbImport assigns it before mbRunImport
		/// starts, and the FromImport markers, the base-data log rows, the protocol lines and the
		/// events all read it, so it stays 0 until gbImport has run.
		/// </summary>
		public int mlImportID = 0;
		/// <summary>
		/// Name stored in tdBaseImports.ImportName, cut to 60 characters when quoted for the
		/// INSERT. It comes from the data-source dialog or falls back to a dated default text.
		/// </summary>
		public string msImportName = "";
		/// <summary>
		/// Description stored in tdBaseImports.ImportDesc. gbImport always sets it to the
		/// translated default text followed by today's date.
		/// </summary>
		public string msImportDesc = "";

		/// <summary>
		/// Runs one import from start to finish. The start record is written before the run and the
		/// end date after it, whatever happens in between. Returns mbRunImport's result, or false
		/// when opening the stream or the run throws.
		/// </summary>
		public bool gbImport(ClientInfo oClientInfo)
		{
			bool gbImportRet = default;
			XmlDocument loDoc = default;
			FileReader loTextStream = default;
			gbImportRet = false;
			// The data-source section supplies the import name here and is passed on to
			// ImportFile, which reads the source settings from it and later deletes the source
			// files.
			loDoc = moLoadConfig(oClientInfo, "GetDataSource");
			//import DefinitionName
			try {
                // If the dialog XML has no txtImportName node, selectSingleNode yields null and
                // reading .text throws, so the catch below takes over.
                msImportName = loDoc.selectSingleNode("//Params/DlgParams/txtImportName").text;
            } catch {
                // Fallback name: the translated default text plus today's date, the same text the
                // description gets on the next line.
                msImportName = Dictionary.gsTranslate(oClientInfo, "Artikelimport vom") + " " + DateTime.Today;
            }
			msImportDesc = Dictionary.gsTranslate(oClientInfo, "Artikelimport vom") + " " + DateTime.Today;
			// Import - Vorgang einstarten - Record
			{
				// Reserves the next record ID for tdBaseImports and also stores it as client value
				// ASPImport_ImportID for the session.
				mlImportID = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImports");
				ClientValues.gbSetClientValue(oClientInfo, "ASPImport_ImportID", mlImportID.ToString());
				// Writes the start record with ImportType "Products" and the current user. It has
				// to exist before the run, because the protocol and base-data log rows written
				// during the run point to this ImportID.
				var sql = "Insert Into tdBaseImports(ImportID,ImportType,ImportName,ImportDesc,UserInitials,ImportDate) VALUES (" + mlImportID + "," + DataTools.gsStr2Sql("Products") + "," + DataTools.gsStr2Sql(msImportName, 60) + "," + DataTools.gsStr2Sql(msImportDesc) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + DateTime.Now.gs2Sql(true) + ")";
				DataMethods2.glDBExecute(oClientInfo, sql);
			}
			try
			{
				// Opens the text source described by the data-source section. If this throws,
				// mbRunImport never runs and the method returns false.
				loTextStream = ImportFile.goGetTextStream(oClientInfo, loDoc);
				gbImportRet = mbRunImport(oClientInfo, loTextStream, loDoc);
				loTextStream.Close();
			}
			catch (Exception e)
			{
				// Logs the full exception and lets the method carry on, so the end date is still
				// written and the source files are still deleted.
				oClientInfo.LogSysEvent(e.ToString());
			}
			// Import - Vorgang Abbeenden - Record
			{
                // This update runs after both a successful and a failed run, so every import
                // record that was started also gets an ImportEndDate.
                var qp = new QueryParams("ImportID", mlImportID);
                qp.AddParamDateTime("ImportEndDate", DateTime.Now);
                // nicht ohne Params! Conversion failed when converting date and/or time from character string. in ASPImport Import Durchlauf nach 47 Sekunden.
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdBaseImports", "ImportEndDate=@ImportEndDate", "ImportID=@ImportID", qp);
			}
			// Removes the source files named in the data-source section, regardless of how the run
			// went.
			ImportFile.mDeleteSourceFiles(oClientInfo, loDoc);
			return gbImportRet;
		}
		/// <summary>
		/// True when tdBaseImportTemplates already has a row with this TemplateName, whatever its
		/// ImportType.
		/// </summary>
		public bool gbTemplateExists(ClientInfo oClientInfo, string sFile)
		{
			// prüft, ob Template schon existiert
			return DataMethods.gbDBExists(oClientInfo, "TemplateName", "tdBaseImportTemplates", "TemplateName=" + DataTools.gsStr2Sql(sFile),  wfEnumDataSources.wfDataSourceData);
		}
		/// <summary>
		/// Saves the current dialog sections as a named template. The Call XML of five sections
		/// (data source, base product, Intrastat, attributes, catalog) is wrapped in a
		/// &lt;Products&gt; root, and the template row with that name is then inserted or updated.
		/// </summary>
		public bool gbSaveTemplate(ClientInfo oClientInfo, string sFile)
		{
			// speichert das Template unter sFile
			XmlDocument loXMLLayout = default;
			// Collects the template XML as text. Each section is added as <SectionName> around
			// that section's Call element, which is the layout gbLoadTemplate reads back.
			string lsXMLTemplateData = string.Empty;
			loXMLLayout = new XmlDocument();
			lsXMLTemplateData = "<Products>";
			XmlDocument loDoc = default;
			// Each moLoadConfig call returns a fresh document built from the stored client value,
			// so removing nodes below does not change what is stored for the session.
			loDoc = moLoadConfig(oClientInfo, "GetDataSource");
			// Datenquelle
			XmlNode loCall = loDoc.selectSingleNode("//Call");
			// A section with no Call element (for example, a client value that was never stored)
			// is simply left out of the template.
			if (loCall != null) {
			// Call-Knoten, der Netsted ist
			XmlNode loNode = loCall.selectSingleNode("Params/DlgParams");
			XmlNode loChild = default;
			loChild = loNode.selectSingleNode("txtSource");
			// txtSource is taken out so the saved template does not carry the chosen source file
			// along with the mapping.
			loNode.removeChild(loChild);
			loChild = loNode.selectSingleNode("cboTemplates");
			// cboTemplates is taken out so the template does not carry the template selection
			// itself.
			loNode.removeChild(loChild);
			lsXMLTemplateData += "<GetDataSource>";
			// .xml gives the Call element with all its children as markup, which is what
			// gbLoadTemplate later stores back under the section key.
			lsXMLTemplateData += loCall.xml;
			lsXMLTemplateData += "</GetDataSource>";
			}
			// Basis Produkt
            loDoc = moLoadConfig(oClientInfo, "BaseProduct");
			loCall = loDoc.selectSingleNode("//Call");
			if (loCall != null) {
				lsXMLTemplateData += "<BaseProduct>";
				lsXMLTemplateData += loCall.xml;
				lsXMLTemplateData += "</BaseProduct>";
			}
			// Intrastat (als Kind von BaseProduct)
			loDoc = moLoadConfig(oClientInfo, "BaseProductIntraCommodity");
			loCall = loDoc.selectSingleNode("//Call");
			if ((loCall != null))
			{
				lsXMLTemplateData += "<BaseProductIntraCommodity>";
				lsXMLTemplateData += loCall.xml;
				lsXMLTemplateData += "</BaseProductIntraCommodity>";
			}
			// Atttribute
			loDoc = moLoadConfig(oClientInfo, "BaseAttributes");
			loCall = loDoc.selectSingleNode("//Call");
			if ((loCall != null))
			{
				lsXMLTemplateData += "<BaseAttributes>";
				lsXMLTemplateData += loCall.xml;
				lsXMLTemplateData += "</BaseAttributes>";
			}
			// Katalog
			loDoc = moLoadConfig(oClientInfo, "ProductCatalog");
			loCall = loDoc.selectSingleNode("//Call");
			if ((loCall != null))
			{
				lsXMLTemplateData += "<ProductCatalog>";
				lsXMLTemplateData += loCall.xml;
				lsXMLTemplateData += "</ProductCatalog>";
			}
			lsXMLTemplateData += "</Products>";
			// Parses the assembled text into loXMLLayout; the stored value below is still the
			// string lsXMLTemplateData.
			loXMLLayout.loadXML(lsXMLTemplateData);
			// DB einstarten - Record
            int lTemplateID = DataMethods.glGetDBValue(oClientInfo, "TemplateID", "tdBaseImportTemplates", "TemplateName=" + DataTools.gsStr2Sql(sFile), 0, wfEnumDataSources.wfDataSourceData);
			string lsSql = null;
            // New name: reserve an ID and insert the row with ImportType "Products". Existing
            // name: overwrite its data and reset its ImportType to "Products".
            if (lTemplateID == 0) {
				lTemplateID = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportTemplates");
                lsSql = "INSERT INTO tdBaseImportTemplates(TemplateID,ImportType,TemplateName,TemplateData) VALUES(" + lTemplateID + "," + DataTools.gsStr2Sql("Products") + "," + DataTools.gsStr2Sql(sFile) + "," + DataTools.gsStr2Sql(lsXMLTemplateData) + ")";
			} else
				lsSql = "UPDATE tdBaseImportTemplates SET ImportType=" + DataTools.gsStr2Sql("Products") + ", TemplateData=" + DataTools.gsStr2Sql(lsXMLTemplateData) + " WHERE TemplateID=" + lTemplateID;
			DataMethods2.glDBExecute(oClientInfo, lsSql);
			// Returns true once the statement has been executed; a failure shows up only as an
			// exception.
			return true;
		}
		/// <summary>
		/// Restores a saved template into the session's client values, so the following
		/// moLoadConfig calls see the template's settings.
		/// </summary>
		public bool gbLoadTemplate(ClientInfo oClientInfo, string sFile, HttpServerUtility oServer)
		{
			// An empty or null name leaves the current settings unchanged and still reports
			// success.
			if ((sFile.bIsNullOrEmpty()))
				return true;
			// Template aus sFile laden
			string lsXMLTemplateData = DataMethods.gsGetDBValue(oClientInfo, "TemplateData", "tdBaseImportTemplates", "TemplateName=" + DataTools.gsStr2Sql(sFile), "",  wfEnumDataSources.wfDataSourceData);
			XmlDocument loDoc = new XmlDocument();
			loDoc.loadXML(lsXMLTemplateData);
			XmlNode loProducts = loDoc.selectSingleNode("//Products");
			if ((loProducts != null))
			{
				// Each child of <Products> is one section (GetDataSource, BaseProduct, and so on).
				// Its element name is the section key.
				foreach (XmlNode Product in loProducts.childNodes())
				{
					// Datenquelle 
					XmlNode loCall = Product.selectSingleNode("Call");
					// Clears the old value first and then stores the section's Call XML under
					// "Products" plus the section name, which is the exact key moLoadConfig
					// builds.
					ClientValues.gbClearClientValue(oClientInfo, "Products" + Product.nodeName);
					ClientValues.gbSetClientValue(oClientInfo, "Products" + Product.nodeName, loCall.xml);
				}
			}
			return true;
		}
		/// <summary>
		/// Returns the names of all templates of one import type in TemplateName order. Each name
		/// is preceded by ";", for example ";Basic;Full", and the result is "" when there are none.
		/// </summary>
		public string gsGetTemplateList(ClientInfo oClientInfo, string sImportType)
		{
			// Templates lesen
			string lsList = string.Empty;
			Recordset loRs = default;
            loRs = DataMethods.grsGetDBRecordset(oClientInfo, "TemplateName", "tdBaseImportTemplates", "ImportType=" + DataTools.gsStr2Sql(sImportType), "", "TemplateName",  wfEnumDataSources.wfDataSourceData);
			while (!loRs.EOF)
			{
				// The separator is written before each name, so the result starts with ";" when it
				// is not empty.
				lsList += ";" + loRs.get_Fields("TemplateName").sValue;
				loRs.MoveNext();
			}
			loRs.Close();
			return lsList;
		}
		// Interne Methoden
		private void gLogBaseDataCreated(ClientInfo oClientInfo, string sEntity, string sKey, string sDisplay)
		{
			// neu angelegte Stammdaten werden protokolliert
			int lNewId = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportBaseDataCreated");
			// Each log row gets its own record ID; Entity names the kind of data, KeyName its key
			// and KeyDisplay an optional display text.
			string sql = "INSERT INTO tdBaseImportBaseDataCreated(ImportDataID,ImportID,Entity,KeyName,KeyDisplay) VALUES(" + lNewId + "," + mlImportID + "," + DataTools.gsStr2Sql(sEntity) + "," + DataTools.gsStr2Sql(sKey) + "," + DataTools.gsStr2Sql(sDisplay) + ")";
			DataMethods2.glDBExecute(oClientInfo, sql);
		}
		/// <summary>
		/// Short form without a display text; stores "".
		/// </summary>
		private void gLogBaseDataCreated(ClientInfo oClientInfo, string sEntity, string sKey)
		{
			gLogBaseDataCreated(oClientInfo, sEntity, sKey, "");
		}
		/// <summary>
		/// Overload for numeric keys; the key is stored as its decimal text.
		/// </summary>
		private void gLogBaseDataCreated(ClientInfo oClientInfo, string sEntity, int lKey)
		{
			gLogBaseDataCreated(oClientInfo, sEntity, lKey.ToString(), "");
		}
		/// <summary>
		/// Numeric key with a display text; converts the key to text and passes it to the string
		/// overload.
		/// </summary>
		private void gLogBaseDataCreated(ClientInfo oClientInfo, string sEntity, int lKey, string sDisplay)
		{
			gLogBaseDataCreated(oClientInfo, sEntity, lKey.ToString(), sDisplay);
		}
		/// <summary>
		/// Loads one dialog section as an XML document from client value "Products" plus sKey.
		/// Every helper reads its settings through this method, so the key names must match those
		/// gbLoadTemplate writes.
		/// </summary>
		private XmlDocument moLoadConfig(ClientInfo oClientInfo, string sKey)
		{
			string sXml = "";
			try
			{
				// For example, sKey "BaseProduct" reads "ProductsBaseProduct". If the read throws,
				// sXml keeps its starting value "".
				sXml = ClientValues.gsGetClientValue(oClientInfo, "Products" + sKey, "");
			}
			catch
			{
			}
			// A new document is built on every call, so callers may change it without affecting
			// the stored value or other callers.
			XmlDocument loDoc = new XmlDocument();
			loDoc.loadXML(sXml);
			return loDoc;
		}
		/// <summary>
		/// Builds a lookup of column types for tdProducts and tdAttributeValues. The key is
		/// "table.column" and the value is "&lt;numeric field type&gt;:&lt;size&gt;", which
		/// mbRunImport splits on ":".
		/// </summary>
		private Collection moGetColTypes(ClientInfo oClientInfo)
		{
			Collection moGetColTypesRet = default;
			moGetColTypesRet = new Collection();
			// The condition 0=1 returns no rows but still gives the recordset's field list with
			// types and sizes.
			var rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "0=1", "", "",  wfEnumDataSources.wfDataSourceData);
			foreach (Field loField in rs.Fields)
				moGetColTypesRet.Add(((int) loField.Type).ToString() + ":" + loField.Size, "tdProducts." + loField.Name, -1, -1);
			// Attribute columns are keyed with the "tdAttributeValues." prefix, which the
			// attribute loop adds before its lookups.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", "0=1", "", "",  wfEnumDataSources.wfDataSourceData);
			foreach (Field loField in rs.Fields)
				moGetColTypesRet.Add(((int) loField.Type).ToString() + ":" + loField.Size, "tdAttributeValues." + loField.Name, -1, -1);
			return moGetColTypesRet;
		}

		/// <summary>
		/// Main import loop. It builds INSERT/UPDATE templates from the dialog mappings once, then
		/// reads rows until the stream ends, filling placeholders and writing each product with its
		/// dependent data. It always returns true; failures are logged, written to the protocol and
		/// mark bErrors, which decides whether the protocol is deleted at the end.
		/// </summary>
		private bool mbRunImport(ClientInfo oClientInfo, FileReader oTextStream, XmlDocument oXML)
		{
			XmlDocument loProductDoc = default;
			XmlDocument loAttrDoc = default;
			XmlNode loNode = null;
			XmlNode loLayoutNode = null;
			string lsSqlFields = null;
			string lsSqlValues = null;
			string lsReplace = null;
			string lsReplSource = null;
			// Comma-separated list of placeholders for every mapped column, in dialog order. After
			// the split it is asReplace, and the index into it is shared with asReplaceTypes and
			// asReplFieldsAlt.
			string lsReplaceFields = string.Empty;
			// Semicolon-separated "type:size" entries, one per placeholder in lsReplaceFields,
			// used by the generic replacement branch.
			string lsReplaceTypes = null;
			string[] asReplace = null;
			string[] asReplaceTypes = null;
			string lsFieldContent = string.Empty;
			int llIndex = 0;
			string lsSQL = string.Empty;
			Collection loColTypes = default;
			int llSqlResult = 0;
			string lsUpdateFields = null;
			int llUpdateProducts = 0;
			bool bUseManufacturerNumber = false;
			string[] asFieldContent = null;
			string[] lsFun = null;
			string temp = null;
			string[] asReplFieldsAlt = null;
			// Semicolon-separated default texts, one per placeholder. After the split it is
			// asReplFieldsAlt, the fallback when a cell gives no usable value.
			string lsFieldAddInfo = string.Empty;
			// Each lsDefault... variable holds the placeholder built for that field's mapped
			// column, for example "$1-3$" for a product group in column 3. It stays empty when the
			// field is not mapped, and it is compared with asReplace entries to choose the special
			// handling.
			string lsDefaultProductType = string.Empty;
			string lsDefaultProductGroup = string.Empty;
			string lsDefaultRevCode = string.Empty;
			string lsDefaultExpCode = string.Empty;
			string lsDefaultSalesUnit = string.Empty;
			string lsDefaultSalesPriceUnit = string.Empty;
			string lsDefaultPriceBaseUnit = string.Empty;
			string lsDefaultTempProductNumber = string.Empty;
			string lsDefaultBaseDecimals = string.Empty;
			string lsDefaultConsumptionUnit = string.Empty;
			string lsDefaultStockUnit = string.Empty;
			string lsDefaultSalesAccount = null;
			string lsDefaultPurchaseAccount = null;
			string lsDefaultDivision = null;
			string lsDefaultNotCashDiscountable = null;
			string lsDefaultSalesBundleQuantity = null;
			string lsDefaultWeightUnit = string.Empty;
			string lsDefaultPriceGroup = string.Empty;
			string lsDefaultUnitName = string.Empty;
			string lsDefaultWarehouse = string.Empty;
			string lsDefaultTaxation = string.Empty;
			string lsDefaultQuantityFormula = string.Empty;
			string lsDefaultProductState = string.Empty;
			string lsDefaultProposalFlag = string.Empty;
			string lsDefaultPriceUnit = string.Empty;
			string lsDefaultManufacturer = string.Empty;
			string lsDefaultManufacturerNumber = string.Empty;
			string lsDefaultMainSupplier = string.Empty;
			// Main supplier ID. It is set from the dialog value when no column is mapped, or per
			// row by the MainSupplier placeholder, and it is not reset between rows.
			int llSupplierID = 0;
			// Manufacturer ID from the dialog value when no manufacturer column is mapped.
			// mlGetProductIdFromManufacturer prefers it over a per-row lookup.
			int llManufacturerID = 0;
			int llColumn = 0;
			string lsLookup = null;
			string lsInsertSql = null;
			string[] asType = null;
			bool bConvertNumber = false;
			string lsProductNumber = null;
			bool bErrors = false;
			bool bConvertCRLF = false;
			// Default product type passed to msConvertProductType when a cell value has no
			// mapping; mbConvertNumbers overwrites it from the start dialog.
			int llProductType = 1;
			// Holds the EAN field's final SQL value. When the EAN column is mapped this is the
			// quoted placeholder, from which the column index is read later.
			string lsEANReplace = string.Empty;
			try
			{
				// Reads three start-dialog options: whether product numbers are reformatted
				// (return value), the default product type and whether line breaks in texts become
				// <BR>.
				bConvertNumber = mbConvertNumbers(oClientInfo, ref llProductType, ref bConvertCRLF);
				// Seed lists for the INSERT. Every mapped or defaulted field appends ",column"
				// here and ",value" to lsSqlValues, so both lists stay the same length.
				lsSqlFields = "tdProducts.FromImport,tdProducts.CreationDate,tdProducts.CreationUser";
				lsSqlValues = mlImportID + "," + DataTools.gsDateTime2Sql(DateTime.Now) + "," + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
				// SET list for updates of existing products, seeded with change date, change user
				// and FromImportUpdated; mapped fields are appended as ",column=value".
				lsUpdateFields = "ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now) + ",ChangeUser=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
				lsUpdateFields = lsUpdateFields + ",FromImportUpdated=" + mlImportID;
				// The ProductImportMarker setting chooses what updated products get in FromImport:
				// 1 writes this import's ID, 2 leaves the column alone, and any other value writes
				// -1.
				int ml = GeneralProperties.glGetGeneralProperty(oClientInfo, "ProductImportMarker", null);
				switch (ml)
				{
					case 1:
						lsUpdateFields = lsUpdateFields + ",FromImport=" + mlImportID;
						break;
					case 2:
						break;
					default:
						lsUpdateFields = lsUpdateFields + ",FromImport=-1";
						break;
				}
				lsReplaceTypes = string.Empty;
				// Type lookup for all target columns, built once per run and used by every mapping
				// loop below.
				loColTypes = moGetColTypes(oClientInfo);
				loProductDoc = moLoadConfig(oClientInfo, "BaseProduct");
				// DlgParams holds the mapping nodes. A node named cbo_<table.column> has the
				// source column index as its text, and companion nodes carry the defaults.
				loLayoutNode = loProductDoc.selectSingleNode("//Call/Params/DlgParams");
				string lsDefaultIntraCommodity = string.Empty;
				string lsDefaultCountryOriginID = string.Empty;
				string lsDefaultRegionOriginID = string.Empty;
				bool bReOrg = false;
				// Cleared at the start so the re-org marker set further down only reflects this
				// run.
				ClientValues.gbClearClientValue(oClientInfo, "ProductImport_ProductReOrgImportID");
				// Maps a tdProducts column that names a unit to the source column holding that
				// unit's conversion factor; it is used after each product is written.
				Dictionary<string, string> productUnitFields = new Dictionary<string, string>();
				// Key: source column for the web shop flag, -1 when none. Value: default flag from
				// the Combo node, null when none.
				KeyValuePair<int, bool?> webStatus = new KeyValuePair<int, bool?>(-1, null);
				// Key: source column for the catalog, -1 when none. Value: default catalog ID from
				// the txt node, 0 when none.
				KeyValuePair<int, int> productCatalog = new KeyValuePair<int, int>(-1, 0);
				bool bUseField = false;
				bool bFromDefault = false;

				// Artikelfelder
				foreach (XmlNode Child in loLayoutNode.childNodes())
				{
					bUseField = false;
					temp = "";
					lsReplace = "";
					lsReplSource = "";
					// Only cbo_ nodes whose names do not end in "Combo" are mappings. Combo and
					// txt nodes hold defaults and are read through the mapping node.
					if (StringFunctions.Left(Child.nodeName, 4) == "cbo_" && StringFunctions.Right(Child.nodeName, 5) != "Combo")
					{
						// Removes the "cbo_" prefix, leaving "table.column" (or
						// "table.column.extra" for units), which is then split on ".".
						lsReplace = StringFunctions.Right(Child.nodeName, StringFunctions.Len(Child.nodeName) - 4);
						// The node text is the selected source column index, or empty when the
						// user chose a fixed value instead.
						lsReplSource = Child.text;
						lsFun = StringFunctions.Split(lsReplace, ".");
						// Unit conversions are only collected here (target column name to source
						// column) and never enter the product SQL, hence the continue.
						if (lsFun[0] == "tdProductUnits")
						{
							if (lsFun[1] == "UnitConversion" && !string.IsNullOrEmpty(lsReplSource))
								productUnitFields.Add(lsFun[2], lsReplSource);
							continue;
						}
						// The web shop flag is handled after each product is written, so here only
						// its column and default are recorded.
						if (lsFun[0] == "tdWebShopProducts")
						{
							int llWebStatusColumn = -1;
							if (!string.IsNullOrEmpty(lsReplSource))
								llWebStatusColumn = DataTypeFunctions.glCInt(lsReplSource);
							bool? lbWebStatus = null;
							loNode = loLayoutNode.selectSingleNode(Child.nodeName + "Combo");
							if (loNode != null && !string.IsNullOrWhiteSpace(loNode.text))
								lbWebStatus = DataTypeFunctions.gbCBool(loNode.text);
							webStatus = new KeyValuePair<int, bool?>(llWebStatusColumn, lbWebStatus);
							continue;
						}
						// Catalog assignment is also handled per row later. A mapped column may be
						// combined with a default catalog from the txt node.
						if (lsFun[0] == "tdProductCatalogProducts")
						{
							if (!string.IsNullOrEmpty(lsReplSource))
							{
								int llCatalogColumn = DataTypeFunctions.glCInt(lsReplSource);
								// A column of -1 or less leaves productCatalog unchanged.
								if (llCatalogColumn > -1)
								{
									int llDefaultCatalog = 0;
									loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName.Substring(3));
									if (loNode != null && !string.IsNullOrWhiteSpace(loNode.text))
										llDefaultCatalog = DataTypeFunctions.glCInt(loNode.text);
									productCatalog = new KeyValuePair<int, int>(llCatalogColumn, llDefaultCatalog);
								}
							}
							else
							{
								// No column mapped: only a positive default catalog ID is kept,
								// stored with key -1 so every row gets that catalog.
								loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName.Substring(3));
								if (loNode != null && !string.IsNullOrWhiteSpace(loNode.text))
								{
									int llDefaultCatalog = DataTypeFunctions.glCInt(loNode.text);
									if (llDefaultCatalog > 0)
										productCatalog = new KeyValuePair<int, int>(-1, llDefaultCatalog);
								}
							}
							continue;
						}
						// Looks for the default in this order: <node>Combo, then txt<node>Text,
						// then txt plus the node name without "cbo". For cbo_tdProducts.Unit these
						// are cbo_tdProducts.UnitCombo, txtcbo_tdProducts.UnitText and
						// txt_tdProducts.Unit.
						loNode = loLayoutNode.selectSingleNode(Child.nodeName + "Combo");
						if (loNode == null)
						{
							loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName + "Text");
							if (loNode == null)
								loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName.Substring(3));
						}
						if (loNode != null)
							temp = StringFunctions.Trim(loNode.text);
						// No source column: the field gets the fixed value from the default node,
						// if there is one.
						if (StringFunctions.Trim(lsReplSource).bIsNullOrEmpty() || DataTypeFunctions.IsDBNull(lsReplSource))
						{
							// keine Spalte zugeordnet -> Vorgabewert
							bUseField = false;
							if (loNode != null)
								lsReplSource = loNode.text;
							// Fixed manufacturer and supplier values are also kept as IDs, for
							// product matching and for the supplier section later.
							if (lsReplace == "tdProducts.ManufacturerID")
								llManufacturerID = DataTypeFunctions.glCInt(lsReplSource);
							if (lsReplace == "tdProducts.MainSupplier")
								llSupplierID = DataTypeFunctions.glCInt(lsReplSource);
						}
						else
						{
							// Mapped column: the value becomes a placeholder. Fields with special
							// handling get a numbered prefix ("$n-col$") and the rest the plain
							// form ("$col$"); the chosen placeholder is also stored in the field's
							// lsDefault variable.
							bUseField = true;
							switch (lsFun[1])
							{
								case "ProductGroup":
									// Example: product group from column 3 gives "$1-3$". The row
									// loop finds it equal to lsDefaultProductGroup and resolves it
									// through tdProductGroups.
									lsReplSource = "$1-" + lsReplSource + "$";
									lsDefaultProductGroup = lsReplSource;
									break;
								case "BaseUnit":
									lsReplSource = "$2-" + lsReplSource + "$";
									lsDefaultUnitName = lsReplSource;
									break;
								case "Warehouse":
									lsReplSource = "$3-" + lsReplSource + "$";
									lsDefaultWarehouse = lsReplSource;
									break;
								case "Taxation":
									lsReplSource = "$4-" + lsReplSource + "$";
									lsDefaultTaxation = lsReplSource;
									break;
								case "PriceUnit":
									lsReplSource = "$5-" + lsReplSource + "$";
									lsDefaultPriceUnit = lsReplSource;
									break;
								case "ManufacturerID":
									lsReplSource = "$6-" + lsReplSource + "$";
									lsDefaultManufacturer = lsReplSource;
									break;
								case "MainSupplier":
									lsReplSource = "$7-" + lsReplSource + "$";
									lsDefaultMainSupplier = lsReplSource;
									break;
								case "PriceGroup":
									lsReplSource = "$8-" + lsReplSource + "$";
									lsDefaultPriceGroup = lsReplSource;
									break;
								case "ManufacturerNumber":
									lsReplSource = "$9-" + lsReplSource + "$";
									lsDefaultManufacturerNumber = lsReplSource;
									break;
								case "ProductType":
									lsReplSource = "$10-" + lsReplSource + "$";
									lsDefaultProductType = lsReplSource;
									break;
								case "RevenueCode":
									lsReplSource = "$11-" + lsReplSource + "$";
									lsDefaultRevCode = lsReplSource;
									break;
								case "ExpenseCode":
									lsReplSource = "$12-" + lsReplSource + "$";
									lsDefaultExpCode = lsReplSource;
									break;
								case "ProposalFlag":
									lsReplSource = "$13-" + lsReplSource + "$";
									lsDefaultProposalFlag = lsReplSource;
									break;
								case "SalesUnit":
									lsReplSource = "$14-" + lsReplSource + "$";
									lsDefaultSalesUnit = lsReplSource;
									break;
								case "SalesPriceUnit":
									lsReplSource = "$15-" + lsReplSource + "$";
									lsDefaultSalesPriceUnit = lsReplSource;
									break;
								case "WeightUnit":
									lsReplSource = "$16-" + lsReplSource + "$";
									lsDefaultWeightUnit = lsReplSource;
									break;
								case "ConsumptionUnit":
									lsReplSource = "$17-" + lsReplSource + "$";
									lsDefaultConsumptionUnit = lsReplSource;
									break;
								case "IntraCommodityID":
									lsReplSource = "$18-" + lsReplSource + "$";
									lsDefaultIntraCommodity = lsReplSource;
									break;
								case "StockUnit":
									lsReplSource = "$19-" + lsReplSource + "$";
									lsDefaultStockUnit = lsReplSource;
									break;
								case "QuantityFormula":
									lsReplSource = "$20-" + lsReplSource + "$";
									lsDefaultQuantityFormula = lsReplSource;
									break;
								case "ProductState":
									lsReplSource = "$21-" + lsReplSource + "$";
									lsDefaultProductState = lsReplSource;
									break;
								case "PriceBaseUnit":
									lsReplSource = "$22-" + lsReplSource + "$";
									lsDefaultPriceBaseUnit = lsReplSource;
									break;
								case "ProductNumber":
									lsReplSource = "$23-" + lsReplSource + "$";
									lsDefaultTempProductNumber = lsReplSource;
									break;
								case "BaseDecimals":
									lsReplSource = "$24-" + lsReplSource + "$";
									lsDefaultBaseDecimals = lsReplSource;
									break;
								case "SalesAccountID":
									lsReplSource = "$25-" + lsReplSource + "$";
									lsDefaultSalesAccount = lsReplSource;
									break;
								case "PurchaseAccountID":
									lsReplSource = "$26-" + lsReplSource + "$";
									lsDefaultPurchaseAccount = lsReplSource;
									break;
								case "Division":
									lsReplSource = "$27-" + lsReplSource + "$";
									lsDefaultDivision = lsReplSource;
									break;
								case "NotCashDiscountable":
									lsReplSource = "$28-" + lsReplSource + "$";
									lsDefaultNotCashDiscountable = lsReplSource;
									break;
								case "SalesBundleQuantity":
									lsReplSource = "$29-" + lsReplSource + "$";
									lsDefaultSalesBundleQuantity = lsReplSource;
									break;
								default:
									// Plain fields get "$col$", for example "$5$" for column 5.
									// These go through the generic branch and are converted by
									// column type.
									lsReplSource = "$" + lsReplSource + "$";
									break;
							}
							// Appends the placeholder to the list that becomes asReplace; its
							// index here is the index used for types and defaults.
							if (lsReplaceFields.bIsNotNullOrEmpty())
								lsReplaceFields = lsReplaceFields + ",";
							lsReplaceFields = lsReplaceFields + lsReplSource;
							if (lsReplace.bIsNullOrEmpty())
								lsReplSource = "";
						}
					}
					// True when the value is still empty although a target field exists; the
					// trimmed default text is then used.
					bFromDefault = (StringFunctions.Trim(lsReplSource).bIsNullOrEmpty() || DataTypeFunctions.IsDBNull(lsReplSource)) && StringFunctions.Trim(lsReplace).bIsNotNullOrEmpty();
					if (bFromDefault)
						lsReplSource = temp;
					// Empty values are left out of both the INSERT and the UPDATE, so the column
					// keeps its database default or existing value.
					if (lsReplSource.bIsNotNullOrEmpty())
					{
						lsSqlFields = lsSqlFields + ",";
						lsSqlValues = lsSqlValues + ",";
						lsSqlFields = lsSqlFields + lsReplace;
						// Only placeholders add entries to the type and default lists, which keeps
						// them aligned with lsReplaceFields.
						if (bUseField && StringFunctions.Left(lsReplSource, 1) == "$")
						{
							if (lsReplaceTypes.bIsNotNullOrEmpty())
								lsReplaceTypes = lsReplaceTypes + ";";
							lsReplaceTypes = lsReplaceTypes + Convert.ToString(loColTypes[lsReplace]);
							if (loNode != null)
								lsFieldAddInfo = lsFieldAddInfo + loNode.text;
							lsFieldAddInfo = lsFieldAddInfo + ";";
						}
						asType = StringFunctions.Split(Convert.ToString(loColTypes[lsReplace]), ":");
						// The first part of the "type:size" entry picks the conversion.
						DataTypeFunctions.wfEnumDataTypes leType = (DataTypeFunctions.wfEnumDataTypes)DataTypeFunctions.glCInt(asType[0]);
						// String columns are quoted, and so are placeholders for them. That is why
						// later code replaces "'" + placeholder + "'" with NULL when no value is
						// found.
						if (leType == DataTypeFunctions.wfEnumDataTypes.wfEString)
							lsReplSource = lsReplSource.gs2Sql();
						else if (!lsReplSource.StartsWith("$") && !lsReplSource.EndsWith("$"))
						{
							// nicht falls Platzhalter
							switch (leType)
							{
								case DataTypeFunctions.wfEnumDataTypes.wfENumber:
									lsReplSource = DataTypeFunctions.glCInt(lsReplSource).ToString();
									break;
								case DataTypeFunctions.wfEnumDataTypes.wfECurrency:
									if (DataTypeFunctions.IsNumeric(lsReplSource))
										lsReplSource = DataTypeFunctions.Str(Convert.ToDecimal(DataTypeFunctions.gsGetLocalNumberString(lsReplSource)));
									else
										lsReplSource = "0";
									break;
							}
						}
						lsSqlValues = lsSqlValues + lsReplSource;
						// BaseUnit and ProductType never go into the UPDATE list, so they are only
						// set when a product is created.
						if (lsReplace != "tdProducts.BaseUnit" && lsReplace != "tdProducts.ProductType")
						{
							// For RevenueBase, ReplaceMeanPurchasePrice and ReplaceNullValuation,
							// a value taken from a default only goes into the INSERT and not into
							// updates.
							bool bUpdate = !bFromDefault || (lsReplace != "tdProducts.RevenueBase" && lsReplace != "tdProducts.ReplaceMeanPurchasePrice" && lsReplace != "tdProducts.ReplaceNullValuation");
							if (bUpdate)
								lsUpdateFields = lsUpdateFields + "," + lsReplace + "=" + lsReplSource;
						}
						// Writing any of these three fields marks the run for re-organisation,
						// published after the loop.
						bReOrg = bReOrg || lsReplace == "tdProducts.RevenueBase" || lsReplace == "tdProducts.ReplaceMeanPurchasePrice" || lsReplace == "tdProducts.ReplaceNullValuation";
					}
					// Keeps the EAN value as written to SQL, for example "'$7$'". The row loop
					// removes "'$" and "$'" to get column 7.
					if (lsReplace == "tdProducts.EANNumber")
						lsEANReplace = lsReplSource;
				}
				if (bReOrg)
					ClientValues.gbSetClientValue(oClientInfo, "ProductImport_ProductReOrgImportID", mlImportID.ToString());

				// Intrastat
				if (!string.IsNullOrEmpty(lsDefaultIntraCommodity))
				{
					XmlDocument loIntraDoc = moLoadConfig(oClientInfo, "BaseProductIntraCommodity");
					loLayoutNode = loIntraDoc.selectSingleNode("//Call/Params/DlgParams");
					// Same scheme as the product fields, with two numbered codes for the origin
					// country and region. Every value written here also goes into the UPDATE list.
					foreach (XmlNode Child in loLayoutNode.childNodes())
					{
						bool lbUse = false;
						temp = "";
						lsReplace = "";
						lsReplSource = "";
						if (StringFunctions.Left(Child.nodeName, 4) == "cbo_" && StringFunctions.Right(Child.nodeName, 5) != "Combo")
						{
							lsReplace = StringFunctions.Right(Child.nodeName, StringFunctions.Len(Child.nodeName) - 4);
							lsReplSource = Child.text;
							lsFun = StringFunctions.Split(lsReplace, ".");
							// The default node is looked up as <node>Combo or txt<node>Text; there
							// is no third form here.
							loNode = loLayoutNode.selectSingleNode(Child.nodeName + "Combo");
							if (loNode == null)
								loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName + "Text");
							if (loNode != null)
								temp = StringFunctions.Trim(loNode.text);
							if (StringFunctions.Trim(lsReplSource).bIsNullOrEmpty() || DataTypeFunctions.IsDBNull(lsReplSource))
							{
								lbUse = false;
								if (loNode != null)
									lsReplSource = loNode.text;
								else
								{
									loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName + "Text");
									if (loNode != null)
										lsReplSource = loNode.text;
								}
							}
							else
							{
								lbUse = true;
								switch (lsFun[1])
								{
									case "IntraCountry_OriginID":
										// The origin country gets "$19-col$", which the row loop
										// matches through lsDefaultCountryOriginID and resolves
										// through tdCountries.
										lsReplSource = "$19-" + lsReplSource + "$";
										lsDefaultCountryOriginID = lsReplSource;
										break;
									case "IntraRegion_OriginID":
										// The origin region gets "$20-col$" and is resolved
										// through tdIntraDeliveryTerms by number or name.
										lsReplSource = "$20-" + lsReplSource + "$";
										lsDefaultRegionOriginID = lsReplSource;
										break;
									default:
										lsReplSource = "$" + lsReplSource + "$";
										break;
								}
								if (lsReplaceFields.bIsNotNullOrEmpty())
									lsReplaceFields = lsReplaceFields + ",";
								lsReplaceFields = lsReplaceFields + lsReplSource;
								if (lsReplace.bIsNullOrEmpty())
									lsReplSource = "";
							}
						}
						if ((StringFunctions.Trim(lsReplSource).bIsNullOrEmpty() || DataTypeFunctions.IsDBNull(lsReplSource)) && StringFunctions.Trim(lsReplace).bIsNotNullOrEmpty())
							lsReplSource = temp;
						if (lsReplSource.bIsNotNullOrEmpty())
						{
							lsSqlFields = lsSqlFields + ",";
							lsSqlValues = lsSqlValues + ",";
							lsSqlFields = lsSqlFields + lsReplace;
							if (lbUse && StringFunctions.Left(lsReplSource, 1) == "$")
							{
								if (lsReplaceTypes.bIsNotNullOrEmpty())
									lsReplaceTypes = lsReplaceTypes + ";";
								lsReplaceTypes = lsReplaceTypes + Convert.ToString(loColTypes[lsReplace]);
								if (loNode != null)
									lsFieldAddInfo = lsFieldAddInfo + loNode.text;
								lsFieldAddInfo = lsFieldAddInfo + ";";
							}
							asType = StringFunctions.Split(Convert.ToString(loColTypes[lsReplace]), ":");
							DataTypeFunctions.wfEnumDataTypes leType = (DataTypeFunctions.wfEnumDataTypes)DataTypeFunctions.glCInt(asType[0]);
							if (leType == DataTypeFunctions.wfEnumDataTypes.wfEString)
								lsReplSource = lsReplSource.gs2Sql();
							else if (!lsReplSource.StartsWith("$") && !lsReplSource.EndsWith("$"))
							{
								switch (leType)
								{
									case DataTypeFunctions.wfEnumDataTypes.wfENumber:
										lsReplSource = DataTypeFunctions.glCInt(lsReplSource).ToString();
										break;
									case DataTypeFunctions.wfEnumDataTypes.wfECurrency:
										if (DataTypeFunctions.IsNumeric(lsReplSource))
											lsReplSource = DataTypeFunctions.Str(Convert.ToDecimal(DataTypeFunctions.gsGetLocalNumberString(lsReplSource)));
										else
											lsReplSource = "0";
										break;
								}
							}
							lsSqlValues = lsSqlValues + lsReplSource;
							// Unlike the product loop, Intrastat values are always added to the
							// UPDATE list.
							lsUpdateFields = lsUpdateFields + "," + lsReplace + "=" + lsReplSource;
						}
					}
				}

				// Attribute
				string lsAttrReplaceFields = "";
				string lsAttrSqlFields = "";
				string lsAttrSqlValues = "";
				string lsAttrUpdateFields = "";
				string lsAttrUpdateRow = "";
				string lsAttrValuesRow = "";
				string lsAttrInsertSql = null;
				loAttrDoc = moLoadConfig(oClientInfo, "BaseAttributes");
				loLayoutNode = loAttrDoc.selectSingleNode("//Call/Params/DlgParams");
				foreach (XmlNode Child in loLayoutNode.childNodes())
				{
					bool lbUse = false;
					string lsAttrReplace = "";
					string lsAttrSource = "";
					// Attribute mappings use the same cbo_ node naming as the product fields, for
					// example cbo_tdAttributeValues.Attr_Color.
					if (StringFunctions.Left(Child.nodeName, 4) == "cbo_" && StringFunctions.Right(Child.nodeName, 5) != "Combo")
					{
						lsAttrReplace = StringFunctions.Right(Child.nodeName, StringFunctions.Len(Child.nodeName) - 4);
						lsAttrSource = Child.text;
						loNode = loLayoutNode.selectSingleNode(Child.nodeName + "Combo");
						// No source column: the Combo default, or else the txt…Text default,
						// becomes a literal value.
						if (StringFunctions.Trim(lsAttrSource).bIsNullOrEmpty() || DataTypeFunctions.IsDBNull(lsAttrSource))
						{
							lbUse = false;
							if (loNode != null)
								lsAttrSource = loNode.text;
							else
							{
								loNode = loLayoutNode.selectSingleNode("txt" + Child.nodeName + "Text");
								if (loNode != null)
									lsAttrSource = loNode.text;
							}
						}
						else
						{
							lbUse = true;
							// Mapped attribute columns always use the plain "$col$" placeholder,
							// in the same order as lsAttrReplaceFields.
							lsAttrSource = "$" + lsAttrSource + "$";
							if (lsAttrReplaceFields.bIsNotNullOrEmpty())
								lsAttrReplaceFields = lsAttrReplaceFields + ",";
							lsAttrReplaceFields = lsAttrReplaceFields + lsAttrSource;
						}
					}
					if (lsAttrSource.bIsNotNullOrEmpty())
					{
						string[] asAttrName = StringFunctions.Split(lsAttrReplace, ".");
						lsAttrSqlFields = lsAttrSqlFields + ",";
						lsAttrSqlValues = lsAttrSqlValues + ",";
						lsAttrSqlFields = lsAttrSqlFields + lsAttrReplace;
						// Looks up the column type under "tdAttributeValues." plus the part after
						// the dot; only string columns are quoted, placeholders included.
						asType = StringFunctions.Split(Convert.ToString(loColTypes["tdAttributeValues." + asAttrName[1]]), ":");
						if ((DataTypeFunctions.wfEnumDataTypes)DataTypeFunctions.glCInt(asType[0]) == DataTypeFunctions.wfEnumDataTypes.wfEString)
							lsAttrSource = DataTools.gsStr2Sql(lsAttrSource);
						lsAttrSqlValues = lsAttrSqlValues + lsAttrSource;
						if (lsAttrUpdateFields.bIsNotNullOrEmpty())
							lsAttrUpdateFields = lsAttrUpdateFields + ",";
						lsAttrUpdateFields = lsAttrUpdateFields + lsAttrReplace + " = " + lsAttrSource;
					}
				}

				// Turns the collected lists into arrays. asReplace, asReplaceTypes and
				// asReplFieldsAlt are matched by index in the row loop.
				asReplFieldsAlt = StringFunctions.Split(lsFieldAddInfo, ";");
				asReplace = StringFunctions.Split(lsReplaceFields, ",");
				asReplaceTypes = StringFunctions.Split(lsReplaceTypes, ";");
				string[] asAttrReplace = StringFunctions.Split(lsAttrReplaceFields, ",");
				// Mid from the second character drops the leading comma, so asAttrFields[i] is the
				// target column for asAttrReplace[i].
				string[] asAttrFields = StringFunctions.Split(StringFunctions.Mid(lsAttrSqlFields, 2), ",");

				// Kopfzeile
				if (ImportFile.gbGetFirstLine(ref oClientInfo, ref oXML))
				{
					ImportFile.gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);
					ImportFile.gProtokollErrorline(oClientInfo, mlImportID);
					bErrors = false;
				}
				// Change logging with values for entity 2000 decides whether old and new product
				// rows are read around each write.
				bool bChangeLog = ChangeLogMethods.gbChangeLogWithValues(oClientInfo, 2000);
				bool bUseEANNumber = false;
				bool bUseProductNumber = false;
				// Reads the update mode and the three match options from the start dialog; the
				// match options are also stored as user preferences.
				mUpdateProducts(oClientInfo, ref llUpdateProducts, ref bUseManufacturerNumber, ref bUseEANNumber, ref bUseProductNumber);
				// From here on product-number matching is on, whatever value mUpdateProducts
				// returned for it.
				bUseProductNumber = true;
				// With CheckEAN set, every row with a mapped EAN column is checked before it is
				// written.
				bool bCheckEAN = GeneralProperties.gbGetGeneralProperty(oClientInfo, "CheckEAN", false, 0, 0);

				while (true)
				{
					// Reset for every row, so a failed or skipped row never carries a product ID
					// into the next one.
					int llProductID = 0;
					try
					{
						// Returns the next row's fields, or null when the stream is exhausted,
						// which ends the loop.
						asFieldContent = ImportFile.gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);
						// The attribute templates are copied per row because the replacements
						// below change the copies.
						lsAttrValuesRow = lsAttrSqlValues;
						lsAttrUpdateRow = lsAttrUpdateFields;
						if (asFieldContent == null)
							break;
						// Rows whose fields are all empty or whitespace are passed over without
						// writing anything.
						if (string.IsNullOrWhiteSpace(string.Join("", asFieldContent)))
							continue;
						int llUpper = BasicFunctions.UBound(asFieldContent);
						for (int llField = 0; llField <= llUpper; llField++)
							asFieldContent[llField] = StringFunctions.Trim(asFieldContent[llField]);

						// Artikelnummer ermitteln
						lsProductNumber = string.Empty;
						// A product number is taken from the file only when the product-number
						// placeholder is the first entry in asReplace; otherwise it stays empty
						// and is filled later.
						if (asReplace[0] == lsDefaultTempProductNumber)
						{
							lsProductNumber = msGetTempProductNumber(oClientInfo, asFieldContent, lsDefaultTempProductNumber);
							if (bConvertNumber && !string.IsNullOrEmpty(lsProductNumber))
							{
								// With number conversion on, the number is reformatted through
								// BaseNumberFormat; an empty result keeps the number as read.
								string lsFormatted = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, lsProductNumber, "Products");
								if (lsFormatted.bIsNotNullOrEmpty())
									lsProductNumber = lsFormatted;
							}
						}

						// vorhandenen Artikel suchen
						switch (llUpdateProducts)
						{
							case 0:
								// Lookup order in mode 0: manufacturer plus manufacturer number,
								// then EAN, then product number. Each step runs only while no ID
								// has been found.
								if (bUseManufacturerNumber)
									llProductID = mlGetProductIdFromManufacturer(oClientInfo, llManufacturerID, lsDefaultManufacturer, lsDefaultManufacturerNumber, asReplace, asFieldContent, asReplFieldsAlt);
								if (llProductID == 0 & bUseEANNumber && lsEANReplace.bIsNotNullOrEmpty())
								{
									// Removes the quotes and dollar signs around the EAN
									// placeholder: "'$7$'" gives column 7.
									int llEANColumn = DataTypeFunctions.glCInt(lsEANReplace.Replace("'$", "").Replace("$'", ""));
									llProductID = ProductMain.glGetProductIdFromEANNumber(oClientInfo, asFieldContent[llEANColumn]);
								}
								if (llProductID == 0 & bUseProductNumber && lsProductNumber.bIsNotNullOrEmpty())
									llProductID = mlGetProductIdFromProductNumber(oClientInfo, lsProductNumber);
								break;
							case 1:
								break;
							case 2:
								// In mode 2 a match on any key ends processing of the row through
								// continue, so only products not already present are inserted.
								if (bUseManufacturerNumber)
								{
									llProductID = mlGetProductIdFromManufacturer(oClientInfo, llManufacturerID, lsDefaultManufacturer, lsDefaultManufacturerNumber, asReplace, asFieldContent, asReplFieldsAlt);
									if (llProductID != 0)
										continue;
								}
								if (bUseEANNumber && lsEANReplace.bIsNotNullOrEmpty())
								{
									int llEANColumn = DataTypeFunctions.glCInt(lsEANReplace.Replace("'$", "").Replace("$'", ""));
									llProductID = ProductMain.glGetProductIdFromEANNumber(oClientInfo, asFieldContent[llEANColumn]);
									if (llProductID != 0)
										continue;
								}
								if (bUseProductNumber && lsProductNumber.bIsNotNullOrEmpty())
								{
									llProductID = mlGetProductIdFromProductNumber(oClientInfo, lsProductNumber);
									if (llProductID != 0)
										continue;
								}
								break;
						}
						// Captured before any event can change llProductID; it decides between
						// INSERT and UPDATE and whether ProductType is filled.
						bool bNewProduct = llProductID == 0;
						if (bCheckEAN && lsEANReplace.bIsNotNullOrEmpty())
						{
							int llEANColumn = DataTypeFunctions.glCInt(lsEANReplace.Replace("'$", "").Replace("$'", ""));
							// The EAN check gets the product ID, 0 for a new product. A failure
							// takes the error text from oErrors, clears it, logs and records it in
							// the protocol and skips the row.
							if (!ProductMain.gbCheckProductEAN(oClientInfo, asFieldContent[llEANColumn], llProductID))
							{
								string lsErrText = oClientInfo.oErrors.sErrText();
								oClientInfo.oErrors.bClear();
								oClientInfo.LogSysEvent("Fehler beim Artikelimport- Feldinhalt Fehler: " + lsErrText);
								ImportFile.gbProtokollErrorline(oClientInfo, mlImportID, lsErrText);
								bErrors = true;
								continue;
							}
						}
						if (bNewProduct)
						{
							// New products without a number from the file get one from the number
							// formatter with "*"; an empty result aborts the row through the
							// exception.
							if (lsProductNumber.bIsNullOrEmpty())
							{
								lsProductNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Products");
								if (string.IsNullOrEmpty(lsProductNumber))
									throw new Exception("Artikelnummer kann nicht korrekt formatiert werden");
							}
							if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "CreateProductsWithDivisionDependency", false, 0, 0))
							{
								// The DivisionDependency column is appended only once, because
								// lsSqlFields keeps its value across rows and the check finds it
								// on later rows.
								if (StringFunctions.InStr(1, lsSqlFields, "DivisionDependency", true) == 0)
								{
									lsSqlFields = lsSqlFields + ",DivisionDependency";
									lsSqlValues = lsSqlValues + ",-1";
								}
							}
							llProductID = RecordID.glGetNextRecordID(oClientInfo, "tdProducts");
							// The INSERT uses the templates built before the loop and adds the new
							// product ID as the last column.
							lsSQL = "INSERT tdProducts(" + lsSqlFields + ",ProductID) VALUES(" + lsSqlValues + "," + llProductID + ")";
						}
						else
						{
							if (lsProductNumber.bIsNullOrEmpty())
								lsProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + llProductID, "", wfEnumDataSources.wfDataSourceData);
							lsSQL = "UPDATE tdProducts SET " + lsUpdateFields + " WHERE ProductID=" + llProductID;
						}

						// Placeholders are replaced only when the row has fields; the writes below
						// are also inside this block.
						if (BasicFunctions.UBound(asFieldContent) > -1)
						{
							// Platzhalter durch Feldinhalte ersetzen
							int llReplaceUpper = BasicFunctions.UBound(asReplace);
							for (llIndex = 0; llIndex <= llReplaceUpper; llIndex++)
							{
								// Reads the column from the placeholder. "$12-7$" has "-" at
								// position 4, so llPos becomes 5 and Mid takes 6-5=1 character:
								// "7". "$7$" takes the middle: "7".
								int llPos = StringFunctions.InStr(1, asReplace[llIndex], "-", true);
								if (llPos > 0)
								{
									llPos++;
									llColumn = DataTypeFunctions.glCInt(StringFunctions.Mid(asReplace[llIndex], llPos, StringFunctions.Len(asReplace[llIndex]) - llPos));
								}
								else
									llColumn = DataTypeFunctions.glCInt(StringFunctions.Mid(asReplace[llIndex], 2, StringFunctions.Len(asReplace[llIndex]) - 2));
								llColumn = Math.Abs(llColumn);
								string lsPlaceholder = asReplace[llIndex];
								if (lsPlaceholder == lsDefaultTempProductNumber)
								{
									// The computed (maybe reformatted) number replaces the cell
									// content too, so later code that reads this column sees the
									// same number.
									asFieldContent[llColumn] = lsProductNumber;
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, ReplaceAZ(lsProductNumber), true);
								}
								else if (lsPlaceholder == lsDefaultPriceGroup)
								{
									// Looks up or creates the price group by description, with
									// keys of up to 10 characters. With no result the dialog
									// default is used, and if that is empty too the quoted
									// placeholder becomes NULL.
									lsLookup = msCreateGeneral(oClientInfo, asFieldContent[llColumn], "PriceGroupsProducts", "tdPriceGroupsProducts", "PriceGroupName", "PriceGroupDesc", 10);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (lsLookup.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultProductGroup)
								{
									// Angle brackets are removed from the group text before the
									// lookup. A product group is required: with no value and no
									// default the row is aborted with an exception.
									string lsGroup = asFieldContent[llColumn].Replace("<", "").Replace(">", "");
									lsLookup = msCreateGeneral(oClientInfo, lsGroup, "ProductGroups", "tdProductGroups", "ProductGroupName", "ProductGroupDesc", 10);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (string.IsNullOrEmpty(lsLookup))
										throw new Exception("Inhalt von 'Artikelgruppe' ist leer");
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultWeightUnit)
								{
									// Weight units are matched by description (first 50
									// characters) or by a cleaned name of up to 10 characters.
									// They are not created, so an unknown unit falls back to the
									// default or NULL.
									string lsUnitDesc = StringFunctions.Trim(StringFunctions.Left(asFieldContent[llColumn], 50));
									string lsUnitName = StringFunctions.gsCleanWordText(lsUnitDesc);
									lsUnitName = StringFunctions.Left(lsUnitName, 10);
									lsLookup = DataMethods.gsGetDBValue(oClientInfo, "UnitName", "tdWeightUnits", "UnitDesc=" + lsUnitDesc.gs2Sql() + " OR UnitName=" + lsUnitName.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (lsLookup.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultCountryOriginID)
								{
									string lsCountry = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsCountry))
									{
										if (llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
											lsLookup = asReplFieldsAlt[llIndex];
										else
											lsLookup = "";
									}
									else
									{
										// The country is matched by IntraCountry first and by
										// CountryDesc second; an empty cell takes the default.
										lsLookup = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdCountries", "IntraCountry=" + lsCountry.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
										if (lsLookup.bIsNullOrEmpty())
											lsLookup = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdCountries", "CountryDesc=" + lsCountry.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
									}
									if (lsLookup.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultSalesAccount || lsPlaceholder == lsDefaultPurchaseAccount)
								{
									string lsAccount = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsAccount))
									{
										if (llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
											lsLookup = asReplFieldsAlt[llIndex];
										else
											lsLookup = string.Empty;
									}
									else
										lsLookup = DataMethods.gsGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" + lsAccount.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
									// Account placeholders are matched by AccountNumber in
									// tdImpersonalAccounts, and the result goes through glCInt
									// into the SQL.
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, DataTypeFunctions.glCInt(lsLookup), true);
								}
								else if (lsPlaceholder == lsDefaultSalesBundleQuantity)
								{
									string lsQuantity = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsQuantity) && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsQuantity = asReplFieldsAlt[llIndex];
									if (string.IsNullOrEmpty(lsQuantity))
										lsQuantity = "NULL";
									else
										lsQuantity = DataTypeFunctions.IsNumeric(lsQuantity) ? DataTypeFunctions.Str(Convert.ToDecimal(lsQuantity)) : "0";
									// ReplaceFirst fills only the first occurrence of this
									// placeholder; the quantity is written as invariant number
									// text or NULL.
									lsSQL = StringFunctions.ReplaceFirst(lsSQL, lsPlaceholder, lsQuantity, true);
								}
								else if (lsPlaceholder == lsDefaultDivision)
								{
									int llDivisionID = 0;
									string lsDivision = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsDivision))
									{
										if (llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
											llDivisionID = DataTypeFunctions.glCInt(asReplFieldsAlt[llIndex]);
									}
									else
									{
										// A numeric cell is first checked against existing
										// DivisionIDs. Text, or a number that matches no ID, is
										// then looked up by description cut to 50 characters.
										if (int.TryParse(lsDivision, out llDivisionID))
											llDivisionID = DataMethods.glGetDBValue(oClientInfo, "DivisionID", "tdDivisions", "DivisionID=" + llDivisionID, 0, wfEnumDataSources.wfDataSourceData);
										if (llDivisionID == 0)
											llDivisionID = DataMethods.glGetDBValue(oClientInfo, "DivisionID", "tdDivisions", "DivisionDesc=" + lsDivision.gs2Sql(50), 0, wfEnumDataSources.wfDataSourceData);
									}
									if (llDivisionID == 0)
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, llDivisionID, true);
								}
								else if (lsPlaceholder == lsDefaultNotCashDiscountable)
								{
									int llNotCashDiscountable = 0;
									string lsValue = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsValue))
									{
										if (llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
											llNotCashDiscountable = DataTypeFunctions.glCInt(asReplFieldsAlt[llIndex]);
									}
									else if (int.TryParse(lsValue, out llNotCashDiscountable))
									{
										// Numeric values other than -1, 2 and 3 become 0.
										if (llNotCashDiscountable != -1 && llNotCashDiscountable != 2 && llNotCashDiscountable != 3)
											llNotCashDiscountable = 0;
									}
									else if (lsValue.bContainsIgnoreCase("Einkauf"))
										llNotCashDiscountable = 2;
									else if (lsValue.bContainsIgnoreCase("Verkauf"))
										llNotCashDiscountable = 3;
									else if (lsValue.bContainsIgnoreCase("Kein Skonto"))
										llNotCashDiscountable = -1;
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, llNotCashDiscountable, true);
								}
								else if (lsPlaceholder == lsDefaultRegionOriginID)
								{
									string lsRegion = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsRegion))
									{
										if (llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
											lsLookup = asReplFieldsAlt[llIndex];
										else
											lsLookup = "";
									}
									else
										lsLookup = DataMethods.gsGetDBValue(oClientInfo, "id", "tdIntraDeliveryTerms", lsRegion.gs2Sql() + " IN (number,name)", "", wfEnumDataSources.wfDataSourceData);
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, DataTypeFunctions.glCInt(lsLookup), true);
								}
								else if (lsPlaceholder == lsDefaultIntraCommodity)
								{
									string lsCommodity = asFieldContent[llColumn];
									if (string.IsNullOrEmpty(lsCommodity) && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsCommodity = asReplFieldsAlt[llIndex];
									int llCommodityID = 0;
									if (!string.IsNullOrEmpty(lsCommodity))
									{
										// The commodity number is quoted and cut to 10 characters;
										// an unknown number is inserted with that text as both
										// number and name.
										lsCommodity = lsCommodity.gs2Sql(10);
										llCommodityID = DataMethods.glGetDBValue(oClientInfo, "id", "tdIntraCommodity", "number=" + lsCommodity, 0, wfEnumDataSources.wfDataSourceData);
										if (llCommodityID == 0)
										{
											llCommodityID = RecordID.glGetNextRecordID(oClientInfo, "tdIntraCommodity");
											lsInsertSql = "INSERT INTO tdIntraCommodity(id,number,name) VALUES($1,$2,$2)";
											lsInsertSql = StringFunctions.Replace(lsInsertSql, "$1", llCommodityID, true);
											lsInsertSql = StringFunctions.Replace(lsInsertSql, "$2", lsCommodity, true);
											DataMethods2.glDBExecute(oClientInfo, lsInsertSql);
											gLogBaseDataCreated(oClientInfo, "IntraCommodity", llCommodityID);
										}
									}
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, llCommodityID, true);
								}
								else if (lsPlaceholder == lsDefaultSalesUnit || lsPlaceholder == lsDefaultSalesPriceUnit || lsPlaceholder == lsDefaultConsumptionUnit || lsPlaceholder == lsDefaultStockUnit || lsPlaceholder == lsDefaultPriceBaseUnit)
								{
									// Sales, sales-price, consumption, stock and price-base units
									// are all resolved through tdUnits and created when unknown;
									// with no value at all the placeholder becomes NULL.
									lsLookup = msCreateGeneral(oClientInfo, asFieldContent[llColumn], "Units", "tdUnits", "UnitName", "UnitDesc", 10);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (lsLookup.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultUnitName)
								{
									lsLookup = msCreateGeneral(oClientInfo, asFieldContent[llColumn], "Units", "tdUnits", "UnitName", "UnitDesc", 10);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									// The base unit is required for the insert; with no cell value
									// and no default the row is aborted.
									if (string.IsNullOrEmpty(lsLookup))
										throw new Exception("Inhalt von 'Basismengeneinheit' ist leer");
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultRevCode)
								{
									// Revenue and expense codes use keys of up to 5 characters in
									// their tables.
									lsLookup = msCreateGeneral(oClientInfo, asFieldContent[llColumn], "RevenueCodesProd", "tdRevenueCodesProd", "RevenueCode", "RevenueCodeDesc", 5);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (lsLookup.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultExpCode)
								{
									lsLookup = msCreateGeneral(oClientInfo, asFieldContent[llColumn], "ExpenseCode", "tdExpenseCodesProd", "ExpenseCode", "ExpenseCodeDesc", 5);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (lsLookup.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultWarehouse)
								{
									// The warehouse text is quoted once here. A result of "NULL"
									// means the cell was empty and no lookup or creation takes
									// place.
									string lsWarehouse = StringFunctions.Trim(StringFunctions.Left(asFieldContent[llColumn], 50)).gs2Sql();
									lsLookup = string.Empty;
									if (lsWarehouse != "NULL")
										lsLookup = DataMethods.gsGetDBValue(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseDesc=" + lsWarehouse, "", wfEnumDataSources.wfDataSourceData);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (StringFunctions.Trim(lsLookup).bIsNullOrEmpty() && lsWarehouse != "NULL")
									{
										// An unknown warehouse description is inserted with a new
										// ID and logged as created base data.
										lsLookup = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdWarehouses"));
										lsInsertSql = "INSERT INTO tdWarehouses(WarehouseID,WarehouseDesc) VALUES($1,$2)";
										lsInsertSql = StringFunctions.Replace(lsInsertSql, "$1", lsLookup, true);
										lsInsertSql = StringFunctions.Replace(lsInsertSql, "$2", lsWarehouse, true);
										DataMethods2.glDBExecute(oClientInfo, lsInsertSql);
										gLogBaseDataCreated(oClientInfo, "Warehouses", lsLookup);
									}
									if (lsLookup.bIsNullOrEmpty() && lsWarehouse == "NULL")
										lsLookup = "NULL";
									if (lsLookup == "NULL")
										lsSQL = StringFunctions.Replace(lsSQL, "'" + lsPlaceholder + "'", "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultProductType)
								{
									// For existing products the UPDATE has no ProductType
									// placeholder, so nothing is replaced there.
									if (bNewProduct)
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, msConvertProductType(ref oClientInfo, ref asFieldContent[llColumn], llProductType), true);
								}
								else if (lsPlaceholder == lsDefaultTaxation)
								{
									// The tax text is mapped through the Tax section; with no
									// mapping the default is used and the result goes through
									// glCInt into the SQL.
									string lsTax = msConvertTax(ref oClientInfo, ref asFieldContent[llColumn]);
									if (lsTax.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsTax = asReplFieldsAlt[llIndex];
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, DataTypeFunctions.glCInt(lsTax).ToString(), true);
								}
								else if (lsPlaceholder == lsDefaultQuantityFormula)
								{
									string lsFormula = msConvertQuantityFormula(ref oClientInfo, ref asFieldContent[llColumn]);
									if (lsFormula.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsFormula = asReplFieldsAlt[llIndex];
									if (lsFormula.bIsNullOrEmpty())
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, DataTypeFunctions.glCInt(lsFormula).ToString(), true);
								}
								else if (lsPlaceholder == lsDefaultProposalFlag)
								{
									// The proposal flag is replaced with the mapped value or ""
									// when the cell text has no entry in the ProposalFlag section.
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, msConvertProposalFlag(oClientInfo, asFieldContent[llColumn]), true);
								}
								else if (lsPlaceholder == lsDefaultPriceUnit)
								{
									// The price-unit cell is converted according to the PriceUnit
									// option, for example into a power of ten.
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, msConvertPriceUnit(ref oClientInfo, ref asFieldContent[llColumn]), true);
								}
								else if (lsPlaceholder == lsDefaultManufacturer)
								{
									// Manufacturers are matched by name (first 50 characters) and
									// created when unknown, in the same way as warehouses.
									string lsManufacturer = StringFunctions.Trim(StringFunctions.Left(asFieldContent[llColumn], 50)).gs2Sql();
									lsLookup = string.Empty;
									if (lsManufacturer != "NULL")
										lsLookup = DataMethods.gsGetDBValue(oClientInfo, "ManufacturerID", "tdManufacturers", "ManufacturerName=" + lsManufacturer, "", wfEnumDataSources.wfDataSourceData);
									if (lsLookup.bIsNullOrEmpty() && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										lsLookup = asReplFieldsAlt[llIndex];
									if (StringFunctions.Trim(lsLookup).bIsNullOrEmpty() && lsManufacturer != "NULL")
									{
										lsLookup = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdManufacturers"));
										lsInsertSql = "INSERT INTO tdManufacturers(ManufacturerID,ManufacturerName) VALUES($1,$2)";
										lsInsertSql = StringFunctions.Replace(lsInsertSql, "$1", lsLookup, true);
										lsInsertSql = StringFunctions.Replace(lsInsertSql, "$2", lsManufacturer, true);
										DataMethods2.glDBExecute(oClientInfo, lsInsertSql);
										gLogBaseDataCreated(oClientInfo, "Manufacturers", lsLookup);
									}
									if (lsLookup.bIsNullOrEmpty() && lsManufacturer == "NULL")
										lsLookup = "NULL";
									if (lsLookup == "NULL")
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, "NULL", true);
									else
										lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, lsLookup, true);
								}
								else if (lsPlaceholder == lsDefaultMainSupplier)
								{
									string lsSupplier = StringFunctions.Trim(StringFunctions.Left(asFieldContent[llColumn], 30)).gs2Sql();
									// The supplier is matched by SupplierNumber (first 30
									// characters); the resulting ID also drives the supplier
									// section after the product write.
									lsLookup = DataMethods.gsGetDBValue(oClientInfo, "SupplierID", "tdSuppliers", "SupplierNumber=" + lsSupplier, "", wfEnumDataSources.wfDataSourceData);
									if (lsLookup.bIsNullOrEmpty())
										lsLookup = asReplFieldsAlt[llIndex];
									llSupplierID = DataTypeFunctions.glCInt(lsLookup);
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, llSupplierID, true);
								}
								else if (lsPlaceholder == lsDefaultProductState)
								{
									// Product states have numeric keys: the ID is found by
									// description or newly created, and falls back to the default
									// ID.
									int llStateID = mlCreateGeneral(oClientInfo, asFieldContent[llColumn], "ProductStates", "tdProductStates", "StateID", "StateDesc", 50);
									if (llStateID == 0 && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										llStateID = DataTypeFunctions.glCInt(asReplFieldsAlt[llIndex]);
									lsSQL = StringFunctions.Replace(lsSQL, lsPlaceholder, llStateID, true);
								}
								else if (lsPlaceholder == lsDefaultBaseDecimals)
								{
									int llDecimals;
									if (string.IsNullOrEmpty(asFieldContent[llColumn]) && llIndex <= BasicFunctions.UBound(asReplFieldsAlt))
										llDecimals = DataTypeFunctions.glCInt(asReplFieldsAlt[llIndex]);
									else
									{
										llDecimals = DataTypeFunctions.glCInt(asFieldContent[llColumn]);
										// Decimal places from the cell must lie between 0 and 4,
										// otherwise 0 is written; the default applies only when
										// the cell is empty.
										if (llDecimals < 0 || llDecimals > 4)
											llDecimals = 0;
									}
									lsSQL = StringFunctions.Replace(lsSQL, lsDefaultBaseDecimals, llDecimals, true);
								}
								else
								{
									// Generic fields are converted according to the type recorded
									// at the same index: strings cut to column size, numbers
									// through glCInt, currency as invariant text or 0.
									asType = StringFunctions.Split(asReplaceTypes[llIndex], ":");
									switch ((DataTypeFunctions.wfEnumDataTypes)DataTypeFunctions.glCInt(asType[0]))
									{
										case DataTypeFunctions.wfEnumDataTypes.wfEString:
											lsFieldContent = StringFunctions.Left(DataTypeFunctions.gsCStr(asFieldContent[llColumn]), DataTypeFunctions.glCInt(asType[1]));
											break;
										case DataTypeFunctions.wfEnumDataTypes.wfENumber:
											lsFieldContent = DataTypeFunctions.glCInt(asFieldContent[llColumn]).ToString();
											break;
										case DataTypeFunctions.wfEnumDataTypes.wfECurrency:
											lsFieldContent = asFieldContent[llColumn];
											if (DataTypeFunctions.IsNumeric(lsFieldContent))
												lsFieldContent = DataTypeFunctions.Str(Convert.ToDecimal(lsFieldContent));
											else
												lsFieldContent = "0";
											break;
										default:
											oClientInfo.LogSysEvent("Fehler beim Artikelimport - unbekannter Datentyp");
											break;
									}
									// ReplaceFirst is used because the same plain placeholder
									// appears once per field when one column feeds several fields;
									// each field then fills its own occurrence in mapping order.
									lsSQL = StringFunctions.ReplaceFirst(lsSQL, lsPlaceholder, ReplaceAZ(lsFieldContent), true);
								}
							}
							// Any literal $*$ left in the statement is replaced by the product
							// number.
							if (lsSQL.Contains("$*$"))
								lsSQL = lsSQL.Replace("$*$", ReplaceAZ(lsProductNumber));

							// Attribute ersetzen
							int llAttrUpper = BasicFunctions.UBound(asAttrReplace);
							for (llIndex = 0; llIndex <= llAttrUpper; llIndex++)
							{
								// Attribute placeholders are parsed the same way. An empty cell
								// becomes NULL in both the INSERT and the UPDATE row, in place of
								// the quoted placeholder when there is one.
								if (StringFunctions.InStr(1, asAttrReplace[llIndex], "-", true) > 0)
									llColumn = DataTypeFunctions.glCInt(StringFunctions.Mid(asAttrReplace[llIndex], 4, StringFunctions.Len(asAttrReplace[llIndex]) - 4));
								else
									llColumn = DataTypeFunctions.glCInt(StringFunctions.Mid(asAttrReplace[llIndex], 2, StringFunctions.Len(asAttrReplace[llIndex]) - 2));
								llColumn = Math.Abs(llColumn);
								if (DataTypeFunctions.gsCStr(asFieldContent[llColumn]).bIsNullOrEmpty())
								{
									string lsQuoted = "'" + asAttrReplace[llIndex] + "'";
									if (lsAttrValuesRow.IndexOf(lsQuoted) != -1)
									{
										lsAttrValuesRow = StringFunctions.ReplaceFirst(lsAttrValuesRow, lsQuoted, "NULL", true);
										lsAttrUpdateRow = StringFunctions.ReplaceFirst(lsAttrUpdateRow, lsQuoted, "NULL", true);
									}
									else
									{
										lsAttrValuesRow = StringFunctions.ReplaceFirst(lsAttrValuesRow, asAttrReplace[llIndex], "NULL", true);
										lsAttrUpdateRow = StringFunctions.ReplaceFirst(lsAttrUpdateRow, asAttrReplace[llIndex], "NULL", true);
									}
								}
								else
								{
									asType = StringFunctions.Split(Convert.ToString(loColTypes[asAttrFields[llIndex]]), ":");
									// A filled cell is converted by msCreateAttribute according to
									// the attribute's type, with the column size taken from the
									// attribute field at the same index.
									string lsAttrValue = msCreateAttribute(oClientInfo, asAttrFields[llIndex], DataTypeFunctions.gsCStr(asFieldContent[llColumn]), DataTypeFunctions.glCInt(asType[1]));
									lsAttrValuesRow = StringFunctions.ReplaceFirst(lsAttrValuesRow, asAttrReplace[llIndex], lsAttrValue, true);
									lsAttrUpdateRow = StringFunctions.ReplaceFirst(lsAttrUpdateRow, asAttrReplace[llIndex], lsAttrValue, true);
								}
							}

							try
							{
								DynamicObject loEventObject = new DynamicObject();
								loEventObject.set_Prop("tdProducts", lsSQL);
								loEventObject.set_Prop("ProductID", llProductID);
								loEventObject.set_Prop("ImportID", mlImportID);
								string lsEventMessage = "";
								// A handler of the before-event may rewrite the statement and the
								// product ID; both are read back only when the event reports true.
								if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Import", "ProductImport", "tdProducts", loEventObject, ref lsEventMessage))
								{
									lsSQL = loEventObject.get_sProp("tdProducts", "");
									llProductID = loEventObject.get_lProp("ProductID", 0);
								}
								Recordset loRsOld = null;
								// For existing products with change logging, the old row is read
								// before the write and the new row after it, so the two can be
								// compared.
								if (bChangeLog && !bNewProduct)
									loRsOld = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" + llProductID, "", "", wfEnumDataSources.wfDataSourceData);
								llSqlResult = DataMethods2.glDBExecute(oClientInfo, lsSQL);
								Recordset loRsNew = null;
								if (bChangeLog)
									loRsNew = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" + llProductID, "", "", wfEnumDataSources.wfDataSourceData);
								// Dependent data in this block is written only when the product
								// statement affected at least one row.
								if (llSqlResult != 0)
								{
									// Änderungsprotokoll
									if (loRsNew != null)
									{
										if (loRsOld != null)
										{
											string lsChanges = null;
											// When the comparison finds changes, ChangeDate and
											// ChangeUser are set again for that product.
											ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Products", llProductID.ToString(), "", loRsOld, loRsNew, oClientInfo.oClientProperties.sCurrentUser, ref lsChanges);
											if (!string.IsNullOrEmpty(lsChanges))
											{
												string lsChangeFields = "ChangeDate=" + DateTime.Now.gs2Sql(true) + ",ChangeUser=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
												DataMethods2.glDBUpdate(oClientInfo, "tdProducts", lsChangeFields, "ProductID=" + llProductID);
											}
										}
										else
											ChangeLogMethods.gbWriteChangeLogNew(oClientInfo, "Products", llProductID.ToString(), "", loRsNew, oClientInfo.oClientProperties.sCurrentUser);
									}
									// Mengeneinheiten
									if (productUnitFields.Count > 0)
									{
										QueryParams qpUnits = new QueryParams("ProductID", llProductID);
										// Reads the unit columns together with BaseUnit and
										// BaseDecimals for the written product, by parameter.
										loRsNew = DataMethods.grsGetDBRecordsetPQ(oClientInfo, string.Join(",", productUnitFields.Keys) + ",BaseUnit,BaseDecimals", "tdProducts", "ProductID=@ProductID", qpUnits, "", "", wfEnumDataSources.wfDataSourceData);
										string lsBaseUnit = loRsNew.get_Item("BaseUnit").sValue;
										int llBaseDecimals = loRsNew.get_Item("BaseDecimals").lValue;
										foreach (string lsUnitField in productUnitFields.Keys)
										{
											int llUnitColumn = DataTypeFunctions.glCInt(productUnitFields[lsUnitField]);
											// Only columns that exist in the row are used; a
											// failing unit is logged and the other units are still
											// processed.
											if (asFieldContent.Count() > llUnitColumn)
											{
												try
												{
													mAddProductUnit(oClientInfo, llProductID, lsBaseUnit, llBaseDecimals, loRsNew.get_Item(lsUnitField).sValue, DataTypeFunctions.gcCCur(asFieldContent[llUnitColumn]));
												}
												catch (Exception exUnit)
												{
													oClientInfo.LogSysEvent(exUnit.ToString());
												}
											}
										}
									}
									// Webshop
									bool bSetWebStatus;
									// With no usable column, the flag is set only when a default
									// exists and no column was configured. With a usable column it
									// is always set, and a blank cell falls back to the default.
									if (webStatus.Key <= -1 || asFieldContent.Count() <= webStatus.Key)
										bSetWebStatus = webStatus.Value.HasValue && webStatus.Key == -1;
									else
										bSetWebStatus = true;
									if (bSetWebStatus)
									{
										bool? lbWebStatus = webStatus.Value;
										if (webStatus.Key > -1)
										{
											string lsWebStatus = asFieldContent[webStatus.Key];
											if (!string.IsNullOrWhiteSpace(lsWebStatus))
												lbWebStatus = DataTypeFunctions.gbCBool(lsWebStatus);
										}
										if (lbWebStatus.HasValue)
										{
											// True adds the product to web shop 1 unless it is
											// already listed; false removes all of the product's
											// web shop rows.
											if (DataTypeFunctions.gbCBool(lbWebStatus))
											{
												string lsWebSql = "INSERT tdWebShopProducts(WebshopID, ProductID) ";
												lsWebSql += "SELECT 1,ProductID FROM tdProducts p";
												lsWebSql = lsWebSql + " WHERE p.ProductID=" + llProductID;
												lsWebSql += " AND NOT EXISTS(SELECT 1 FROM tdWebShopProducts w WHERE w.ProductID = p.ProductID)";
												DataMethods2.glDBExecute(oClientInfo, lsWebSql);
											}
											else
												DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "ProductID=" + llProductID);
										}
									}
									// Katalog
									if ((productCatalog.Key > -1 && asFieldContent.Count() > productCatalog.Key) || (productCatalog.Key == -1 && productCatalog.Value > 0))
									{
										int llCatalogID = 0;
										if (productCatalog.Key > -1)
											llCatalogID = mlGetCatalog(oClientInfo, asFieldContent[productCatalog.Key]);
										// When the cell yields no catalog, the default catalog ID
										// is used; 0 means no assignment.
										if (llCatalogID == 0)
											llCatalogID = productCatalog.Value;
										if (llCatalogID > 0)
										{
											QueryParams qpCatalog = new QueryParams("ProductID", llProductID);
											qpCatalog.AddParamInt("CatalogID", llCatalogID);
											// The INSERT picks the catalog from tdProductCatalogs
											// and skips existing links, so unknown catalog IDs and
											// duplicate links write nothing.
											string lsCatalogSql = "INSERT tdProductCatalogProducts(ProductID,CatalogID)";
											lsCatalogSql += " SELECT @ProductID,CatalogID FROM tdProductCatalogs c";
											lsCatalogSql += " WHERE c.CatalogID=@CatalogID";
											lsCatalogSql += " AND NOT EXISTS(SELECT 1 FROM tdProductCatalogProducts pc WHERE pc.CatalogID=c.CatalogID AND pc.ProductID=@ProductID)";
											DataMethods2.glDBExecutePQ(oClientInfo, lsCatalogSql, qpCatalog);
										}
									}
								}
								// Attributwerte
								if (lsAttrValuesRow.bIsNotNullOrEmpty())
								{
									QueryParams qpAttr = new QueryParams("ProductID", llProductID);
									if (DataMethods.gbDBExistsPQ(oClientInfo, "EntityID", "tdAttributeValues", "EntityID=2000 AND RecordID=@ProductID", qpAttr, wfEnumDataSources.wfDataSourceData))
										llSqlResult = DataMethods2.glDBUpdatePQ(oClientInfo, "tdAttributeValues", lsAttrUpdateRow, "EntityID=2000 AND RecordID=@ProductID", qpAttr);
									else
									{
										// lsAttrSqlFields and lsAttrValuesRow start with ",", so
										// they follow EntityID and RecordID directly.
										lsAttrInsertSql = "INSERT tdAttributeValues(EntityID,RecordID" + lsAttrSqlFields + ") VALUES(2000," + llProductID + lsAttrValuesRow + ")";
										loEventObject = new DynamicObject();
										loEventObject.set_Prop("tdAttributeValues", lsAttrInsertSql);
										loEventObject.set_Prop("ProductID", llProductID);
										lsEventMessage = "";
										if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Import", "ProductImport", "tdAttributeValues", loEventObject, ref lsEventMessage))
										{
											lsAttrInsertSql = loEventObject.get_sProp("tdAttributeValues", "");
											llProductID = loEventObject.get_lProp("ProductID", 0);
										}
										llSqlResult = DataMethods2.glDBExecute(oClientInfo, lsAttrInsertSql);
									}
								}
							}
							catch (Exception exInsert)
							{
								// A failed product or attribute write is logged with the statement
								// and recorded in the protocol; the row goes on to prices and
								// descriptions below.
								oClientInfo.LogSysEvent("Fehler beim Artikelimport - Datensatz kann nicht eingefügt werden");
								oClientInfo.LogSysEvent(lsSQL);
								ImportFile.gbProtokollErrorline(oClientInfo, mlImportID, exInsert.Message);
								bErrors = true;
							}
							// Each of these helpers reports failure as false; failures are only
							// logged and do not mark bErrors.
							if (!mbInsertPrices(ref oClientInfo, ref llProductID, ref asFieldContent))
								oClientInfo.LogSysEvent("Fehler bei Insert Price - ProductID " + llProductID);
							if (!mbInsertPriceScales(ref oClientInfo, ref llProductID, ref asFieldContent))
								oClientInfo.LogSysEvent("Fehler bei Insert Price Scales - ProductID " + llProductID);
							if (!mbInsertDiscount(ref oClientInfo, ref llProductID, ref asFieldContent))
								oClientInfo.LogSysEvent("Fehler bei Insert Discount - ProductID " + llProductID);
							if (!mbInsertDiscountScales(ref oClientInfo, ref llProductID, ref asFieldContent))
								oClientInfo.LogSysEvent("Fehler bei Insert Discount Scales - ProductID " + llProductID);
							// Hauptlieferant
							if (llSupplierID != 0)
							{
								QueryParams qpSupplier = new QueryParams("ProductID", llProductID);
								qpSupplier.AddParamInt("SupplierID", llSupplierID);
								if (!DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductSuppliers", "ProductID=@ProductID AND SupplierID=@SupplierID", qpSupplier, wfEnumDataSources.wfDataSourceData))
								{
									string lsCurrUnit = DataMethods.gsGetDBValuePQ(oClientInfo, "CurrencyUnit", "tdSuppliers", "SupplierID=@SupplierID", qpSupplier, "", wfEnumDataSources.wfDataSourceData);
									qpSupplier.AddParamString("CurrUnit", lsCurrUnit);
									DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdProductSuppliers (ProductID, SupplierID, CurrUnit) VALUES(@ProductID,@SupplierID,@CurrUnit)", qpSupplier);
								}
								if (!mbInsertSupplierPrices(oClientInfo, llProductID, llSupplierID, asFieldContent))
									oClientInfo.LogSysEvent("Fehler bei Insert Supplier Price - ProductID " + llProductID);
							}
							// Bezeichnungen in der internen Sprache
							string lsInternalLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D", 0, 0);
							if (!string.IsNullOrWhiteSpace(lsInternalLanguage))
							{
								if (DataMethods.gbDBExists(oClientInfo, "1", "tdProductDesc", "ProductID=" + llProductID + " AND Language=" + lsInternalLanguage.gs2Sql(), wfEnumDataSources.wfDataSourceData))
									DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProductDesc SET Name1=tdProducts.Name1, Name2=tdProducts.Name2  FROM tdProducts INNER JOIN tdProductDesc ON tdProducts.ProductID=tdProductDesc.ProductID WHERE(tdProductDesc.ProductID = " + llProductID + ") AND tdProductDesc.Language=" + DataTools.gsStr2Sql(lsInternalLanguage));
							}
							// Writes each description field for every language that has a mapped
							// column in its ProductDesc section.
							if (!mbInsertProductDesc(oClientInfo, llProductID, asFieldContent, "Name1", bConvertCRLF))
								oClientInfo.LogSysEvent("Fehler bei Insert ProductDesc - ProductID " + llProductID);
							if (!mbInsertProductDesc(oClientInfo, llProductID, asFieldContent, "Name2", bConvertCRLF))
								oClientInfo.LogSysEvent("Fehler bei Insert ProductDesc - ProductID " + llProductID);
							if (!mbInsertProductDesc(oClientInfo, llProductID, asFieldContent, "DescriptionText", bConvertCRLF))
								oClientInfo.LogSysEvent("Fehler bei Insert ProductDesc/DescriptionText - ProductID " + llProductID);
							if (!mbInsertProductDesc(oClientInfo, llProductID, asFieldContent, "DimensionText", bConvertCRLF))
								oClientInfo.LogSysEvent("Fehler bei Insert ProductDesc/DimensionText - ProductID " + llProductID);
							if (!mbInsertProductDesc(oClientInfo, llProductID, asFieldContent, "AdditionalText", bConvertCRLF))
								oClientInfo.LogSysEvent("Fehler bei Insert ProductDesc/AdditionalText - ProductID " + llProductID);
							if (!mbInsertCalcPurchasePrice(oClientInfo, llProductID, asFieldContent))
								oClientInfo.LogSysEvent("Fehler bei Insert CalcPurchasePrice - ProductID " + llProductID);
							// After-event with import ID, product ID and the row's field array,
							// raised once per processed row.
							DynamicObject loAfterEvent = new DynamicObject();
							loAfterEvent.set_Prop("ImportID", mlImportID);
							loAfterEvent.set_Prop("ProductID", llProductID);
							loAfterEvent.set_Prop("FieldContent", asFieldContent);
							SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductImport", "ImportRecord", "", loAfterEvent);
						}
					}
					catch (Exception exRow)
					{
						// Errors inside a row are logged, recorded in the protocol and mark
						// bErrors; the loop then goes on with the next row.
						oClientInfo.LogSysEvent("Fehler beim Artikelimport- Feldinhalt Fehler:" + exRow.Message);
						// lsFieldContent holds the last value from the generic branch, which may
						// belong to an earlier field or row.
						oClientInfo.LogSysEvent("ProductID:" + llProductID + ", Feldinhalt:" + lsFieldContent);
						ImportFile.gbProtokollErrorline(oClientInfo, mlImportID, exRow.Message);
						bErrors = true;
					}
				}
			}
			catch (Exception ex)
			{
				// An error outside the row loop, for example while building the templates, ends
				// the run; it is logged with the last statement.
				oClientInfo.LogSysEvent("Fehler beim Artikelimport - unbekannter Fehler");
				oClientInfo.LogSysEvent(ex.Message);
				oClientInfo.LogSysEvent(lsSQL);
				ImportFile.gbProtokollErrorline(oClientInfo, mlImportID, ex.Message);
				bErrors = true;
			}
			// The error protocol for this import is deleted only when no error was recorded.
			if (!bErrors)
				ImportFile.gDeleteProtokoll(oClientInfo, mlImportID);
			return true;
		}

		/// <summary>
		/// Adds one alternative unit for a product. Nothing is written for a factor of 0 or less,
		/// an empty unit, the base unit itself or a unit the product already has; the base decimals
		/// are stored as UnitDecimals.
		/// </summary>
		private void mAddProductUnit(ClientInfo oClientInfo, int lProductID, string sBaseUnit, int lBaseDecimals, string sUnit, decimal cUnitConversion)
		{
			if (cUnitConversion <= decimal.Zero || string.IsNullOrEmpty(sUnit) || sUnit == sBaseUnit)
				return;
			QueryParams qp = new QueryParams("ProductID", lProductID);
			qp.AddParamString("Unit", sUnit);
			if (DataMethods.gbDBExistsPQ(oClientInfo, "Unit", "tdProductUnits", "ProductID=@ProductID AND Unit=@Unit", qp, wfEnumDataSources.wfDataSourceData))
				return;
			qp.AddParamCurr("UnitConversion", cUnitConversion);
			qp.AddParamInt("BaseDecimals", lBaseDecimals);
			DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdProductUnits(ProductID,Unit,UnitConversion,UnitDecimals) VALUES (@ProductID,@Unit,@UnitConversion,@BaseDecimals)", qp);
		}

		/// <summary>
		/// Reads the product number from the row through the placeholder, for example "$23-4$"
		/// gives column 4. An empty cell, "*" or "$*$" all give "", which makes the caller generate
		/// a number; otherwise the value is cut to 30 characters.
		/// </summary>
		private string msGetTempProductNumber(ClientInfo oClientInfo, string[] asFieldContent, string sReplace)
		{
			string lsProductNumber = string.Empty;
			// A placeholder without "-" returns "".
			int llPos = StringFunctions.InStr(1, sReplace, "-", true);
			if (llPos > 0)
			{
				llPos++;
				int llColumn = DataTypeFunctions.glCInt(StringFunctions.Mid(sReplace, llPos, StringFunctions.Len(sReplace) - llPos));
				llColumn = Math.Abs(llColumn);
				lsProductNumber = asFieldContent[llColumn];
				if (string.IsNullOrEmpty(lsProductNumber) || lsProductNumber == "*" || lsProductNumber == "$*$")
					return string.Empty;
				lsProductNumber = StringFunctions.Left(lsProductNumber, 30);
			}
			return lsProductNumber;
		}

		/// <summary>
		/// Returns the ID of the product with exactly this number, or 0.
		/// </summary>
		private int mlGetProductIdFromProductNumber(ClientInfo oClientInfo, string sProductNumber)
		{
			return DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", "ProductNumber=" + sProductNumber.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Finds a product by manufacturer and manufacturer number. The manufacturer ID comes from
		/// the fixed dialog value, or from the row's manufacturer name, or from the default.
		/// Returns 0 when either part is missing or there is no match.
		/// </summary>
		private int mlGetProductIdFromManufacturer(ClientInfo oClientInfo, int lManufacturerID, string sManufacturer, string sManufacturerNumber, string[] asReplace, string[] asFieldContent, string[] asReplFieldsAlt)
		{
			int llManufacturerID = 0;
			string lsManufacturerNumber = "";
			int llProductID = 0;
			if (lManufacturerID != 0)
				llManufacturerID = lManufacturerID;
			else
			{
				int llUpper = BasicFunctions.UBound(asReplace);
				for (int i = 0; i <= llUpper; i++)
				{
					// sManufacturer is the manufacturer placeholder; it is found in asReplace to
					// get its index and column.
					if (asReplace[i] == sManufacturer)
					{
						// Mid from position 3 keeps "-col" of a single-digit code: "$6-4$" gives
						// "-4", glCInt gives -4 and Math.Abs gives column 4.
						int llColumn = Math.Abs(DataTypeFunctions.glCInt(StringFunctions.Mid(asReplace[i], 3, StringFunctions.Len(asReplace[i]) - 3)));
						llManufacturerID = DataMethods.glGetDBValue(oClientInfo, "ManufacturerID", "tdManufacturers", "ManufacturerName=" + asFieldContent[llColumn].gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
						if (llManufacturerID == 0 && i <= BasicFunctions.UBound(asReplFieldsAlt))
							llManufacturerID = DataTypeFunctions.glCInt(asReplFieldsAlt[i]);
						break;
					}
				}
			}
			if (llManufacturerID != 0)
			{
				int llUpper = BasicFunctions.UBound(asReplace);
				for (int i = 0; i <= llUpper; i++)
				{
					if (asReplace[i] == sManufacturerNumber)
					{
						// The manufacturer number placeholder "$9-col$" is parsed the same way.
						int llColumn = Math.Abs(DataTypeFunctions.glCInt(StringFunctions.Mid(asReplace[i], 3, StringFunctions.Len(asReplace[i]) - 3)));
						lsManufacturerNumber = asFieldContent[llColumn];
						break;
					}
				}
				if (lsManufacturerNumber.bIsNotNullOrEmpty())
				{
					string lsWhere = "ManufacturerID=" + llManufacturerID + " AND ManufacturerNumber=" + lsManufacturerNumber.gs2Sql();
					// An active product (Inactive=0) is preferred; inactive products are only
					// matched when no active one exists.
					llProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", DataTools.gsClauseAnd(lsWhere, "Inactive=0"), 0, wfEnumDataSources.wfDataSourceData);
					if (llProductID == 0)
						llProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", lsWhere, 0, wfEnumDataSources.wfDataSourceData);
					DynamicObject loEventObject = new DynamicObject();
					loEventObject.set_Prop("ProductID", llProductID);
					loEventObject.set_Prop("ManufacturerID", llManufacturerID);
					loEventObject.set_Prop("ManufacturerNumber", lsManufacturerNumber);
					string lsEventMessage = "";
					// A handler of the CheckManufacturer event may replace the product ID found
					// here.
					if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Import", "CheckManufacturer", "", loEventObject, ref lsEventMessage))
						llProductID = loEventObject.get_lProp("ProductID", 0);
				}
			}
			return llProductID;
		}

		/// <summary>
		/// Writes MainWarehouse, CalcPurchasePrice and CalcPurchasePrice2 from the ProductStockInfo
		/// section into tdProductStockInfo. It writes the division 0 row and, for
		/// division-dependent products, a row per division. Returns true in all cases that do not
		/// throw.
		/// </summary>
		private bool mbInsertCalcPurchasePrice(ClientInfo oClientInfo, int lProductID, string[] asContent)
		{
			if (lProductID == 0)
				return true;
			string lsWhere = "ProductID=" + lProductID;
			XmlDocument loDoc = moLoadConfig(oClientInfo, "ProductStockInfo");
			foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
			{
				// Node names are split on "_", so "cbo_tdProductStockInfo.MainWarehouse" gives the
				// field "tdProductStockInfo.MainWarehouse".
				string[] asName = StringFunctions.Split(loChild.nodeName, "_");
				if (BasicFunctions.UBound(asName) > 0)
				{
					string lsField = asName[1];
					if (lsField != "tdProductStockInfo.MainWarehouse" && lsField != "tdProductStockInfo.CalcPurchasePrice" && lsField != "tdProductStockInfo.CalcPurchasePrice2")
						continue;
					string lsValue = loChild.text;
					if (!string.IsNullOrEmpty(lsValue))
					{
						// The node text is a source column; a column beyond the row gives an empty
						// value.
						int llColumn = DataTypeFunctions.glCInt(lsValue);
						if (asContent.Count() > llColumn)
							lsValue = asContent[llColumn];
						else
							lsValue = string.Empty;
					}
					if (lsField == "tdProductStockInfo.MainWarehouse")
					{
						// Warehouses are matched by description, then the txt_ default ID is
						// tried, and finally the description is created as a new warehouse.
						string lsWarehouse = lsValue;
						int llWarehouseID;
						if (string.IsNullOrEmpty(lsWarehouse))
							llWarehouseID = 0;
						else
							llWarehouseID = DataMethods.glGetDBValue(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseDesc=" + lsWarehouse.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
						if (llWarehouseID == 0)
							llWarehouseID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(loChild.parentNode().xml, "txt_" + lsField, ""));
						if (llWarehouseID == 0 && !string.IsNullOrEmpty(lsWarehouse))
						{
							llWarehouseID = RecordID.glGetNextRecordID(oClientInfo, "tdWarehouses");
							DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouses (WarehouseID,WarehouseDesc,CreationUser,CreationDate) VALUES (" + llWarehouseID + "," + lsWarehouse.gs2Sql() + "," + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + "," + DateTime.Now.gs2Sql() + ")");
							gLogBaseDataCreated(oClientInfo, "Warehouses", llWarehouseID);
						}
						if (llWarehouseID == 0)
							lsValue = string.Empty;
						else
							lsValue = llWarehouseID.ToString();
					}
					else
					{
						// Price fields take the txtcbo_…Text default when the cell is empty and
						// are then normalised to the local number format.
						if (string.IsNullOrEmpty(lsValue))
							lsValue = XmlFunctions.gsGetXMLText(loChild.parentNode().xml, "txtcbo_" + lsField + "Text", "");
						lsValue = DataTypeFunctions.gsGetLocalNumberString(lsValue);
					}
					if (!string.IsNullOrEmpty(lsValue))
					{
						// Division-dependent products get the value in every division row,
						// inserting rows that do not exist yet.
						bool bDivisionDependency = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", lsWhere, false, wfEnumDataSources.wfDataSourceData);
						if (bDivisionDependency)
						{
							Recordset loRs = DataMethods.grsGetDBRecordset(oClientInfo, "DivisionID", "tdDivisions", "", "", "", wfEnumDataSources.wfDataSourceData);
							while (!loRs.EOF)
							{
								string lsDivision = loRs.get_Item(0).lValue.ToString();
								if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductStockInfo", lsWhere + " AND DivisionNr=" + lsDivision, wfEnumDataSources.wfDataSourceData))
								{
									string lsUpdate = lsField + "=" + DataTypeFunctions.gcCCur(lsValue).gs2Sql();
									DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", lsUpdate, lsWhere + " AND DivisionNr=" + lsDivision);
								}
								else
								{
									string lsInsert = "INSERT INTO tdProductStockInfo (ProductID,DivisionNr," + lsField + ") VALUES (" + lProductID + "," + lsDivision + "," + DataTypeFunctions.gcCCur(lsValue).gs2Sql() + ")";
									DataMethods2.glDBExecute(oClientInfo, lsInsert);
								}
								loRs.MoveNext();
							}
							loRs.Close();
						}
						// The division 0 row is always updated or inserted when there is a value.
						if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductStockInfo", lsWhere + " AND DivisionNr=0", wfEnumDataSources.wfDataSourceData))
						{
							string lsUpdate = lsField + "=" + DataTypeFunctions.gcCCur(lsValue).gs2Sql();
							DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", lsUpdate, lsWhere + " AND DivisionNr=0");
						}
						else
						{
							string lsInsert = "INSERT INTO tdProductStockInfo (ProductID,DivisionNr," + lsField + ") VALUES (" + lProductID + ",0," + DataTypeFunctions.gcCCur(lsValue).gs2Sql() + ")";
							DataMethods2.glDBExecute(oClientInfo, lsInsert);
						}
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Converts a price-unit cell according to the optSource option in the PriceUnit section.
		/// Numeric cells are read as integers and anything else counts as 0. Returns "0" when there
		/// is no optSource node.
		/// </summary>
		private string msConvertPriceUnit(ref ClientInfo oClientInfo, ref string sContent)
		{
			int llValue;
			string lsResult = "0";
			XmlDocument loDoc = moLoadConfig(oClientInfo, "PriceUnit");
			foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
			{
				if (loChild.nodeName == "optSource")
				{
					if (DataTypeFunctions.IsNumeric(sContent))
						llValue = DataTypeFunctions.glCInt(DataTypeFunctions.Val(sContent));
					else
						llValue = 0;
					// The option's value starts at character 10. "1" keeps the number, "2" gives
					// 10^n and "3" gives 10^(n-1): with n=2 these are 2, 100 and 10.
					switch (StringFunctions.Mid(loChild.text, 10))
					{
						case "1":
							lsResult = DataTypeFunctions.gsCStr(llValue);
							break;
						case "2":
							lsResult = DataTypeFunctions.gsCStr(Math.Pow(10d, llValue));
							break;
						case "3":
							lsResult = DataTypeFunctions.gsCStr(Math.Pow(10d, llValue - 1));
							break;
					}
					// The result is written as invariant number text; other option values keep
					// "0".
					lsResult = DataTypeFunctions.Str(Convert.ToDouble(lsResult));
					return lsResult;
				}
			}
			return lsResult;
		}

		/// <summary>
		/// Maps a cell text to a target value through the ProposalFlag section. A txt… node whose
		/// text equals the cell exactly (case-sensitive) names its cboSource_ partner, whose text
		/// is returned. Returns "" when nothing matches.
		/// </summary>
		private string msConvertProposalFlag(ClientInfo oClientInfo, string sContent)
		{
			XmlDocument loDoc = moLoadConfig(oClientInfo, "ProposalFlag");
			foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
			{
				if (loChild.text == sContent && StringFunctions.UCase(StringFunctions.Left(loChild.nodeName, 3)) == "TXT")
				{
					// The partner's suffix is the txt node name from character 11 on, so
					// txtTarget_3 pairs with cboSource_3.
					string lsSourceName = "cboSource_" + StringFunctions.Mid(loChild.nodeName, 11);
					XmlNode loSource = loDoc.selectSingleNode("//Call/Params/DlgParams/" + lsSourceName);
					if (loSource != null)
						return loSource.text;
				}
			}
			return string.Empty;
		}

		/// <summary>
		/// Same mapping as msConvertProposalFlag, read from the QuantityFormula section; the
		/// partner node is read without a null check.
		/// </summary>
		private string msConvertQuantityFormula(ref ClientInfo oClientInfo, ref string sContent)
		{
			XmlDocument loDoc = moLoadConfig(oClientInfo, "QuantityFormula");
			foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
			{
				if (loChild.text == sContent && StringFunctions.UCase(StringFunctions.Left(loChild.nodeName, 3)) == "TXT")
				{
					string lsSourceName = "cboSource_" + StringFunctions.Mid(loChild.nodeName, 11);
					XmlNode loSource = loDoc.selectSingleNode("//Call/Params/DlgParams/" + lsSourceName);
					return loSource.text;
				}
			}
			return string.Empty;
		}

		/// <summary>
		/// Like the other converters, but for any section key: both texts are trimmed and compared
		/// case-insensitively. Returns "" when the section has no DlgParams or nothing matches.
		/// </summary>
		private string msConvertValue(ClientInfo oClientInfo, string sContent, string sKey)
		{
			XmlDocument loDoc = moLoadConfig(oClientInfo, sKey);
			XmlNode loParams = loDoc.selectSingleNode("//Call/Params/DlgParams");
			if (loParams != null)
			{
				sContent = StringFunctions.Trim(sContent);
				foreach (XmlNode loChild in loParams.childNodes())
				{
					if (StringFunctions.UCase(StringFunctions.Left(loChild.nodeName, 3)) == "TXT" && string.Equals(StringFunctions.Trim(loChild.text), sContent, StringComparison.InvariantCultureIgnoreCase))
					{
						string lsSourceName = "cboSource_" + StringFunctions.Mid(loChild.nodeName, 11);
						XmlNode loSource = loDoc.selectSingleNode("//Call/Params/DlgParams/" + lsSourceName);
						return loSource.text;
					}
				}
			}
			return string.Empty;
		}

		/// <summary>
		/// Maps a tax text through the Tax section by exact match; "" lets the caller fall back to
		/// the default.
		/// </summary>
		private string msConvertTax(ref ClientInfo oClientInfo, ref string sContent)
		{
			XmlDocument loDoc = moLoadConfig(oClientInfo, "Tax");
			foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
			{
				if (loChild.text == sContent && StringFunctions.UCase(StringFunctions.Left(loChild.nodeName, 3)) == "TXT")
				{
					string lsSourceName = "cboSource_" + StringFunctions.Mid(loChild.nodeName, 11);
					XmlNode loSource = loDoc.selectSingleNode("//Call/Params/DlgParams/" + lsSourceName);
					return loSource.text;
				}
			}
			return string.Empty;
		}

		/// <summary>
		/// Maps a product-type text through the ProductType section and returns the start dialog's
		/// default type when no text matches.
		/// </summary>
		private string msConvertProductType(ref ClientInfo oClientInfo, ref string sContent, int lDefaultProductType)
		{
			XmlDocument loDoc = moLoadConfig(oClientInfo, "ProductType");
			foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
			{
				if (loChild.text == sContent && StringFunctions.UCase(StringFunctions.Left(loChild.nodeName, 3)) == "TXT")
				{
					string lsSourceName = "cboSource_" + StringFunctions.Mid(loChild.nodeName, 11);
					XmlNode loSource = loDoc.selectSingleNode("//Call/Params/DlgParams/" + lsSourceName);
					return loSource.text;
				}
			}
			return lDefaultProductType.ToString();
		}

		/// <summary>
		/// Writes base prices (quantity 0) for each price list whose cboSource_&lt;listID&gt; node
		/// names a source column with a non-empty value. The product ID may be changed by an event
		/// handler and is passed back by ref. Any exception returns false.
		/// </summary>
		private bool mbInsertPrices(ref ClientInfo oClientInfo, ref int lProductID, ref string[] asContent)
		{
			try
			{
				XmlDocument loSourceDoc = moLoadConfig(oClientInfo, "GetDataSource");
				// Scale handling "1" removes all of the product's rows for that list before the
				// insert, scales included; any other value removes only the quantity 0 row.
				string lsScaleHandling = loSourceDoc.selectSingleNode("//Call/Params/DlgParams/cboPriceDiscountScaleHandling").text;
				XmlDocument loDoc = moLoadConfig(oClientInfo, "PriceList");
				bool bChangeLog = ChangeLogMethods.gbChangeLogWithValues(oClientInfo, 2000);
				string lsTemplate = "INSERT INTO tdPriceListProducts(PriceID,PriceListID,ProductID,Quantity,Price) Values($1$,$2$,$3$,0,$4$)";
				foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
				{
					if (StringFunctions.Left(loChild.nodeName, 10) == "cboSource_")
					{
						// The list ID is the node name from character 11 on: cboSource_7 gives
						// list 7; non-numeric suffixes give 0 and are skipped.
						string lsPriceList = StringFunctions.Mid(loChild.nodeName, 11);
						int llPriceListID;
						if (DataTypeFunctions.IsNumeric(lsPriceList))
							llPriceListID = DataTypeFunctions.glCInt(lsPriceList);
						else
							llPriceListID = 0;
						if (llPriceListID > 0 && loChild.text.bIsNotNullOrEmpty())
						{
							int llColumn = DataTypeFunctions.glCInt(loChild.text);
							string lsPrice = asContent[llColumn];
							if (lsPrice.bIsNotNullOrEmpty())
							{
								if (lsScaleHandling == "1")
									DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "VariantID=0 AND ProductID=" + lProductID + " AND PriceListID=" + llPriceListID);
								else
									DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "Quantity=0 AND VariantID=0 AND ProductID=" + lProductID + " AND PriceListID=" + llPriceListID);
								string lsSql = StringFunctions.Replace(lsTemplate, "$1$", RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts"), true);
								lsSql = StringFunctions.Replace(lsSql, "$2$", llPriceListID, true);
								lsSql = StringFunctions.Replace(lsSql, "$3$", lProductID, true);
								// mcGetNumber reads both "1.234,56" and "1,234.56" as 1234.56
								// before the price is written as invariant text.
								decimal lcPrice = mcGetNumber(lsPrice);
								lsSql = StringFunctions.Replace(lsSql, "$4$", DataTypeFunctions.Str(lcPrice), true);
								DynamicObject loEventObject = new DynamicObject();
								loEventObject.set_Prop("tdPriceListProducts", lsSql);
								loEventObject.set_Prop("ProductID", lProductID);
								loEventObject.set_Prop("PriceListID", llPriceListID);
								string lsEventMessage = "";
								if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Import", "ProductImport", "tdPriceListProducts", loEventObject, ref lsEventMessage))
								{
									lsSql = loEventObject.get_sProp("tdPriceListProducts", "");
									lProductID = loEventObject.get_lProp("ProductID", 0);
									llPriceListID = loEventObject.get_lProp("PriceListID", 0);
								}
								DataMethods2.glDBExecute(oClientInfo, lsSql);
								if (bChangeLog)
								{
									string lsPriceListDesc = DataMethods.gsGetDBValue(oClientInfo, "PriceListDesc", "tdPriceLists", "PriceListID=" + llPriceListID, "", wfEnumDataSources.wfDataSourceData);
									// Logs the new price as a change on the product, formatted
									// with up to four decimals.
									ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Products", lProductID.ToString(), "", "Einzelpreis " + lsPriceListDesc, "", StringFunctions.Format(lcPrice, "#,##0.00##"));
								}
							}
						}
					}
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Writes scale prices. Nodes cboSource_&lt;list&gt;_&lt;scale&gt;_2 name the price column
		/// and cboSource_&lt;list&gt;_&lt;scale&gt;_1 the quantity column; for example
		/// cboSource_5_1_2 pairs with cboSource_5_1_1 for list 5.
		/// </summary>
		private bool mbInsertPriceScales(ref ClientInfo oClientInfo, ref int lProductID, ref string[] asContent)
		{
			try
			{
				XmlDocument loDoc = moLoadConfig(oClientInfo, "PriceListScales");
				string lsTemplate = "INSERT INTO tdPriceListProducts(PriceID,PriceListID,ProductID,Quantity,Price) Values($1$,$2$,$3$,$4$,$5$)";
				foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
				{
					if (StringFunctions.Left(loChild.nodeName, 10) == "cboSource_")
					{
						string[] asName = loChild.nodeName.Split('_');
						if (asName[3] == "2")
						{
							string lsPriceList = asName[1];
							int llPriceListID;
							decimal lcQuantity = default(decimal);
							XmlNode loQuantityNode = loDoc.selectSingleNode("//Call/Params/DlgParams/cboSource_" + asName[1] + "_" + asName[2] + "_1");
							if (loQuantityNode != null && DataTypeFunctions.IsNumeric(loQuantityNode.text))
							{
								int llQuantityColumn = DataTypeFunctions.glCInt(loQuantityNode.text);
								lcQuantity = mcGetNumber(asContent[llQuantityColumn]);
							}
							decimal lcPrice = default(decimal);
							if (DataTypeFunctions.IsNumeric(lsPriceList))
								llPriceListID = DataTypeFunctions.glCInt(lsPriceList);
							else
								llPriceListID = 0;
							// A scale is handled only with a positive quantity. The existing row
							// for that quantity is deleted first and a new one is inserted only
							// when the price is above 0, so a price of 0 removes the scale.
							if (llPriceListID > 0 && lcQuantity > decimal.Zero)
							{
								int llPriceColumn = DataTypeFunctions.glCInt(loChild.text);
								lcPrice = mcGetNumber(asContent[llPriceColumn]);
								DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "Quantity=" + DataTypeFunctions.Str(lcQuantity) + " AND VariantID=0 AND ProductID=" + lProductID + " AND PriceListID=" + llPriceListID);
								if (lcPrice > decimal.Zero)
								{
									string lsSql = StringFunctions.Replace(lsTemplate, "$1$", RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts"), true);
									lsSql = StringFunctions.Replace(lsSql, "$2$", llPriceListID, true);
									lsSql = StringFunctions.Replace(lsSql, "$3$", lProductID, true);
									lsSql = StringFunctions.Replace(lsSql, "$4$", DataTypeFunctions.Str(lcQuantity), true);
									lsSql = StringFunctions.Replace(lsSql, "$5$", DataTypeFunctions.Str(lcPrice), true);
									DataMethods2.glDBExecute(oClientInfo, lsSql);
								}
							}
						}
					}
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Writes base discounts per discount list in the same way as mbInsertPrices, including the
		/// scale-handling choice and the before-event; any exception returns false.
		/// </summary>
		private bool mbInsertDiscount(ref ClientInfo oClientInfo, ref int lProductID, ref string[] asContent)
		{
			XmlDocument loDoc;
			try
			{
				string lsDiscountList;
				int llDiscountListID;
				decimal lcDiscount;
				string lsTemplate, lsSql;
				XmlDocument loSourceDoc = moLoadConfig(oClientInfo, "GetDataSource");
				string lsScaleHandling = loSourceDoc.selectSingleNode("//Call/Params/DlgParams/cboPriceDiscountScaleHandling").text;
				loDoc = moLoadConfig(oClientInfo, "DiscountList");
				lsTemplate = "INSERT INTO tdDiscountListProducts(DiscountID,DiscountListID,ProductID,Quantity,Discount) VALUES($1$,$2$,$3$,0,$4$)";
				foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
				{
					if (StringFunctions.Left(loChild.nodeName, 10) == "cboSource_")
					{
						lsDiscountList = StringFunctions.Mid(loChild.nodeName, 11);
						if (DataTypeFunctions.IsNumeric(lsDiscountList))
							llDiscountListID = DataTypeFunctions.glCInt(lsDiscountList);
						else
							llDiscountListID = 0;
						if (llDiscountListID > 0 && loChild.text.bIsNotNullOrEmpty())
						{
							int llColumn = DataTypeFunctions.glCInt(loChild.text);
							string lsDiscount = asContent[llColumn];
							if (lsDiscount.bIsNotNullOrEmpty())
							{
								if (lsScaleHandling == "1")
									DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "VariantID=0 AND ProductID=" + lProductID + " AND DiscountListID=" + llDiscountListID);
								else
									DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "Quantity=0 AND VariantID=0 AND ProductID=" + lProductID + " AND DiscountListID=" + llDiscountListID);
								lsSql = StringFunctions.Replace(lsTemplate, "$1$", DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts")), true);
								lsSql = StringFunctions.Replace(lsSql, "$2$", DataTypeFunctions.gsCStr(llDiscountListID), true);
								lsSql = StringFunctions.Replace(lsSql, "$3$", DataTypeFunctions.gsCStr(lProductID), true);
								lcDiscount = mcGetNumber(lsDiscount);
								lsSql = StringFunctions.Replace(lsSql, "$4$", DataTypeFunctions.Str(lcDiscount), true);
								DynamicObject loEventObject = new DynamicObject();
								loEventObject.set_Prop("tdDiscountListProducts", lsSql);
								loEventObject.set_Prop("ProductID", lProductID);
								loEventObject.set_Prop("DiscountListID", llDiscountListID);
								string lsEventMessage = "";
								if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Import", "ProductImport", "tdDiscountListProducts", loEventObject, ref lsEventMessage))
								{
									lsSql = loEventObject.get_sProp("tdDiscountListProducts", "");
									lProductID = loEventObject.get_lProp("ProductID", 0);
									llDiscountListID = loEventObject.get_lProp("DiscountListID", 0);
								}
								DataMethods2.glDBExecute(oClientInfo, lsSql);
							}
						}
					}
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Writes discount scales with the same node naming and delete-then-insert rules as
		/// mbInsertPriceScales.
		/// </summary>
		private bool mbInsertDiscountScales(ref ClientInfo oClientInfo, ref int lProductID, ref string[] asContent)
		{
			try
			{
				XmlDocument loDoc = moLoadConfig(oClientInfo, "DiscountListScales");
				string lsTemplate = "INSERT INTO tdDiscountListProducts(DiscountID,DiscountListID,ProductID,Quantity,Discount) Values($1$,$2$,$3$,$4$,$5$)";
				foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
				{
					if (StringFunctions.Left(loChild.nodeName, 10) == "cboSource_")
					{
						string[] asName = loChild.nodeName.Split('_');
						if (asName[3] == "2")
						{
							string lsDiscountList = asName[1];
							int llDiscountListID;
							decimal lcQuantity = default(decimal);
							XmlNode loQuantityNode = loDoc.selectSingleNode("//Call/Params/DlgParams/cboSource_" + asName[1] + "_" + asName[2] + "_1");
							if (loQuantityNode != null && DataTypeFunctions.IsNumeric(loQuantityNode.text))
							{
								int llQuantityColumn = DataTypeFunctions.glCInt(loQuantityNode.text);
								lcQuantity = mcGetNumber(asContent[llQuantityColumn]);
							}
							decimal lcDiscount = default(decimal);
							if (DataTypeFunctions.IsNumeric(lsDiscountList))
								llDiscountListID = DataTypeFunctions.glCInt(lsDiscountList);
							else
								llDiscountListID = 0;
							if (llDiscountListID > 0 && lcQuantity > decimal.Zero)
							{
								int llDiscountColumn = DataTypeFunctions.glCInt(loChild.text);
								lcDiscount = mcGetNumber(asContent[llDiscountColumn]);
								DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "Quantity=" + DataTypeFunctions.Str(lcQuantity) + " AND VariantID=0 AND ProductID=" + lProductID + " AND DiscountListID=" + llDiscountListID);
								if (lcDiscount > decimal.Zero)
								{
									string lsSql = StringFunctions.Replace(lsTemplate, "$1$", RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts"), true);
									lsSql = StringFunctions.Replace(lsSql, "$2$", llDiscountListID, true);
									lsSql = StringFunctions.Replace(lsSql, "$3$", lProductID, true);
									lsSql = StringFunctions.Replace(lsSql, "$4$", DataTypeFunctions.Str(lcQuantity), true);
									lsSql = StringFunctions.Replace(lsSql, "$5$", DataTypeFunctions.Str(lcDiscount), true);
									DataMethods2.glDBExecute(oClientInfo, lsSql);
								}
							}
						}
					}
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Writes supplier data for one product and supplier from the SupplierScalePrices section.
		/// Direct fields on tdProductSuppliers are updated as the nodes are read; up to three
		/// quantity scales with prices and optional discounts are collected and inserted at the
		/// end. Returns true when there is no supplier or product, false on any exception.
		/// </summary>
		private bool mbInsertSupplierPrices(ClientInfo oClientInfo, int lProductID, int lSupplierID, string[] asContent)
		{
			decimal lcValue;
			string lsValue;
			string[] asName;
			decimal lcQuantity1 = default(decimal);
			decimal lcQuantity2 = default(decimal);
			decimal lcQuantity3 = default(decimal);
			decimal lcPrice1 = default(decimal);
			decimal lcPrice2 = default(decimal);
			decimal lcPrice3 = default(decimal);
			decimal lcDiscount1 = default(decimal);
			decimal lcDiscount2 = default(decimal);
			decimal lcDiscount3 = default(decimal);
			try
			{
				if (lSupplierID == 0 || lProductID == 0)
					return true;
				string lsWhere = "ProductID=" + lProductID + " AND SupplierID=" + lSupplierID;
				XmlDocument loDoc = moLoadConfig(oClientInfo, "SupplierScalePrices");
				bool bDeletePrices = true;
				string lsPriceTemplate, lsSql, lsDiscountTemplate;
				foreach (XmlNode loChild in loDoc.selectSingleNode("//Call/Params/DlgParams").childNodes())
				{
					if (loChild.text.bIsNullOrEmpty())
						continue;
					// Node names are split on ".", so "cbo_tdProductSuppliers.Price" gives the
					// table part and the field name.
					asName = StringFunctions.Split(loChild.nodeName, ".");
					if (BasicFunctions.UBound(asName) > 0)
					{
						if (asName[0] == "cbo_tdProductSuppliers")
						{
							DateTime ldDate;
							switch (asName[1])
							{
								case "Price":
									lcValue = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "Price=" + DataTypeFunctions.Str(lcValue), lsWhere);
									break;
								case "Discount":
									lcValue = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "Discount=" + DataTypeFunctions.Str(lcValue), lsWhere);
									break;
								case "ProductPurchaseNumber":
									lsValue = asContent[DataTypeFunctions.glCInt(loChild.text)];
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "ProductPurchaseNumber=" + lsValue.gs2Sql(50), lsWhere);
									break;
								case "ProductPurchaseName1":
									lsValue = asContent[DataTypeFunctions.glCInt(loChild.text)];
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "ProductPurchaseName1=" + lsValue.gs2Sql(100), lsWhere);
									break;
								case "ProductPurchaseName2":
									lsValue = asContent[DataTypeFunctions.glCInt(loChild.text)];
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "ProductPurchaseName2=" + lsValue.gs2Sql(100), lsWhere);
									break;
								case "ProcurementTime":
									lsValue = asContent[DataTypeFunctions.glCInt(loChild.text)];
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "ProcurementTime=" + DataTypeFunctions.glCInt(lsValue).ToString(), lsWhere);
									break;
								case "MinQuantity":
									lcValue = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "MinQuantity=" + lcValue.gs2Sql(), lsWhere);
									break;
								case "PriceDate":
									lsValue = asContent[DataTypeFunctions.glCInt(loChild.text)];
									// The price date is written only when the cell text parses as
									// a date.
									if (DateTime.TryParse(lsValue, out ldDate))
										DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "PriceDate=" + DataTools.gsDate2Sql(lsValue), lsWhere);
									break;
								case "PriceUnit":
									lcValue = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "PriceUnit=" + lcValue.gs2Sql(), lsWhere);
									break;
								case "BundleQuantity":
									lcValue = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
									DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", "BundleQuantity=" + lcValue.gs2Sql(), lsWhere);
									break;
								case "OrderUnit":
								case "PurchaseUnit":
									lsValue = asContent[DataTypeFunctions.glCInt(loChild.text)];
									// Order and purchase units are cut to 50 characters; the unit
									// key is the cleaned text cut to 10 characters. An empty key
									// skips the node.
									lsValue = StringFunctions.Trim(StringFunctions.Left(lsValue, 50));
									string lsUnitName = StringFunctions.gsCleanWordText(lsValue);
									lsUnitName = StringFunctions.Left(lsUnitName, 10);
									if (lsUnitName.bIsNullOrEmpty())
										continue;
									QueryParams qpUnit = new QueryParams("UnitName", lsUnitName);
									// Finds the unit by key, then by description, and creates it
									// when neither matches.
									string lsUnit = DataMethods.gsGetDBValuePQ(oClientInfo, "UnitName", "tdUnits", "UnitName=@UnitName", qpUnit, "", wfEnumDataSources.wfDataSourceData);
									qpUnit.AddParamString("UnitDesc", lsValue);
									if (lsUnit.bIsNullOrEmpty())
										lsUnit = DataMethods.gsGetDBValuePQ(oClientInfo, "UnitName", "tdUnits", "UnitDesc=@UnitDesc", qpUnit, "", wfEnumDataSources.wfDataSourceData);
									if (lsUnit.bIsNullOrEmpty())
									{
										string lsUnitSql = "INSERT INTO tdUnits(UnitName,UnitDesc) VALUES(@UnitName,@UnitDesc)";
										if (DataMethods2.glDBExecutePQ(oClientInfo, lsUnitSql, qpUnit) > 0)
										{
											lsUnit = lsUnitName;
											gLogBaseDataCreated(oClientInfo, "Units", lsUnitName);
										}
									}
									qpUnit = new QueryParams("UnitName", lsUnit);
									qpUnit.AddParamInt("ProductID", lProductID);
									// If the product already knows the unit, as an alternative
									// unit or as its base unit, it is set on the supplier row
									// directly.
									if (DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdProductUnits", "ProductID=@ProductID AND Unit=@UnitName", qpUnit, wfEnumDataSources.wfDataSourceData) || DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdProducts", "ProductID=@ProductID AND BaseUnit=@UnitName", qpUnit, wfEnumDataSources.wfDataSourceData))
										DataMethods2.glDBUpdatePQ(oClientInfo, "tdProductSuppliers", asName[1] + "=@UnitName", lsWhere, qpUnit);
									else
									{
										string lsSetting;
										int llSettingColumn;
										decimal lcFactor = default(decimal);
										int llDecimals = 0;
										// Otherwise a product unit is added first. The factor
										// comes from the <field>Factor column and is 1 when 0 or
										// less; the decimals come from <field>Decimals and are
										// limited to 0..4.
										lsSetting = XmlFunctions.gsGetXMLText(loChild.parentNode().xml, "cbo_tdProductSuppliers." + asName[1] + "Factor", "");
										if (!string.IsNullOrEmpty(lsSetting))
										{
											llSettingColumn = DataTypeFunctions.glCInt(lsSetting);
											lcFactor = DataTypeFunctions.gcCCur(asContent[llSettingColumn]);
										}
										if (lcFactor <= decimal.Zero)
											lcFactor = decimal.One;
										lsSetting = XmlFunctions.gsGetXMLText(loChild.parentNode().xml, "cbo_tdProductSuppliers." + asName[1] + "Decimals", "");
										if (!string.IsNullOrEmpty(lsSetting))
										{
											llSettingColumn = DataTypeFunctions.glCInt(lsSetting);
											llDecimals = DataTypeFunctions.glCInt(asContent[llSettingColumn]);
										}
										if (llDecimals > 4)
											llDecimals = 4;
										else if (llDecimals < 0)
											llDecimals = 0;
										qpUnit.AddParamInt("Decimals", llDecimals);
										qpUnit.AddParamCurr("Factor", lcFactor);
										string lsProductUnitSql = "INSERT INTO tdProductUnits (ProductID, Unit, UnitDecimals, UnitConversion) VALUES (@ProductID,@UnitName,@Decimals,@Factor)";
										if (DataMethods2.glDBExecutePQ(oClientInfo, lsProductUnitSql, qpUnit) > 0)
											DataMethods2.glDBUpdatePQ(oClientInfo, "tdProductSuppliers", asName[1] + "=@UnitName", lsWhere, qpUnit);
									}
									break;
							}
						}
						else if (asName[0] == "cbo_tdProductSupplierPrices")
						{
							// The first price-scale node deletes all existing supplier prices for
							// this pair; later nodes only collect values.
							if (bDeletePrices)
							{
								DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", lsWhere);
								bDeletePrices = false;
							}
							if (asName[1] == "Quantity1") lcQuantity1 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Quantity2") lcQuantity2 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Quantity3") lcQuantity3 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Price1") lcPrice1 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Price2") lcPrice2 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Price3") lcPrice3 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Discount1") lcDiscount1 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Discount2") lcDiscount2 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
							if (asName[1] == "Discount3") lcDiscount3 = DataTypeFunctions.gcCCur(asContent[DataTypeFunctions.glCInt(loChild.text)]);
						}
						else if (asName[0] == "txtcbo_tdProductSupplierPrices")
						{
							// Text nodes supply a fixed quantity for a scale whose quantity is
							// still 0 when they are reached.
							if (asName[1] == "Quantity1Text" && lcQuantity1 == decimal.Zero) lcQuantity1 = DataTypeFunctions.gcCCur(loChild.text);
							if (asName[1] == "Quantity2Text" && lcQuantity2 == decimal.Zero) lcQuantity2 = DataTypeFunctions.gcCCur(loChild.text);
							if (asName[1] == "Quantity3Text" && lcQuantity3 == decimal.Zero) lcQuantity3 = DataTypeFunctions.gcCCur(loChild.text);
						}
					}
				}
				// The discount template uses string.Format slots {0}..{2}; the price template uses
				// $0..$2 replacements.
				lsDiscountTemplate = "INSERT INTO tdProductSupplierDiscounts(DiscountID,ProductID,SupplierID,Quantity,Discount)VALUES({0}," + lProductID + ", " + lSupplierID + ",{1},{2})";
				lsPriceTemplate = "INSERT INTO tdProductSupplierPrices(PriceID,ProductID,SupplierID,Quantity,Price)VALUES($0," + lProductID + ", " + lSupplierID + ",$1,$2)";
				// A scale is written only with a non-zero quantity; its discount only when greater
				// than 0. Example: quantity 10, price 4.5, discount 0 inserts one price row and no
				// discount row.
				if (lcQuantity1 != decimal.Zero)
				{
					lsSql = StringFunctions.Replace(lsPriceTemplate, "$0", RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices"), true);
					lsSql = StringFunctions.Replace(lsSql, "$1", DataTypeFunctions.Str(lcQuantity1), true);
					lsSql = StringFunctions.Replace(lsSql, "$2", DataTypeFunctions.Str(lcPrice1), true);
					DataMethods2.glDBExecute(oClientInfo, lsSql);
					if (lcDiscount1 > decimal.Zero)
						DataMethods2.glDBExecute(oClientInfo, string.Format(lsDiscountTemplate, RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts"), DataTypeFunctions.Str(lcQuantity1), DataTypeFunctions.Str(lcDiscount1)));
				}
				if (lcQuantity2 != decimal.Zero)
				{
					lsSql = StringFunctions.Replace(lsPriceTemplate, "$0", RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices"), true);
					lsSql = StringFunctions.Replace(lsSql, "$1", DataTypeFunctions.Str(lcQuantity2), true);
					lsSql = StringFunctions.Replace(lsSql, "$2", DataTypeFunctions.Str(lcPrice2), true);
					DataMethods2.glDBExecute(oClientInfo, lsSql);
					if (lcDiscount2 > decimal.Zero)
						DataMethods2.glDBExecute(oClientInfo, string.Format(lsDiscountTemplate, RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts"), DataTypeFunctions.Str(lcQuantity2), DataTypeFunctions.Str(lcDiscount2)));
				}
				if (lcQuantity3 != decimal.Zero)
				{
					lsSql = StringFunctions.Replace(lsPriceTemplate, "$0", RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices"), true);
					lsSql = StringFunctions.Replace(lsSql, "$1", DataTypeFunctions.Str(lcQuantity3), true);
					lsSql = StringFunctions.Replace(lsSql, "$2", DataTypeFunctions.Str(lcPrice3), true);
					DataMethods2.glDBExecute(oClientInfo, lsSql);
					if (lcDiscount3 > decimal.Zero)
						DataMethods2.glDBExecute(oClientInfo, string.Format(lsDiscountTemplate, RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts"), DataTypeFunctions.Str(lcQuantity3), DataTypeFunctions.Str(lcDiscount3)));
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Finds the catalog for a cell text through the ProductCatalog section: a txtTarget_ node
		/// with exactly this text names its cboSource_ partner. A partner value of 0 creates a
		/// catalog from the text. Returns 0 when no target matches or on error.
		/// </summary>
		private int mlGetCatalog(ClientInfo oClientInfo, string sCatalogContent)
		{
			int llCatalogID = 0;
			try
			{
				XmlDocument loDoc = moLoadConfig(oClientInfo, "ProductCatalog");
				XmlNode loParams = loDoc.selectSingleNode("//Call/Params/DlgParams");
				if (loParams != null)
				{
					foreach (XmlNode loChild in loParams.childNodes())
					{
						if (StringFunctions.Left(loChild.nodeName, 10) == "txtTarget_" && string.Equals(loChild.text, sCatalogContent))
						{
							XmlNode loSource = loParams.selectSingleNode("cboSource_" + StringFunctions.Mid(loChild.nodeName, 11));
							if (loSource != null)
							{
								llCatalogID = DataTypeFunctions.glCInt(loSource.text);
								if (llCatalogID == 0)
									llCatalogID = mlCreateCatalog(oClientInfo, sCatalogContent);
							}
							return llCatalogID;
						}
					}
				}
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent(ex.ToString());
			}
			return llCatalogID;
		}

		/// <summary>
		/// Writes one description field per language from the ProductDesc&lt;field&gt; section,
		/// where cboSource_&lt;language&gt; nodes name the source column. Existing rows are updated
		/// and missing rows inserted. Returns false on any exception.
		/// </summary>
		private bool mbInsertProductDesc(ClientInfo oClientInfo, int lProductID, string[] asContent, string sFieldName, bool bConvertCRLF)
		{
			try
			{
				if (lProductID == 0)
					return true;
				string lsWhere = "ProductID=@ProductID AND Language=@Language";
				XmlDocument loDoc = moLoadConfig(oClientInfo, "ProductDesc" + sFieldName);
				XmlNode loParams = loDoc.selectSingleNode("//Call/Params/DlgParams");
				if (loParams != null)
				{
					QueryParams qp = new QueryParams("ProductID", lProductID);
					foreach (XmlNode loChild in loParams.childNodes())
					{
						string[] asName = StringFunctions.Split(loChild.nodeName, "_");
						if (BasicFunctions.UBound(asName) > 0 && asName[0] == "cboSource")
						{
							string lsLanguage = asName[1];
							string lsContent;
							if (loChild.text.bIsNotNullOrEmpty())
								lsContent = asContent[DataTypeFunctions.glCInt(loChild.text)];
							else
								lsContent = "";
							if (lsContent.bIsNotNullOrEmpty() && lsLanguage.bIsNotNullOrEmpty())
							{
								switch (sFieldName)
								{
									case "Name1":
										// Name1 and Name2 are cut to 100 characters; other fields
										// keep their full length.
										lsContent = StringFunctions.Left(lsContent, 100);
										break;
									case "Name2":
										lsContent = StringFunctions.Left(lsContent, 100);
										break;
									default:
										if (bConvertCRLF)
										{
											// CR+LF is replaced before a lone LF, so a Windows
											// line break becomes one <BR> and not a stray CR plus
											// <BR>.
											lsContent = StringFunctions.Replace(lsContent, StringFunctions.vbCrLf(), "<BR>", true);
											lsContent = StringFunctions.Replace(lsContent, StringFunctions.vbLf(), "<BR>", true);
										}
										break;
								}
								// Language and content are set on the shared parameter object for
								// each matching node, and product ID is set once.
								qp.AddParamString("Language", lsLanguage);
								qp.AddParamString("Content", lsContent);
								if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductDesc", lsWhere, qp, wfEnumDataSources.wfDataSourceData))
									DataMethods2.glDBUpdatePQ(oClientInfo, "tdProductDesc", sFieldName + "=@Content", lsWhere, qp);
								else
								{
									string lsSql = " INSERT INTO tdProductDesc(ProductID,Language," + sFieldName + ") VALUES (@ProductID,@Language,@Content)";
									DataMethods2.glDBExecutePQ(oClientInfo, lsSql, qp);
								}
							}
						}
					}
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Converts a cell value to SQL text for one attribute, chosen by the attribute's
		/// AttributeType. Type 0 is text cut to length with quotes doubled, 1 and 4 integers, 2
		/// currency, 3 a date and 5 a list value; unknown types get only the quotes doubled.
		/// </summary>
		private string msCreateAttribute(ClientInfo oClientInfo, string sFieldAttr, string sAttributeValue, int lLength)
		{
			string lsResult;
			// The attribute name is the field name without "tdAttributeValues.Attr_":
			// tdAttributeValues.Attr_Color gives Color.
			string lsAttribute = StringFunctions.Replace(sFieldAttr, "tdAttributeValues.Attr_", "", true);
			int llAttributeType = DataMethods.glGetDBValue(oClientInfo, "AttributeType", "tdAttributes", "AttributeName=" + DataTools.gsStr2Sql(lsAttribute), 0, wfEnumDataSources.wfDataSourceData);
			switch (llAttributeType)
			{
				case 0:
					// Text goes between the quotes that gsStr2Sql put around the placeholder, so
					// only single quotes inside it are doubled.
					lsResult = ReplaceAZ(StringFunctions.Left(sAttributeValue, lLength));
					break;
				case 1:
					lsResult = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sAttributeValue));
					break;
				case 2:
					lsResult = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sAttributeValue));
					break;
				case 3:
					lsResult = DataTypeFunctions.gsCStr(DataTools.gsDate2Sql(sAttributeValue));
					break;
				case 4:
					lsResult = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sAttributeValue));
					break;
				case 5:
					lsResult = ReplaceAZ(msCheckAttribute(oClientInfo, lsAttribute, sAttributeValue, lLength));
					break;
				default:
					lsResult = ReplaceAZ(sAttributeValue);
					break;
			}
			return lsResult;
		}

		/// <summary>
		/// Makes sure the value exists in the attribute's list, trimmed and cut to lLength, and
		/// returns that value. Insert errors are only logged.
		/// </summary>
		private string msCheckAttribute(ClientInfo oClientInfo, string sAttribute, string sAttributeValue, int lLength)
		{
			string lsValue = StringFunctions.Trim(StringFunctions.Left(sAttributeValue, lLength));
			QueryParams qp = new QueryParams("Name", sAttribute);
			qp.AddParamString("Value", lsValue);
			if (!DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdAttributesLists", "AttributeName=@Name AND ListValue=@Value", qp, wfEnumDataSources.wfDataSourceData))
			{
				try
				{
					DataMethods2.glDBExecutePQ(oClientInfo, "Insert Into tdAttributesLists(AttributeName,ListValue) Values(@Name,@Value)", qp);
					gLogBaseDataCreated(oClientInfo, "Attributes", sAttribute);
				}
				catch (Exception ex)
				{
					oClientInfo.LogSysEvent(ex.ToString());
				}
			}
			return lsValue;
		}

		/// <summary>
		/// Reads the start dialog options: the return value is chkConverID, and the product type
		/// and CR/LF conversion are passed back by ref. Options without a node keep the caller's
		/// values.
		/// </summary>
		private bool mbConvertNumbers(ClientInfo oClientInfo, ref int lProductType, ref bool bConvertCRLF)
		{
			bool bConvert = false;
			XmlDocument loDoc = moLoadConfig(oClientInfo, "Start");
			XmlNode loNode = loDoc.selectSingleNode("//Call/Params/DlgParams/chkConverID");
			if (loNode != null)
				bConvert = DataTypeFunctions.gbCBool(loNode.text);
			loNode = loDoc.selectSingleNode("//Call/Params/DlgParams/cboProductType");
			if (loNode != null)
				lProductType = DataTypeFunctions.glCInt(loNode.text);
			loNode = loDoc.selectSingleNode("//Call/Params/DlgParams/chkConvertCRLF");
			if (loNode != null)
				bConvertCRLF = DataTypeFunctions.gbCBool(loNode.text);
			return bConvert;
		}

		/// <summary>
		/// Reads the update mode and the three match checkboxes from the start dialog, and stores
		/// the checkboxes as user preferences for the next run.
		/// </summary>
		private void mUpdateProducts(ClientInfo oClientInfo, ref int lUpdateProducts, ref bool bUseManufacturerNumber, ref bool bUseEANNumber, ref bool bUseProductNumber)
		{
			XmlDocument loDoc = moLoadConfig(oClientInfo, "Start");
			XmlNode loNode = loDoc.selectSingleNode("//Call/Params/DlgParams/cboUpdateProducts");
			lUpdateProducts = DataTypeFunctions.glCInt(loNode.text);
			loNode = loDoc.selectSingleNode("//Call/Params/DlgParams/chkUpdateManufacturerNumber");
			bUseManufacturerNumber = DataTypeFunctions.gbCBool(loNode.text);
			User.gbSetUserPreference(oClientInfo, "ProductImportCheckManu", DataTypeFunctions.glCInt(bUseManufacturerNumber), false, false);
			bUseEANNumber = DataTypeFunctions.gbCBool(loDoc.selectSingleNode("//Call/Params/DlgParams/chkUseEANNumber").text);
			User.gbSetUserPreference(oClientInfo, "ProductImportCheckUseEANNumber", DataTypeFunctions.glCInt(bUseEANNumber), false, false);
			bUseProductNumber = DataTypeFunctions.gbCBool(loDoc.selectSingleNode("//Call/Params/DlgParams/chkUseProductNumber").text);
			User.gbSetUserPreference(oClientInfo, "ProductImportCheckUseProductNumber", DataTypeFunctions.glCInt(bUseProductNumber), false, false);
		}

		/// <summary>
		/// Doubles single quotes so a value can sit inside an SQL string literal: O'Brien becomes
		/// O''Brien.
		/// </summary>
		private string ReplaceAZ(string sValue)
		{
			return StringFunctions.Replace(sValue, "'", "''", true);
		}

		/// <summary>
		/// Parses numbers with two decimals in either notation. If the third character from the end
		/// is "." or ",", the separators before it are removed and the current culture's decimal
		/// separator is used: "1.234,56" gives 1234 + separator + 56. Other forms, such as "12.5",
		/// go to gcCCur unchanged.
		/// </summary>
		private decimal mcGetNumber(string sNumber)
		{
			string lsDecimals = StringFunctions.Right(sNumber, 3);
			if (StringFunctions.Len(lsDecimals) == 3 && (StringFunctions.Left(lsDecimals, 1) == "." || StringFunctions.Left(lsDecimals, 1) == ","))
			{
				string lsInteger = StringFunctions.Left(sNumber, StringFunctions.Len(sNumber) - 3);
				lsDecimals = StringFunctions.Right(lsDecimals, 2);
				lsInteger = StringFunctions.Replace(lsInteger, ",", "", true);
				lsInteger = StringFunctions.Replace(lsInteger, ".", "", true);
				sNumber = lsInteger + CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator + lsDecimals;
			}
			return DataTypeFunctions.gcCCur(sNumber);
		}

		/// <summary>
		/// Returns the text key for a description in a lookup table and creates the entry when
		/// needed. The description is cut to 50 characters. When it is unknown, the key is the
		/// cleaned text cut to lKeyLength; an existing row with that key is reused, otherwise a row
		/// is inserted and logged. Empty input gives "".
		/// </summary>
		internal string msCreateGeneral(ClientInfo oClientInfo, string sContent, string sEntity, string sTable, string sColKey, string sColDesc, int lKeyLength = 10)
		{
			if (string.IsNullOrEmpty(sContent))
				return "";
			sContent = StringFunctions.Trim(StringFunctions.Left(sContent, 50));
			QueryParams qp = new QueryParams("ColDesc", sContent);
			string lsKey = DataMethods.gsGetDBValuePQ(oClientInfo, sColKey, sTable, sColDesc + "=@ColDesc", qp, "", wfEnumDataSources.wfDataSourceData);
			if (string.IsNullOrEmpty(lsKey))
			{
				lsKey = StringFunctions.gsCleanWordText(sContent);
				lsKey = StringFunctions.Trim(StringFunctions.Left(lsKey, lKeyLength));
				if (!string.IsNullOrEmpty(lsKey))
				{
					qp.AddParamString("ColKey", lsKey);
					string lsExisting = DataMethods.gsGetDBValuePQ(oClientInfo, sColKey, sTable, sColKey + "=@ColKey", qp, "", wfEnumDataSources.wfDataSourceData);
					if (string.IsNullOrEmpty(lsExisting))
					{
						DataMethods2.glDBExecutePQ(oClientInfo, "Insert Into " + sTable + "(" + sColKey + "," + sColDesc + ") Values(@ColKey,@ColDesc)", qp);
						gLogBaseDataCreated(oClientInfo, sEntity, lsKey);
					}
					else
						lsKey = lsExisting;
				}
			}
			return lsKey;
		}

		/// <summary>
		/// Numeric-key variant: finds the ID by description, cut to lDescLength; if none is found a
		/// new record ID is inserted and logged. Empty input gives 0.
		/// </summary>
		internal int mlCreateGeneral(ClientInfo oClientInfo, string sContent, string sEntity, string sTable, string sColKey, string sColDesc, int lDescLength = 50)
		{
			sContent = StringFunctions.Trim(StringFunctions.Left(sContent, lDescLength));
			if (string.IsNullOrEmpty(sContent))
				return 0;
			QueryParams qp = new QueryParams("ColDesc", sContent);
			int llKey = DataMethods.glGetDBValuePQ(oClientInfo, sColKey, sTable, sColDesc + "=@ColDesc", qp, 0, wfEnumDataSources.wfDataSourceData);
			if (llKey == 0)
			{
				llKey = RecordID.glGetNextRecordID(oClientInfo, sTable);
				qp.AddParamInt("ColKey", llKey);
				DataMethods2.glDBExecutePQ(oClientInfo, "Insert Into " + sTable + "(" + sColKey + "," + sColDesc + ") Values(@ColKey,@ColDesc)", qp);
				gLogBaseDataCreated(oClientInfo, sEntity, llKey);
			}
			return llKey;
		}

		/// <summary>
		/// Finds a catalog whose name or description equals the text, cut to 100 characters;
		/// otherwise creates one with that text as both name and description and logs it. Empty
		/// text gives 0.
		/// </summary>
		internal int mlCreateCatalog(ClientInfo oClientInfo, string sContent)
		{
			sContent = StringFunctions.Trim(StringFunctions.Left(sContent, 100));
			if (string.IsNullOrEmpty(sContent))
				return 0;
			QueryParams qp = new QueryParams("ColDesc", sContent);
			int llCatalogID = DataMethods.glGetDBValuePQ(oClientInfo, "CatalogID", "tdProductCatalogs", "CatalogName=@ColDesc", qp, 0, wfEnumDataSources.wfDataSourceData);
			if (llCatalogID == 0)
				llCatalogID = DataMethods.glGetDBValuePQ(oClientInfo, "CatalogID", "tdProductCatalogs", "CatalogDesc=@ColDesc", qp, 0, wfEnumDataSources.wfDataSourceData);
			if (llCatalogID == 0)
			{
				llCatalogID = RecordID.glGetNextRecordID(oClientInfo, "tdProductCatalogs");
				qp.AddParamInt("ColKey", llCatalogID);
				DataMethods2.glDBExecutePQ(oClientInfo, "Insert Into tdProductCatalogs(CatalogID,CatalogName,CatalogDesc) Values(@ColKey,@ColDesc,@ColDesc)", qp);
				gLogBaseDataCreated(oClientInfo, "ProductCatalogs", llCatalogID);
			}
			return llCatalogID;
		}
	}
}
