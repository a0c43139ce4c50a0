/*
 * Saves and loads the type-specific detail of one calculation position, keyed by PosID in
 * tdCalculationDefinition. Both methods first read the position's PosType and branch on it:
 * DirectCost, IndirectCost and Sum have their own detail tables, and Group uses only the base row.
 * Any other type goes to a "Before" event in the "Calculation" area, with a DynamicObject carrying
 * the PosID and either the XML being saved or the PosType being loaded. Saving then writes
 * settings shared by all types back into tdCalculationDefinition, some of them across the whole
 * schema version the position belongs to.
 */
using System;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Calculation.Calculation
{
	public class PosUpdate
	{

		/// <summary>
		/// Returns false when the event vetoes an unknown type or when anything inside the try
		/// throws, and true otherwise.
		/// </summary>
		public static bool gbUpdatePosDetail(ClientInfo oClientInfo, int lPosID, string sXMLPosInfo)
		{
			string sError = "";
			XmlDocument xmlPosInfo;
			DynamicObject oDynObject = new DynamicObject();
			string sSQL;
			// This lookup and the XML load below sit outside the try, so any exception they raise
			// reaches the caller instead of becoming false.
			string sPosType =  DataMethods.gsGetDBValue(oClientInfo, "PosType", "tdCalculationDefinition", "PosID=" + lPosID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sCostType; //txtTargetCostType
			string sShowSinglePrice; //chkShowSinglePrice

			xmlPosInfo = new XmlDocument();
			xmlPosInfo.loadXML(sXMLPosInfo);
			try
			{
				switch (sPosType)
				{
					case "DirectCost":
						// The existing detail row is deleted and a new one inserted, so saving
						// replaces the detail rather than updating it in place.
						DataMethods2.glDBDelete(oClientInfo, "tdCalculationDefinitionDetailDirectCost", "PosID=" + lPosID.ToString());
                        sSQL = "Insert tdCalculationDefinitionDetailDirectCost(PosID,CostElement) VALUES($1$,$2$)";
                        sSQL = StringFunctions.Replace(sSQL, "$1$", lPosID, true);
						string sCostElement = xmlPosInfo.selectSingleNode("//*/txtCostElement").text;
                        // Text fields are converted with glCInt before being put into the SQL, so
                        // "12" becomes the number 12 in the statement.
                        sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.glCInt(sCostElement), true);
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
						break;
					case "IndirectCost":
						DataMethods2.glDBDelete(oClientInfo, "tdCalculationDefinitionDetailIndirectCost", "PosID=" + lPosID.ToString());
						sSQL = "Insert tdCalculationDefinitionDetailIndirectCost(PosID,CostRate,RefPosID) VALUES($1$,$2$,$3$)";
                        sSQL = StringFunctions.Replace(sSQL, "$1$", lPosID, true);
                        string sCostRate = xmlPosInfo.selectSingleNode("//*/txtCostRate").text;
						// The cost rate goes through gcCCur and back to text instead of glCInt, so
						// a fractional rate is not cut down to an integer.
						sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sCostRate)), true);
						string sRefPosID = xmlPosInfo.selectSingleNode("//*/txtRefPosID").text;
                        sSQL = StringFunctions.Replace(sSQL, "$3$", DataTypeFunctions.glCInt(sRefPosID), true);
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                        break;
					case "Sum":
						DataMethods2.glDBDelete(oClientInfo, "dbo.tdCalculationDefinitionDetailSum", "PosID=" + lPosID.ToString());
                        sSQL = "Insert tdCalculationDefinitionDetailSum(PosID,SumType) VALUES($1$,$2$)";
						sSQL = StringFunctions.Replace(sSQL, "$1$", lPosID, true);
						string sSumType = xmlPosInfo.selectSingleNode("//*/cboSumType").text;
                        sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.glCInt(sSumType), true);
                        dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL);
						break;
					// Group has no detail table, so only the shared settings further down are
					// written for it.
					case "Group":
						break;
					default:
						oDynObject.set_Prop("Info", sXMLPosInfo);
						oDynObject.set_Prop("PosID", lPosID);
						// A handler can reject the save. On false, its error text is recorded and
						// the method returns before any shared setting is written. On true,
						// execution continues with the shared settings.
						if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Calculation", "SavePosition", sPosType, oDynObject, ref sError))
						{
							oClientInfo.oErrors.bAdd(0, sError , "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
							return false;
						}
						break;
				}

				sCostType = xmlPosInfo.selectSingleNode("//*/txtTargetCostType").text;
				sShowSinglePrice = xmlPosInfo.selectSingleNode("//*/chkShowSinglePrice").text;

				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "TargetCostType= " +  DataTypeFunctions.glCInt(sCostType).ToString() + " ,ShowSinglePrice= " + DataTypeFunctions.glCInt(sShowSinglePrice).ToString(), "PosID=" + lPosID.ToString());

				// Schema and version identify the set of positions that the following bulk updates
				// touch. If no row is found, both stay 0.
				Recordset rstCalculationPosition = DataMethods.grsGetDBRecordset(oClientInfo, "SchemaID,VersionID", "tdCalculationDefinition", "PosID=" + lPosID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				int SchemaID = 0;
				int VersionID = 0;

				if (!rstCalculationPosition.EOF)
				{
					SchemaID = rstCalculationPosition["SchemaID"].lValue;
					VersionID = rstCalculationPosition["VersionID"].lValue;
				}

				// Clears the marker columns on every position of the schema version, so positions
				// that were marked by an earlier save lose their marks before the new ones are
				// set. UseSalesUnitAndPriceUnit is reset here and set again at the end.
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "PriceListPrice=null,CalcEK1=null,CalcEK2=null,PriceListPriceNet=null,PPSStockIn=null,UseSalesUnitAndPriceUnit=0", "SchemaID=" + SchemaID.ToString() + " AND VersionID=" + VersionID.ToString());

				// Each of these fields holds the PosID of the position that should carry that
				// marker, not a price value. sCostType is reused as a scratch variable.
				sCostType = xmlPosInfo.selectSingleNode("//*/txtPriceListNet").text;
				int PriceListNet = DataTypeFunctions.glCInt(sCostType);

				sCostType = xmlPosInfo.selectSingleNode("//*/txtPriceList").text;
				int PriceList = DataTypeFunctions.glCInt(sCostType);

				sCostType = xmlPosInfo.selectSingleNode("//*/txtCalcEK1").text;
				int CalcEK1 = DataTypeFunctions.glCInt(sCostType);

				sCostType = xmlPosInfo.selectSingleNode("//*/txtCalcEK2").text;
				int CalcEK2 = DataTypeFunctions.glCInt(sCostType);

				sCostType = xmlPosInfo.selectSingleNode("//*/txtPPSStockIn").text;
				int PPSStockIn = DataTypeFunctions.glCInt(sCostType);

				bool UseSalesUnitAndPriceUnit = DataTypeFunctions.gbCBool(xmlPosInfo.selectSingleNode("//*/chkUseSalesUnitAndPriceUnit").text);

				// Marks the chosen position with -1. For example, txtCalcEK1 = "57" runs
				// CalcEK1=-1 where PosID=57. A field that converts to 0 targets PosID=0.
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "PriceListPriceNet=-1 ", "PosID=" + PriceListNet.ToString());
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "PriceListPrice=-1 ", "PosID=" + PriceList.ToString());
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "CalcEK1=-1 ", "PosID=" + CalcEK1.ToString());
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "CalcEK2=-1 ", "PosID=" + CalcEK2.ToString());
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "PPSStockIn=-1 ", "PosID=" + PPSStockIn.ToString());


				// The checkbox value is turned into an integer and applied to every position of
				// the schema version, not only to lPosID.
				DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinition", "UseSalesUnitAndPriceUnit=" + DataTypeFunctions.glCInt(UseSalesUnitAndPriceUnit).ToString(), "SchemaID=" + SchemaID.ToString() + " AND VersionID=" + VersionID.ToString());
			}
			catch (Exception)
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Returns the position's detail as an XML string. It returns "" on an exception, on an
		/// event veto, or when a handler leaves PosDetailInfo unset.
		/// </summary>
		public static string gsPosDetailInfo(ClientInfo oClientInfo, int lPosID)
		{
			string sPosType = DataMethods.gsGetDBValue(oClientInfo, "PosType", "tdCalculationDefinition", "PosID=" + lPosID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			Recordset rstResult;
			string sError = "";
			DynamicObject oDynObject = new DynamicObject();

			try
			{
				switch (sPosType)
				{
					case "DirectCost":
						// The right join keeps the tdCalculationDefinition row even when no detail
						// row exists, and the detail columns are then empty. Only the IndirectCost
						// query also returns VersionID.
						rstResult = DataMethods.grsGetDBRecordset(oClientInfo, "tdCalculationDefinitionDetailDirectCost.*,TargetCostType,PriceListPrice,SchemaID,ShowSinglePrice", "tdCalculationDefinitionDetailDirectCost right join tdCalculationDefinition on tdCalculationDefinitionDetailDirectCost.PosID = tdCalculationDefinition.PosID", "tdCalculationDefinition.PosID=" + lPosID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						return DataTools.gsRecord2Xml(rstResult);
					case "IndirectCost":
						rstResult = DataMethods.grsGetDBRecordset(oClientInfo, "tdCalculationDefinitionDetailIndirectCost.*,TargetCostType,PriceListPrice,SchemaID,VersionID,ShowSinglePrice", "tdCalculationDefinitionDetailIndirectCost  right join tdCalculationDefinition on tdCalculationDefinitionDetailIndirectCost.PosID = tdCalculationDefinition.PosID", "tdCalculationDefinition.PosID=" + lPosID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						return DataTools.gsRecord2Xml(rstResult);
					case "Sum":
						rstResult = DataMethods.grsGetDBRecordset(oClientInfo, "tdCalculationDefinitionDetailSum.*,TargetCostType,PriceListPrice,SchemaID,ShowSinglePrice", "tdCalculationDefinitionDetailSum  right join tdCalculationDefinition on tdCalculationDefinitionDetailSum.PosID = tdCalculationDefinition.PosID", "tdCalculationDefinition.PosID=" + lPosID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						return DataTools.gsRecord2Xml(rstResult);
					case "Group":
						// Group reads only the shared settings from the base table.
						rstResult = DataMethods.grsGetDBRecordset(oClientInfo, "TargetCostType,PriceListPrice,ShowSinglePrice", "tdCalculationDefinition", "tdCalculationDefinition.PosID=" + lPosID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						return DataTools.gsRecord2Xml(rstResult);
					default:
						oDynObject.set_Prop("PosID", lPosID);
						oDynObject.set_Prop("PosType", sPosType);
						// A handler is expected to put its result into the "PosDetailInfo"
						// property of oDynObject, which is read after the switch.
						if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Calculation", "LoadPosDetail", sPosType, oDynObject, ref sError))
						{
							oClientInfo.oErrors.bAdd(0, sError, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
							return "";
						}
						break;
				}

				// This is reached only from the default branch, because every known type returns
				// inside the switch.
				return oDynObject.get_sProp("PosDetailInfo", "");
			}
			catch (Exception)
			{
				return "";
			}
		}

	}
}
