/*
 * Saves an inventory count form and fills in or resets counts in bulk. bUpdateInventory parses the
 * form XML and sets the count date on tdInventory. For each of ten rows it may add a position
 * through InventoryOpen, then writes BalanceCount and AverageValue to tdInventoryPos. It then
 * either stores per-variant and serial-number counts through mbUpdateVariants or resets those
 * child rows. bSetBalanceCount and bSetSystemCount fill or zero counts for a whole warehouse and
 * inventory, always updating the child tables tdInventoryPosVariant and
 * tdInventoryPosSerialNumbers, keyed by PosID, together with their parent position.
 */
using System;
using System.Globalization;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Stock.StockInventory
{
	public class InventoryEdit
	{
		/// <summary>
		/// Backing field for moInventoryOpen; it stays null until that property is first read.
		/// </summary>
		private InventoryOpen moInventoryOpenInt;
		private object t1;
		private object t2;
		/// <summary>
		/// Expects InventoryID, txtCountDate and WarehouseID elements plus per-row elements
		/// suffixed _R0 to _R9. It returns false when an exception is caught and logged, when a
		/// position cannot be added, or when variants cannot be saved. Updates already issued for
		/// earlier rows are not undone here.
		/// </summary>
		public bool bUpdateInventory(ClientInfo oClientinfo, string sValues)
		{
			XmlDocument oXMLFormValues;
			XmlNode oXMLNode;
			int lPosID;
			decimal cBalanceCount;
			cBalanceCount = 0;
			string sUpdate;
			int lInventoryID;
			int lRow = 0;
			try
			{
				
				oXMLFormValues = new XmlDocument();
				oXMLFormValues.loadXML(sValues);
				
				lInventoryID = DataTypeFunctions.glCInt(oXMLFormValues.selectSingleNode("//InventoryID").text);
				
				oXMLNode = oXMLFormValues.selectSingleNode("//txtCountDate");
				DataMethods2.glDBUpdate(oClientinfo, "tdInventory", "CountDate=" + DataTools.gsDate2Sql(oXMLNode.text), "InventoryID=" + lInventoryID);
				
				// The form always carries exactly ten rows, indexes 0 through 9.
				for (lRow = 0; lRow <= 9; lRow++)
				{
					bool bBalanceCountSet;
					decimal cAverageValue;
					oXMLNode = oXMLFormValues.selectSingleNode("//txtPosID_R" + lRow);
					// A row with no position ID but with a product ID is a new line. The product
					// from the matching Ext node becomes a new position, and its ID is written
					// back into the row's txtPosID node.
					if (Sys.Data.Extensions.bIsNullOrEmpty(oXMLNode.text))
					{
						oXMLNode = oXMLFormValues.selectSingleNode("//txtProductID_R" + lRow);
						if (Sys.Data.Extensions.bIsNotNullOrEmpty(oXMLNode.text))
						{
							oXMLNode = oXMLFormValues.selectSingleNode("//txtProductID_R" + lRow + "Ext");
							lPosID = DataTypeFunctions.glCInt(moInventoryOpen.lAddInventoryPosition(oClientinfo, lInventoryID, DataTypeFunctions.glCInt(oXMLFormValues.selectSingleNode("//WarehouseID").text), oXMLNode.text));
							oXMLNode = oXMLFormValues.selectSingleNode("//txtPosID_R" + lRow);
							if ((lPosID != 0))
							{
								// Storing the new ID in the XML lets the block below treat new and
								// existing rows alike.
								oXMLNode.text = DataTypeFunctions.gsCStr(lPosID);
							}
							else
							{
								oClientinfo.oErrors.bAdd(4000, Dictionary.gsTranslate(oClientinfo, "Folgender Artikel konnte nicht hinzugefügt werden:" + lRow), "Inventur");
								return false;
							}
						}
					}
					
					// The node is read again because oXMLNode was reassigned while adding the
					// position.
					oXMLNode = oXMLFormValues.selectSingleNode("//txtPosID_R" + lRow);
					if (Sys.Data.Extensions.bIsNotNullOrEmpty(oXMLNode.text))
					{
						lPosID = DataTypeFunctions.glCInt(oXMLNode.text);
						
						oXMLNode = oXMLFormValues.selectSingleNode("//txtBalanceCount_R" + lRow);
						// An empty count is stored as null, meaning not counted, as distinct from
						// zero. bBalanceCountSet keeps that difference for the child reset further
						// down.
						if (Sys.Data.Extensions.bIsNotNullOrEmpty(oXMLNode.text))
						{
							cBalanceCount = DataTypeFunctions.gcCCur(oXMLNode.text);
							sUpdate = "BalanceCount=" + DataTypeFunctions.Str(cBalanceCount);
							bBalanceCountSet = true;
						}
						else
						{
							sUpdate = "BalanceCount=null";
							cBalanceCount = 0;
							bBalanceCountSet = false;
						}
						
						oXMLNode = oXMLFormValues.selectSingleNode("//chkAverageValue_R" + lRow);
						// A value of "-1" marks the checkbox as checked. Only then is an average
						// value written. If parsing it throws, the catch stores null instead.
						if ((oXMLNode.text == "-1"))
						{
							oXMLNode = oXMLFormValues.selectSingleNode("//txtAverageValue_R" + lRow);
							try
							{
								cAverageValue = DataTypeFunctions.gcCCur(oXMLNode.text);
								sUpdate = sUpdate + ",AverageValue=" + DataTypeFunctions.Str(cAverageValue);
							}
							catch
							{
								sUpdate = sUpdate + ",AverageValue=" + "null";
							}
						}
						else
						{
							sUpdate = sUpdate + ",AverageValue=" + "null";
							
						}
						
						// Both columns go into one update. For example, a count of 5 with the box
						// unchecked yields BalanceCount=5,AverageValue=null, with 5 formatted by
						// Str.
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPos", sUpdate, "PosID=" + lPosID);
						
						
						// ** update VariantData if there are variants
						
						oXMLNode = oXMLFormValues.selectSingleNode("//txtVariantInfo_R" + (lRow));
						// The variant info is itself an XML document stored as text in this node,
						// so it is parsed separately.
						if (Sys.Data.Extensions.bIsNotNullOrEmpty(oXMLNode.text))
						{
							string sVariantInfo = oXMLNode.text;
							XmlDocument oXMLVariantInfo;
							oXMLVariantInfo = new XmlDocument();
							oXMLVariantInfo.loadXML(sVariantInfo);
							
							if ((mbUpdateVariants(oClientinfo, lPosID, oXMLVariantInfo) == false))
							{
								oClientinfo.oErrors.bAdd(4001, Dictionary.gsTranslate(oClientinfo, "Die Varianteninformationen zu dem folgenden Artikel konnte nicht gespeichert werden :" + lRow), "Inventur");
								return false;
							}
						}
						else
						{
							// delete existing
							if ((cBalanceCount == 0))
							{
								if (bBalanceCountSet)
								{
									DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=0", "PosID=" + lPosID);
									DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=0", "PosID= " + lPosID);
								}
								else
								{
									DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=null", "PosID=" + lPosID);
									DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=null", "PosID= " + lPosID);
								}
							}
						}
					}
				}
				
				
				return true;
			}
			catch (Exception exc)
			{ 
				// The error is logged and the caller sees only false.
				oClientinfo.LogSysEvent("Fehler in bUpdateInventory: " + exc.Message);
				return false;
				
			}
		}
		
		/// <summary>
		/// Mode 1 copies BalanceSystem into counts that are still null, mode 2 sets them to 0, and
		/// any other mode changes nothing but returns true. The SET text carries a FROM join, so
		/// child rows can be filtered by the parent's WarehouseID, InventoryID and BalanceCount.
		/// </summary>
		public bool bSetBalanceCount(ClientInfo oClientinfo, int nMode, int lInventoryID, int lWarehouseID)
		{
			try
			{
				switch (nMode)
				{
					case 1:
						// Child rows are updated first because their condition needs the parent
						// count to be null. The parent update below fills that count, after which
						// no child row would match.
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers ",
							"tdInventoryPosSerialNumbers.BalanceCount=tdInventoryPosSerialNumbers.BalanceSystem " + 
							"From tdInventoryPosSerialNumbers  inner join tdInventoryPos  on tdInventoryPos.PosID=tdInventoryPosSerialNumbers.PosID ", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount is null");

						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant",  "tdInventoryPosVariant.BalanceCount=tdInventoryPosVariant.BalanceSystem " + 
							" FROM tdInventoryPosVariant  inner join tdInventoryPos on tdInventoryPos.PosID=tdInventoryPosVariant.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount is null");

						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPos", "BalanceCount=BalanceSystem", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND BalanceCount is null");
						// After copying, a position is set back to null if any of its variants has
						// a negative count or its own count is negative. The two child updates
						// that follow then null that position's children, so they must run after
						// these two.
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPos", "tdInventoryPos.BalanceCount = null" + 
							" FROM tdInventoryPosVariant  inner join tdInventoryPos on tdInventoryPos.PosID=tdInventoryPosVariant.PosID",  "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPosVariant.BalanceCount < 0");

						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPos", "tdInventoryPos.BalanceCount = null", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount < 0");
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "tdInventoryPosSerialNumbers.BalanceCount = null" +
							" FROM tdInventoryPosSerialNumbers  inner join tdInventoryPos on tdInventoryPos.PosID=tdInventoryPosSerialNumbers.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount is null");
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "tdInventoryPosVariant.BalanceCount = null" +
							" FROM tdInventoryPosVariant  inner join tdInventoryPos on tdInventoryPos.PosID=tdInventoryPosVariant.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount is null");
						break;
					case 2:
						// Children again come before the parent, so that the null parent count
						// still selects them.
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "tdInventoryPosSerialNumbers.BalanceCount=0" + 
							" FROM tdInventoryPosSerialNumbers  inner join tdInventoryPos  on tdInventoryPos.PosID=tdInventoryPosSerialNumbers.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount is null");
						
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "tdInventoryPosVariant.BalanceCount=0" + 
							" FROM tdInventoryPosVariant  inner join tdInventoryPos on tdInventoryPos.PosID=tdInventoryPosVariant.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND tdInventoryPos.BalanceCount is null");
						
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPos", "BalanceCount=0", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID + " AND BalanceCount is null");
						break;
				}
				return true;
			}
			catch
			{
				return false;
				
			}
		}
		
		/// <summary>
		/// Only mode 2 does anything. It zeroes BalanceSystem on every position of the warehouse
		/// and inventory and on their children, whatever their counts are. Other modes return true,
		/// and exceptions return false.
		/// </summary>
		public bool bSetSystemCount(ClientInfo oClientinfo, int nMode, int lInventoryID, int lWarehouseID)
		{
			try
			{
				switch (nMode)
				{
					
					case 2: 
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "tdInventoryPosSerialNumbers.BalanceSystem=0" +
							" FROM tdInventoryPosSerialNumbers  inner join tdInventoryPos  on tdInventoryPos.PosID=tdInventoryPosSerialNumbers.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID);
						
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "tdInventoryPosVariant.BalanceSystem=0" +
							" FROM tdInventoryPosVariant  inner join tdInventoryPos on tdInventoryPos.PosID=tdInventoryPosVariant.PosID", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID);
						
						DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPos", "BalanceSystem=0", "WarehouseID=" + lWarehouseID + " AND InventoryID=" + lInventoryID);
						
						break;
				}
				return true;
			}
			catch
			{
				return false;
				
			}
		}
		
		/// <summary>
		/// All serial and variant counts of the position are first set to zero, so variants missing
		/// from the XML end up counted as zero. Each Variant element supplies a VariantID, a
		/// Quantity and a semicolon-separated IdentGroups list.
		/// </summary>
		private bool mbUpdateVariants(ClientInfo oClientinfo, int lPosID, XmlDocument oXMLVariantInfo)
		{
			// ** get current PosVariantID fro this variant
			int lVariantID = 0;
			string sValues;
			decimal cBalance;
			int lPosVariantID = 0;
			DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=0", "PosID= " + lPosID);
			DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=0", "PosID= " + lPosID);
			string sUpdate;
			string[] servals;
			int lRow;
			

			foreach (XmlNode oNode in oXMLVariantInfo.selectNodes("//*/Variant"))
			{
				lVariantID = DataTypeFunctions.glCInt(oNode.selectSingleNode("VariantID").text);
				cBalance = DataTypeFunctions.gcCCur(oNode.selectSingleNode("Quantity").text);
				sValues = oNode.selectSingleNode("IdentGroups").text;


				// An update touching anything other than exactly one row is treated as missing. A
				// new variant row is then inserted with the next PosVariantID within this
				// position; for example, existing IDs 1 and 2 give 3.
				if (DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=" + DataTypeFunctions.Str(cBalance), "PosID=" + lPosID + " AND VariantID=" + lVariantID) != 1)
				{
					
					lPosVariantID = DataMethods.glGetDBValue(oClientinfo, "max(PosVariantID)", "tdInventoryPosVariant", "PosID=" + lPosID);
					lPosVariantID = lPosVariantID + 1;
					
					sUpdate = "Insert tdInventoryPosVariant(PosID,PosVariantID,VariantID,BalanceCount) Values($1$,$2$,$3$,$4$)";
					sUpdate = StringFunctions.Replace(sUpdate, "$1$", lPosID, true);
					sUpdate = StringFunctions.Replace(sUpdate, "$2$", lPosVariantID, true);
					sUpdate = StringFunctions.Replace(sUpdate, "$3$", lVariantID, true);
					sUpdate = StringFunctions.Replace(sUpdate, "$4$", DataTypeFunctions.Str(cBalance), true);

					if (DataMethods2.glDBExecute(oClientinfo, sUpdate) != 1)
					{
						return false;
					}

					
				}
				
				if (Sys.Data.Extensions.bIsNotNullOrEmpty(sValues))
				{
					servals = StringFunctions.Split(sValues, ";");
					// When the variant row already existed, its PosVariantID is still 0 here and
					// is looked up by PosID and VariantID.
					if (lPosVariantID == 0)
						lPosVariantID = DataMethods.glGetDBValue(oClientinfo, "PosVariantID", "tdInventoryPosVariant", "PosID=" + lPosID + " AND VariantID=" + lVariantID);
					
					for (lRow = 0; lRow <= BasicFunctions.UBound(servals); lRow++)
					{
						long lIdentGroup;
						// Every entry must parse as an integer, or the method returns false,
						// leaving earlier writes in place. Reformatting with the invariant culture
						// puts only the parsed number into the condition.
						if (!long.TryParse(servals[lRow], NumberStyles.Integer, CultureInfo.InvariantCulture, out lIdentGroup))
						{
							return false;
						}
						string sIdentGroup = lIdentGroup.ToString(CultureInfo.InvariantCulture);
						// Each listed ident group counts as one. A missing serial row is inserted
						// with BalanceCount 1 and BalanceSystem 0.
						if (DataMethods2.glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=1", "PosID= " + lPosID + " AND PosVariantID=" + lPosVariantID + " AND IdentGroup=" + sIdentGroup) != 1)
						{
							sUpdate = "Insert tdInventoryPosSerialnumbers(PosID,PosVariantID,IdentGroup,BalanceCount,BalanceSystem) Values($1$,$2$,$3$,1,0)";
							
							sUpdate = StringFunctions.Replace(sUpdate, "$1$", lPosID, true);
							sUpdate = StringFunctions.Replace(sUpdate, "$2$", lPosVariantID, true);
							sUpdate = StringFunctions.Replace(sUpdate, "$3$", sIdentGroup, true);
							if (DataMethods2.glDBExecute(oClientinfo, sUpdate) != 1)
							{
								return false;
							}
						}
					}
				}
				
				// These are reset so the next variant does not reuse this one's PosVariantID and
				// skip the lookup above.
				lPosVariantID = 0;
				lVariantID = 0;
				cBalance = 0;
				sValues = "";
			}
			
			
			return true;
			
		}
		/// <summary>
		/// Creates a single InventoryOpen on first use and reuses it for later calls on this
		/// instance.
		/// </summary>
		private InventoryOpen moInventoryOpen
		{
			get
			{
				if (moInventoryOpenInt == null)
					moInventoryOpenInt = new InventoryOpen();
				return moInventoryOpenInt;
			}
		}

		/// <summary>
		/// Clearing the field makes the next read of moInventoryOpen create a fresh instance.
		/// </summary>
		private void Class_Terminate_Renamed()
		{
			moInventoryOpenInt = null;
			
		}
		
	}
}
