using System;
using System.Collections.Generic;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;

using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Tools.DataTypeFunctions;


namespace dorrador.BusinessTasks
{
	namespace Stock.StockLock
	{
		public class StockLock
		{
			// Lock on a warehouse for all products (called by the warehouse structure screen, 074).
			public static int glSetLock(ClientInfo oClientInfo, int lLockReference, string sLockType, string sMovementExclusion, int lWarehouseID)
			{
				return glSetLock(oClientInfo, lLockReference, sLockType, sMovementExclusion, lWarehouseID, "", "", "");
			}

			/*<Method Name="glSetLock">
    <Description>Lagersperre setzen</Description>
    <ReturnValue>Neue Sperre</ReturnValue>
    <ReturnValueType></ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lLockReference</Name>
            <Type></Type>
            <Description>Bezug (Auftragsnummer usw.)</Description>
        </Parameter>
        <Parameter>
            <Name>sLockType</Name>
            <Type></Type>
            <Description>Sperrgrund</Description>
        </Parameter>
        <Parameter>
            <Name>sMovementExclusion</Name>
            <Type></Type>
            <Description>Ausschlusskriterien für Bewegungen (Lagerübertragungen)</Description>
        </Parameter>
        <Parameter>
            <Name>lWarehouseID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductNumberFrom</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductNumberTo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductGroup</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>*/
			public static int glSetLock(ClientInfo oClientInfo, int lLockReference, string sLockType, string sMovementExclusion, int lWarehouseID, string sProductNumberFrom, string sProductNumberTo, string sProductGroup)
			{
				// Defaults: product subgroups are included, and no warehouse group or subgroup
				// expansion is used.
				return glSetLock(oClientInfo, lLockReference, sLockType, sMovementExclusion, lWarehouseID, sProductNumberFrom, sProductNumberTo, sProductGroup, true, "", false);
			}

			/*<Method Name="glSetLock">
    <Description>Lagersperre setzen</Description>
    <ReturnValue>Neue Sperre</ReturnValue>
    <ReturnValueType></ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lLockReference</Name>
            <Type></Type>
            <Description>Bezug (Auftragsnummer usw.)</Description>
        </Parameter>
        <Parameter>
            <Name>sLockType</Name>
            <Type></Type>
            <Description>Sperrgrund</Description>
        </Parameter>
        <Parameter>
            <Name>sMovementExclusion</Name>
            <Type></Type>
            <Description>Ausschlusskriterien für Bewegungen (Lagerübertragungen)</Description>
        </Parameter>
        <Parameter>
            <Name>lWarehouseID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductNumberFrom</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductNumberTo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductGroup</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>bProductSubGroups</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sWarehouseGroup</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>bWarehouseSubGroups</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>*/
			public static int glSetLock(ClientInfo oClientInfo, int lLockReference, string sLockType, string sMovementExclusion, int lWarehouseID, string sProductNumberFrom, string sProductNumberTo, string sProductGroup, bool bProductSubGroups, string sWarehouseGroup, bool bWarehouseSubGroups)
			{
				return glSetLock(oClientInfo, lLockReference, sLockType, sMovementExclusion, lWarehouseID, sProductNumberFrom, sProductNumberTo, sProductGroup, bProductSubGroups, sWarehouseGroup, bWarehouseSubGroups, "", "");
			}

			/*<Method Name="glSetLock">
    <Description>Lagersperre setzen</Description>
    <ReturnValue>Neue Sperre</ReturnValue>
    <ReturnValueType></ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lLockReference</Name>
            <Type></Type>
            <Description>Bezug (Auftragsnummer usw.)</Description>
        </Parameter>
        <Parameter>
            <Name>sLockType</Name>
            <Type></Type>
            <Description>Sperrgrund</Description>
        </Parameter>
        <Parameter>
            <Name>sMovementExclusion</Name>
            <Type></Type>
            <Description>Ausschlusskriterien für Bewegungen (Lagerübertragungen)</Description>
        </Parameter>
        <Parameter>
            <Name>lWarehouseID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductNumberFrom</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductNumberTo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductGroup</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>bProductSubGroups</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sWarehouseGroup</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>bWarehouseSubGroups</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>*/
			public static int glSetLock(ClientInfo oClientInfo, int lLockReference, string sLockType, string sMovementExclusion, int lWarehouseID, string sProductNumberFrom, string sProductNumberTo, string sProductGroup, bool bProductSubGroups, string sWarehouseGroup, bool bWarehouseSubGroups, string sWarehouseDescFrom, string sWarehouseDescTo)
			{
				// A main supplier or manufacturer of 0 means no filter on that field.
				return glSetLock(oClientInfo, lLockReference, sLockType, sMovementExclusion, lWarehouseID, sProductNumberFrom, sProductNumberTo, sProductGroup, bProductSubGroups, sWarehouseGroup, bWarehouseSubGroups, sWarehouseDescFrom, sWarehouseDescTo, 0, 0);
			}


			/// <summary>
			/// Creates the lock header and its warehouse, product and product-group detail rows.
			/// Returns the new lock ID, or 0 on failure.
			/// </summary>
			public static int glSetLock(ClientInfo oClientInfo, int lLockReference, string sLockType, string sMovementExclusion, int lWarehouseID, string sProductNumberFrom, string sProductNumberTo, string sProductGroup, bool bProductSubGroups, string sWarehouseGroup, bool bWarehouseSubGroups, string sWarehouseDescFrom, string sWarehouseDescTo, int lMainSupplier, int lManufacturer) 
			{
				string sSql = "";
				string sClause;
				string sTable;
				string sProductGroupTree = "";
				int lLockID;
				Recordset rs;
			    try
			    {
			        // A "0" product number is treated as no bound. This lets callers pass 0 for an
			        // open end of the range.
			        if (sProductNumberTo == "0") sProductNumberTo = "";
			        if (sProductNumberFrom == "0") sProductNumberFrom = "";

			        // The ID is reserved before any insert, so every detail row can refer to it.
			        lLockID = RecordID.glGetNextRecordID(oClientInfo, "tdStockLockInfo");

			        // An empty product group becomes "*", which gbLocked treats as matching every
			        // product group.
			        if (Extensions.bIsNullOrEmpty(sProductGroup)) sProductGroup = "*";

			        if (sProductGroup != "*") sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
			            "ProductGroupName=" + DataTools.gsStr2Sql(sProductGroup));

			        sSql = "Insert tdStockLockInfo(StockLockID,LockReference,LockType,MovementExclusion) VALUES($1$,$2$,$3$,$4$)";

			        sSql = Replace(sSql, "$1$", lLockID);
			        sSql = Replace(sSql, "$2$", lLockReference);
			        sSql = Replace(sSql, "$3$", DataTools.gsStr2Sql(sLockType));
			        sSql = Replace(sSql, "$4$", DataTools.gsStr2Sql(sMovementExclusion));


			        DataMethods2.glDBExecute(oClientInfo, sSql);

			        //Falls nur ein Lager eingegeben ist (von=bis) wird die Sperre für dieses Lager in tdStockLockWarehouse eingetragen
			        //Falls ein Lagerbereich eingegeben ist, so wird auf diesen geprüft.
			        //Falls eine Lagergruppe eingegeben ist, so wird auf diese, mit oder ohne Untergruppe geprüft.

				    Recordset rs1;
			        List<Int32> Warelist = new List<Int32>();
					sSql = "Insert tdStockLockWarehouse(StockLockID,WarehouseID) Values($1$,$2$)";

					// A single warehouse is used directly only when no description range is given.
					// Otherwise the warehouse ID narrows the query to warehouses sharing its main
					// parent.
					if (lWarehouseID != 0 && Extensions.bIsNullOrEmpty(sWarehouseDescFrom) && Extensions.bIsNullOrEmpty(sWarehouseDescTo))
					{
						// Warelist prevents duplicate warehouse rows for the same lock.
						if (! Warelist.Contains(lWarehouseID)) Warelist.Add(lWarehouseID);
					}
					else
					{
					    string sWhere = "";
					    string sWarehouseGroupTree = "";
					    if (Extensions.bIsNotNullOrEmpty(sWarehouseGroup))
					    {
					        if (bWarehouseSubGroups)
					        {
					            sWarehouseGroupTree = DataMethods.gsGetDBValue(oClientInfo, "WarehouseGroupTree", "tdWarehouseGroups",
					                "WarehouseGroupName=" + Extensions.gs2Sql(sWarehouseGroup));
					            if (Extensions.bIsNotNullOrEmpty(sWarehouseGroupTree))
					                sWhere = "tdWarehouses.WarehouseGroup IN (Select WarehouseGroupName from tdWarehouseGroups WHERE WarehouseGroupTree like " +
					                         Extensions.gs2Sql(sWarehouseGroupTree + "%") + ")";
					            else sWhere = "tdWarehouses.WarehouseGroup = " + Extensions.gs2Sql(sWarehouseGroup);
					        }
					        else sWhere = "tdWarehouses.WarehouseGroup = " + Extensions.gs2Sql(sWarehouseGroup);
					    }
					    if (lWarehouseID != 0)
					    {
					        // A MainParentID of 0 means the warehouse is its own top level. The
					        // query below then compares ISNULL(MainParentID, WarehouseID) so that
					        // the top warehouse and all of its children match.
					        Int32 WH = DataMethods.glGetDBValue(oClientInfo, "MainParentID","tdWarehouses", "WarehouseID=" + lWarehouseID.ToString(), 0);
					        if (WH == 0) WH = lWarehouseID;
					        sWhere = Extensions.gsClauseAnd(sWhere, "ISNULL(tdWarehouses.MainParentID,tdWarehouses.WarehouseID) = " + WH.ToString());
					    }
					    if (Extensions.bIsNotNullOrEmpty(sWarehouseDescFrom))
					    {
					        // A From value containing "*" and no To value is treated as a wildcard
					        // pattern, with "*" turned into "%" for LIKE. Otherwise From is used
					        // as an inclusive lower bound.
					        if (Extensions.bIsNullOrEmpty(sWarehouseDescTo) && StringFunctions.InStr(-1, sWarehouseDescFrom, "*", true) != 0)
					        {
					            sWarehouseDescFrom = Replace(sWarehouseDescFrom, "*", "%", true);
					            sWhere = Extensions.gsClauseAnd(sWhere, "tdWarehouses.WarehouseDesc like " + DataTools.gsStr2Sql(sWarehouseDescFrom));
					        }
					        else sWhere = Extensions.gsClauseAnd(sWhere, "tdWarehouses.WarehouseDesc >= " + DataTools.gsStr2Sql(sWarehouseDescFrom));
					    }
					    if (Extensions.bIsNotNullOrEmpty(sWarehouseDescTo))
					    {
					        sWhere = Extensions.gsClauseAnd(sWhere, "tdWarehouses.WarehouseDesc <= " + DataTools.gsStr2Sql(sWarehouseDescTo));
					    }

					    // With a description range, division membership is checked on the main
					    // parent warehouse. Without a range, it is checked on the warehouse
					    // itself.
					    if ((Extensions.bIsNotNullOrEmpty(sWarehouseDescFrom)) || (Extensions.bIsNotNullOrEmpty(sWarehouseDescTo)))
					        sWhere = Extensions.gsClauseAnd(sWhere, " EXISTS(SELECT WarehouseID FROM tdWarehouseDivisions " +
					                                                " WHERE tdWarehouseDivisions.DivisionID=" +
					                                                oClientInfo.oClientProperties.lDivisionNr.ToString() +
					                                                "   AND tdWarehouseDivisions.WarehouseID=ISNULL(tdWarehouses.MainParentID,tdWarehouses.WarehouseID))");
					    else sWhere = Extensions.gsClauseAnd(sWhere, " EXISTS(SELECT WarehouseID FROM tdWarehouseDivisions " +
					                                                 " WHERE tdWarehouseDivisions.DivisionID=" +
					                                                 oClientInfo.oClientProperties.lDivisionNr.ToString() +
					                                                 "   AND tdWarehouseDivisions.WarehouseID=tdWarehouses.WarehouseID)");
					    // If no warehouse matches, the lock gets no tdStockLockWarehouse rows.
					    // gbLocked then sees null WarehouseID values from its left join.
					    rs1 = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", sWhere);
					    while (!(rs1.EOF))
					    {
					        if (!Warelist.Contains(rs1["WarehouseID"].lValue))
					            Warelist.Add(rs1["WarehouseID"].lValue);
					        rs1.MoveNext();
					    }
					}
			        foreach (Int32 ware in Warelist)
			        {
					    sSql = "Insert tdStockLockWarehouse(StockLockID,WarehouseID) Values($1$,$2$)";
					    sSql = Replace(sSql, "$1$", lLockID);
					    sSql = Replace(sSql, "$2$", ware);
				        DataMethods2.glDBExecute(oClientInfo, sSql);
			        }

				    //Produktart

			        //Ist in sProductNumberFrom und sProducttNumberTo die ProductID oder die ProductNumber des Artikels gemeint.
			        //Wenn die Feldinhalte numerisch sind, sollte man nur von einer ProductID ausgehen.
			        //Ob Artikelnummern numerisch sind oder nicht, entzieht sich unserer Kenntnis, deshalb ist der Ablauf so konzipiert, um beide Parameterinhalte abzudecken.
			        //Folglich sind in der Tabelle tdstockLockProduct ausschließlich die ProductIDs enthalten.
			        //Wenn ProductNumberFrom und ProductNumberTo leer sind kommt die Sperre für alle Artikel.

				    sSql = "Insert tdStockLockProduct(StockLockID,ProductID) Values($1$,$2$)";
			        sSql = Replace(sSql, "$1$", lLockID);

				    // A product list is built when any product bound, main supplier or
				    // manufacturer is given. Otherwise a single ProductID 0 row marks the lock as
				    // covering all products.
				    if (Extensions.bIsNotNullOrEmpty(sProductNumberTo) || Extensions.bIsNotNullOrEmpty(sProductNumberFrom) || lMainSupplier != 0 || lManufacturer != 0)
				    {
				        sClause = "";
				        sTable = "tdProducts as p";

				        // An empty bound adds no condition, so that end of the range stays open.
				        if (Extensions.bIsNotNullOrEmpty(sProductNumberTo))
				            sClause = DataTools.gsClauseAnd(sClause,
				                " p.ProductNumber <= " + DataTools.gsStr2Sql(sProductNumberTo));
				        if (Extensions.bIsNotNullOrEmpty(sProductNumberFrom))
				            sClause = DataTools.gsClauseAnd(sClause,
				                " p.ProductNumber >= " + DataTools.gsStr2Sql(sProductNumberFrom));
				        // The group filter is applied only when the group name resolved to a tree.
				        // An unknown group adds no product restriction here.
				        if (Extensions.bIsNotNullOrEmpty(sProductGroupTree))
				        {
				            sTable = sTable + " inner join tdProductGroups as pg on p.ProductGroup = pg.ProductGroupName";
				            sClause =
				                DataTools.gsClauseAnd(sClause, "ProductGroupTree like " +
				                                               Extensions.gs2Sql(sProductGroupTree + "%") + " ");
				        }

				        if (lMainSupplier != 0) sClause = Extensions.gsClauseAnd(sClause, "p.MainSupplier=" + lMainSupplier.ToString());
				        if (lManufacturer != 0) sClause = Extensions.gsClauseAnd(sClause, "p.ManufacturerID=" + lManufacturer.ToString());

				        // Only ProductIDs are stored, whatever form the input numbers had. A range
				        // that matches no products leaves the lock with no product rows.
				        rs = DataMethods.grsGetDBRecordset(oClientInfo, "p.ProductID", sTable, sClause);

				        while (!(rs.EOF))
				        {
				            DataMethods2.glDBExecute(oClientInfo,
				                Replace(sSql, "$2$", rs.get_Fields("ProductID").lValue));
				            rs.MoveNext();
				        }
				    }
				    else
				    {
				        //Wenn ProductNumberFrom und ProductNumberTo leer sind kommt die Sperre für alle Artikel.
				        DataMethods2.glDBExecute(oClientInfo, Replace(sSql, "$2$", 0));
				    }


				    //Artikelgruppe

				    //Ist ProductGroup = '*' so kommt die Sperre für alle Artikel.
				    //Falls als Artikelgruppe ein Wert eingegeben wurde, so sind dann ggf. auch die Artikelgruppen-Untergruppen betroffen.

				    //sProductGroup ist laut evtl. Vorgabe 1:1 in tdProductGroup der Wert enthalten.
				    //Falls Sub-Artikelgruppen vorhanden sind, so werden diese direkt mit der Sperre angelegt.

				    if (Extensions.bIsNotNullOrEmpty(sProductGroupTree) & bProductSubGroups)
				    {
				        rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductGroupName", "tdProductGroups",
				            "ProductGroupTree like " + Extensions.gs2Sql(sProductGroupTree + "%") + " "
				        );
				        while (!(rs.EOF))
				        {
				            sSql = "Insert tdStockLockProductGroup(StockLockID,ProductGroup) Values($1$,$2$)";
				            sSql = Replace(sSql, "$1$", lLockID);
				            sSql = Replace(sSql, "$2$",
				                DataTools.gsStr2Sql(rs.get_Fields("ProductGroupName").sValue));

				            DataMethods2.glDBExecute(oClientInfo, sSql);
				            rs.MoveNext();
				        }
				    }
				    else
				    {
				        // Without expansion, the given group name, or "*" for all groups, is
				        // stored as a single row.
				        sSql = "Insert tdStockLockProductGroup(StockLockID,ProductGroup) Values($1$,$2$)";
				        sSql = Replace(sSql, "$1$", lLockID);

				        DataMethods2.glDBExecute(oClientInfo,
				            Replace(sSql, "$2$", DataTools.gsStr2Sql(sProductGroup)));
				    }

				    return lLockID;
			    }
			    catch (Exception oException)
			    {
			        oClientInfo.LogSysEvent("Fehler beim setzen der Lagersperre:" + oException.Message);
			        return 0;
			    }
				
			}

			/*<Method Name="gbAddLock">
    <Description>Setzt eine weitere Artikelnummer auf eine bestehende Lagersperre</Description>
    <ReturnValue>Erfolgreich?</ReturnValue>
    <ReturnValueType>Boolean</ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lStockLockID</Name>
            <Type></Type>
            <Description>bestehende Lagersperre</Description>
        </Parameter>
        <Parameter>
            <Name>lLockReference</Name>
            <Type></Type>
            <Description>Bezug (Auftragsnummer usw.)</Description>
        </Parameter>
        <Parameter>
            <Name>sLockType</Name>
            <Type></Type>
            <Description>Sperrgrund</Description>
        </Parameter>
        <Parameter>
            <Name>sMovementExclusion</Name>
            <Type></Type>
            <Description>Ausschlusskriterien für Bewegungen (Lagerübertragungen)</Description>
        </Parameter>
        <Parameter>
            <Name>lWarehouseID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductIDFrom</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductIDTo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sProductGroup</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>
*/
			public static Boolean gbAddLock(ClientInfo oClientInfo, int lStockLockID, int lLockReference, string sLockType, string sMovementExclusion, int lWarehouseID, string sProductIDFrom, string sProductIDTo, string sProductGroup)
			{
			    // Adds products to an existing lock, ranging over ProductNumber despite the
			    // parameter names.
			    try
			    {
			        string sSql;

			        sSql = "Insert tdStockLockProduct(StockLockID,ProductID) Values($1$,$2$)";

			        sSql = Replace(sSql, "$1$", lStockLockID);

			        if (Extensions.bIsNotNullOrEmpty(sProductIDTo) || Extensions.bIsNotNullOrEmpty(sProductIDFrom))
			        {
			            var sClause = "";
			            var sTable = "tdProducts as p";

			            if (Extensions.bIsNotNullOrEmpty(sProductIDTo))
			                sClause = DataTools.gsClauseAnd(sClause,
			                    " p.ProductNumber <= " + DataTools.gsStr2Sql(sProductIDTo));
			            if (Extensions.bIsNotNullOrEmpty(sProductIDFrom))
			                sClause = DataTools.gsClauseAnd(sClause,
			                    " p.ProductNumber >= " + DataTools.gsStr2Sql(sProductIDFrom));

			            var rs = DataMethods.grsGetDBRecordset(oClientInfo, "p.ProductID", sTable, sClause);

			            while (!(rs.EOF))
			            {
			                // A failed insert for one product is ignored and the loop continues.
			                // The method still returns true in that case.
			                try
			                {
			                    DataMethods2.glDBExecute(oClientInfo,
			                        Replace(sSql, "$2$", rs.get_Fields("ProductID").lValue));
			                }
			                catch (Exception)
			                {
			                }

			                rs.MoveNext();
			            }
			        }
			        else
			        {
			            //Wenn ProductNumberFrom und ProductNumberTo leer sind kommt die Sperre für alle Artikel.
			            try
			            {
			                DataMethods2.glDBExecute(oClientInfo, Replace(sSql, "$2$", 0));
			            }
			            catch (Exception)
			            {
			            }
			        }

			        return true;
			    }
			    catch (Exception)
			    {
			        return false;
			    }
			}

			/*<Method Name="glGetLockID">
    <Description></Description>
    <ReturnValue>gesuchte LockID</ReturnValue>
    <ReturnValueType></ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lLockReference</Name>
            <Type></Type>
            <Description>LockReference aus der tdStockLockInfo</Description>
        </Parameter>
        <Parameter>
            <Name>sLockType</Name>
            <Type></Type>
            <Description>sLockType aus der tdStockLockInfo</Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>
*/
			public static int glGetLockID(ClientInfo oClientInfo, int lLockReference, string sLockType)
			{
				// Returns 0 if no lock exists for this reference and type. If several exist, the
				// one returned depends on glGetDBValue.
				return DataMethods.glGetDBValue(oClientInfo, "StockLockID", "tdStockLockInfo", "LockReference=" + lLockReference.ToString() + " AND LockType = " + DataTools.gsStr2Sql(sLockType) );
			}

			/*<Method Name="gbResetLock">
    <Description></Description>
    <ReturnValue></ReturnValue>
    <ReturnValueType>Boolean</ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lLockReference</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sLockType</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>*/
			public static bool gbResetLock(ClientInfo oClientInfo, int lLockReference, string sLockType)
			{
				int lLockID = -1;
				// The loop repeats until no lock with this reference and type remains, so
				// duplicate locks are all removed.
				while (lLockID != 0)
				{
					lLockID = glGetLockID(oClientInfo, lLockReference, sLockType);
					if (lLockID != 0)
					{
						// Detail rows are deleted before the header row they refer to.
						DataMethods2.glDBDelete(oClientInfo, "tdStockLockProductGroup", "StockLockID=" + lLockID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdStockLockProduct", "StockLockID=" + lLockID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdStockLockWarehouse", "StockLockID=" + lLockID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdStockLockInfo", "StockLockID=" + lLockID.ToString());
					}
				}

				return true;
			}

			/*<Method Name="gbLocked">
    <Description></Description>
    <ReturnValue>El resultado</ReturnValue>
    <ReturnValueType></ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sLockExclusion</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lWarehouseID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lProductID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>
*/
			public static bool gbLocked(ClientInfo oClientInfo, string sLockExclusion, int lWarehouseID, int lProductID)
			{
				Int32 lStockLockID = 0;
				// The lock ID found is discarded by this overload.
				return gbLocked(oClientInfo, sLockExclusion, lWarehouseID, lProductID, ref lStockLockID);
			}

			/*<Method Name="gbLocked">
    <Description></Description>
    <ReturnValue>El resultado</ReturnValue>
    <ReturnValueType>Boolean</ReturnValueType>
    <Parameters>
        <Parameter>
            <Name>oClientInfo</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>sLockExclusion</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lWarehouseID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lProductID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
        <Parameter>
            <Name>lStockLockID</Name>
            <Type></Type>
            <Description></Description>
        </Parameter>
    </Parameters>
    <ExceptionsDescription></ExceptionsDescription>
    <HelpInfos></HelpInfos>
    <Examples></Examples>
</Method>*/
			public static bool gbLocked(ClientInfo oClientInfo, string sLockExclusion, int lWarehouseID, int lProductID, ref int lStockLockID)
			{
			    string sSql, sClause;
			    Recordset rs;
			    string[] psExclusion;
			    String sMovementExclusion;
			    string[] psMovementExclusion;
			    Int32 lParentWarehouseID, i, j;
			    Boolean bLocked;
			    Boolean bAllowed = false;

			    // Results are cached per session under the key "warehouse_product_exclusion", for
			    // example "12_4711_TRANSFER". A lock set or removed later in the same session is
			    // not seen for a key that is already cached.
			    if (oClientInfo.oSessionCache.gbExistsValue("Stock", "gbLocked",
			        lWarehouseID + "_" + lProductID + "_" + sLockExclusion))
			    {
			        lStockLockID = oClientInfo.oSessionCache.glGetValue("Stock", "gbLockedLockID",
			            lWarehouseID + "_" + lProductID + "_" + sLockExclusion, 0);
			        return DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.glGetValue("Stock", "gbLocked",
			            lWarehouseID + "_" + lProductID + "_" + sLockExclusion, 0));
			    }

			    // Both exclusion lists are ";"-separated token lists, and they are compared token
			    // by token with exact string equality.
			    psExclusion = StringFunctions.Split(sLockExclusion, ";");

			    sSql = "tdStockLockInfo as sli";
			    sSql = sSql + " left join tdStockLockWarehouse as slw on sli.StockLockID = slw.StockLockID";
			    sSql = sSql + " left join tdStockLockProduct as slp on sli.StockLockID = slp.StockLockID";
			    sSql = sSql + " left join tdStockLockProductGroup as slpg on sli.StockLockID = slpg.StockLockID";

			    // Each line of this filter accepts a specific match, the 0 or "*" wildcard, or
			    // null. Null appears because of the left joins when a lock has no rows in that
			    // detail table.
			    sClause = "(ProductGroup = '*' or ProductGroup is null or ProductGroup=(select ProductGroup from tdProducts where ProductID=$2$))";
			    sClause = sClause + " AND     (ProductID = 0 or ProductID=$2$ or ProductID is null)";
			    sClause = sClause + " AND     (WarehouseID = 0 or WarehouseID=$3$ or WarehouseID is null)";
			    // Locks whose MovementExclusion is null are never considered here.
			    sClause = sClause + " AND     (MovementExclusion is not null)";

			    sClause = Replace(sClause, "$2$", lProductID);
			    sClause = Replace(sClause, "$3$", lWarehouseID);

			    rs = DataMethods.grsGetDBRecordset(oClientInfo, "MovementExclusion,ProductID,WarehouseID,sli.StockLockID",
			        sSql, sClause);

			    while (!(rs.EOF))
			    {
			        // The SQL filter also lets through rows whose WarehouseID or ProductID is
			        // null, which come from a lock without warehouse or product rows. This check
			        // keeps a row only if it matches the warehouse or the product exactly, or
			        // carries the 0 "all" marker in either column.
			        if (rs["WarehouseID"].lValue == lWarehouseID || rs["WarehouseID"].lValue == 0 ||
			            rs["ProductID"].lValue == lProductID || rs["ProductID"].lValue == 0)
			        {
			            // With no exclusion tokens from the caller, nothing can exempt the
			            // movement, so the first matching lock decides the result.
			            if (Extensions.bIsNullOrEmpty(sLockExclusion))
			            {
			                lStockLockID = rs["StockLockID"].lValue;
			                oClientInfo.oSessionCache.gbSetValue("Stock", "gbLockedLockID",
			                    lWarehouseID + "_" + lProductID + "_" + sLockExclusion, lStockLockID);
			                oClientInfo.oSessionCache.gbSetValue("Stock", "gbLocked",
			                    lWarehouseID + "_" + lProductID + "_" + sLockExclusion, true);
			                return true;
			            }

			            sMovementExclusion = rs["MovementExclusion"].sValue;

			            psMovementExclusion = StringFunctions.Split(sMovementExclusion, ";");
			            Boolean blAllowed = false;
			            for (i = 0; i <= psMovementExclusion.Length - 1; i++)
			            {
			                for (j = 0; j <= psExclusion.Length - 1; j++)
			                {
			                    if (psMovementExclusion[i] == psExclusion[j])
			                        blAllowed = true;
			                }
			            }

			            // A lock blocks the movement unless at least one token of its
			            // MovementExclusion equals one of the caller's tokens. For example, a lock
			            // with "TRANSFER;RETURN" and a caller with "RETURN" is skipped, while a
			            // caller with "SALE" is blocked.
			            if (!blAllowed) bAllowed = true;

			            if (bAllowed)
			            {
			                lStockLockID = rs["StockLockID"].lValue;
			                oClientInfo.oSessionCache.gbSetValue("Stock", "gbLockedLockID",
			                    lWarehouseID + "_" + lProductID + "_" + sLockExclusion, lStockLockID);
			                oClientInfo.oSessionCache.gbSetValue("Stock", "gbLocked",
			                    lWarehouseID + "_" + lProductID + "_" + sLockExclusion, true);
			                return true;
			            }
			        }

			        rs.MoveNext();
			    }

			    // Parent lookups are cached separately, so walking the hierarchy repeatedly costs
			    // one database read per warehouse per session.
			    if (oClientInfo.oSessionCache.gbExistsValue("Stock", "WarehouseParent",
			        DataTypeFunctions.gsCStr(lWarehouseID)))
			        lParentWarehouseID = oClientInfo.oSessionCache.glGetValue("Stock", "WarehouseParent",
			            DataTypeFunctions.gsCStr(lWarehouseID), 0);
			    else
			    {
			        lParentWarehouseID = DataMethods.glGetDBValue(oClientInfo, "ParentID", "tdWarehouses",
			            "WarehouseID=" + lWarehouseID.ToString());
			        oClientInfo.oSessionCache.gbSetValue("Stock", "WarehouseParent",
			            DataTypeFunctions.gsCStr(lWarehouseID), lParentWarehouseID);
			    }

			    bLocked = false;
			    // If no direct lock matches, the parent warehouse is checked recursively, so a
			    // lock on any ancestor also blocks its child warehouses. The recursion ends at a
			    // warehouse whose ParentID is 0.
			    if (lParentWarehouseID != 0)
			        bLocked = gbLocked(oClientInfo, sLockExclusion, lParentWarehouseID, lProductID, ref lStockLockID);

			    // The result of the parent chain is cached under the child's key as well. On a
			    // miss, lStockLockID keeps whatever value the recursion left in it.
			    oClientInfo.oSessionCache.gbSetValue("Stock", "gbLockedLockID",
			        lWarehouseID + "_" + lProductID + "_" + sLockExclusion, lStockLockID);
			    oClientInfo.oSessionCache.gbSetValue("Stock", "gbLocked", lWarehouseID + "_" + lProductID + "_" + sLockExclusion,
			        bLocked);
			    return bLocked;
			}
		}
	}
}
