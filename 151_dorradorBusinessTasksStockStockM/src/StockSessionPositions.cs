/*
 * Holds the item positions of a stock booking session in a Collection, loads them page by page
 * from the application database, and saves, processes or removes them one by one, each in its own
 * transaction. bInit rebuilds the collection from a joined query filtered by session, division
 * permission, read-only state and an optional extra clause. bSetBatchProcess sets mbBatch and the
 * BatchProcess property on the positions held at that moment, so it reaches only positions already
 * loaded or added. mbBatch then decides whether bSave and bRemovePosition stop at the first
 * failing position or go on with the rest. The indexers, bAdd and bRemove work on the collection
 * directly.
 */
using System;
using System.Collections;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockMain;
namespace dorrador.BusinessTasks.Stock.StockMain
{

	/// <summary>
	/// Enthält alle Artikelpositionen einer Bestandsbuchungsposition
	/// (Parentelem: Bestandsbuchungs-Komponente)
	/// </summary>
	public class StockSessionPositions : IEnumerable
	{
		private Collection mcolPositions;
		/// <summary>
		/// When true, a position that fails in bSave processing or in bRemovePosition is rolled
		/// back and skipped instead of ending the loop; it is set only through bSetBatchProcess.
		/// </summary>
		private bool mbBatch;	//Über Imp vorhanden + Korrektur - immer Komplett(alle)

		/// <summary>
		/// Konstruktor
		/// </summary>
		public StockSessionPositions()
		{
			this.mcolPositions = new Collection();
		}

		#region Designer Eigenschaften
		/// <summary>Die zum Schlüssel gehörende Position</summary>
		[System.Runtime.CompilerServices.IndexerNameAttribute("oItem")]
		public StockSessionPos this[string sIndex]
		{
			get
			{
				try
				{
					// A missing key, or an item that is not a StockSessionPos, is caught and
					// yields null instead of an exception.
					return (StockSessionPos)this.mcolPositions[sIndex];
				}
				catch
				{
					return null;
				}
			}
		}

		/// <summary>Die zum Index gehörende Position</summary>
		[System.Runtime.CompilerServices.IndexerNameAttribute("oItem")]
		public StockSessionPos this[int lIndex]
		{
			get
			{
				try
				{
					// An index the collection rejects yields null instead of an exception.
					return (StockSessionPos)this.mcolPositions[lIndex];
				}
				catch
				{
					return null;
				}
			}
		}
		#endregion

		#region Öffentliche Funktionen
		/// <summary>
		/// Zurücksetzen der gesamten Collection
		/// </summary>
		/// <returns>True/False</returns>
		public bool bClear()
		{
			// Only the positions are dropped; mbBatch keeps its value.
			this.mcolPositions = new Collection();
			return true;
		}

		/// <summary>
		/// Anzahl der Positionen
		/// </summary>
		/// <returns>Anzahl der Positionen</returns>
		public int lCount()
		{
			return this.mcolPositions.Count();
		}

		/// <summary>
		/// Position hinzufügen
		/// </summary>
		/// <param name="oStockPos">Artikel-Position</param>
		/// <returns>True/False</returns>
		public bool bAdd(StockSessionPos oStockPos)
		{
			// A position of 0 is below 1, so this overload always appends at the end.
			return this.bAdd(oStockPos, 0);
		}
	
		/// <summary>
		/// übergebene Position hinzufügen an Position
		/// </summary>
		/// <param name="oStockPos">Artikel-Position</param>
		/// <param name="lPos">Position</param>
		/// <returns>True/False</returns>
		public bool bAdd(StockSessionPos oStockPos, Int32 lPos)
		{
			try
			{
				// With three items, lPos 0 or 4 appends, while lPos 2 is passed to Add with an
				// empty key.
				if (lPos <1 || lPos > this.mcolPositions.Count()) this.mcolPositions.Add(oStockPos); else this.mcolPositions.Add(oStockPos, "", lPos);
				return true;
			}
			catch (System.Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Position löschen
		/// </summary>
		/// <param name="lIndex">Position, die gelöscht werden soll</param>
		/// <returns>True/False</returns>
		public bool bRemove(Int32 lIndex)
		{
			// Only indexes above the count are rejected here; other values go straight to Remove,
			// outside any try.
			if(lIndex > this.mcolPositions.Count()) return false;
			this.mcolPositions.Remove(lIndex);
			return true;
		}

		#endregion

		#region IEnumerable-Implementierung
		/// <summary>
		/// Enumerator
		/// </summary>
		/// <returns></returns>
		public IEnumerator GetEnumerator()
		{
			return(this.mcolPositions.GetEnumerator());
		}
		#endregion

		#region Interne Funktionen
		internal bool bInit(ClientInfo oClientInfo, Int32 lSessionID, Int32 lPage, string sSort, bool bWithReadonly, string sAddClause)
		{
			StockSessionPos oStockSessionPos;
			Recordset rsData;
			string sClause = "";

			// The collection is replaced before the query, so a load that throws leaves only the
			// positions read before the error.
			this.mcolPositions = new Collection();

			try
			{
				sClause += " SessionID=" + lSessionID.ToString();
				sClause += " AND tdStockMovementTypes.MovementID=tdStockSessionPos.MovementType";
				// Without the Show_OtherDivision_StockSessionPos permission, only positions of the
				// caller's division are listed.
				if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "Show_OtherDivision_StockSessionPos", "")) sClause += " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();
				// Unless read-only rows are wanted, only rows with EnableChange=-1 are kept.
				if (!bWithReadonly) sClause += " AND EnableChange=-1";
				// The extra clause is appended verbatim, joined with AND.
				if (sAddClause.bIsNotNullOrEmpty()) sClause += " AND " + sAddClause;

				// Reads one page with the reporting page size, sorted by PosID unless a sort is
				// given; tdStockMovementTypes is joined through the MovementID condition in the
				// clause.
				rsData = DataMethods.grsGetDBRecordsetPage(oClientInfo,
					lPage, Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting),
					"tdStockSessionPos.*,p.Matchcode,p.ProductNumber,wt.WarehouseDesc as WarehouseDescTarget,ws.WarehouseDesc as WarehouseDescSource,tdStockMovementTypes.MovementName," +
					"op.ProductNumber as ProductNumberOrig, op.Matchcode as MatchcodeOrig, wd.WarehouseDesc AS WarehouseDescDevice, p.ManufacturerNumber, p.MatchcodeAdd",
					" tdStockSessionPos left outer join tdWarehouses As wt " +
					  "   on wt.WarehouseID=tdStockSessionPos.TargetWarehouseID " +
					  "   left outer join tdWarehouses As ws on ws.WarehouseID= tdStockSessionPos.SourceWarehouseID " +
					  "   left outer join tdWarehouses As wd on wd.WarehouseID= tdStockSessionPos.WarehouseDevice " +
					  "   left outer join tdProducts as op on op.ProductID= tdStockSessionPos.ProductIDOrig " + //outer join: wenn eine Ana-Aufgabe gewählt wurde, erhalten wir sonst keine Datensätze
					  "   left outer join tdProducts as p on p.ProductID= tdStockSessionPos.ProductID " +
						" ,tdStockMovementTypes",
					sClause,
					"",
					sSort.bIsNullOrEmpty() ? "PosID" : sSort,
					Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData //Immer aus der Anwendungsdatenbank!
					);

				while (!rsData.EOF)
				{
					oStockSessionPos = new StockSessionPos();
					// A position that fails to initialize aborts the whole load.
					if (!oStockSessionPos.bInitrs(oClientInfo, rsData))
					{
						throw new Sys.Tools.wfAppException("StockSessionPosistions - bInit: bInitrs = false"); 
          }
          this.mcolPositions.Add(oStockSessionPos);
					rsData.MoveNext();
				}
				return true;
			}
			catch (System.Exception oException)
			{
				// Every error, database errors included, surfaces as wfAppException, so bInit
				// never returns false.
				throw new Sys.Tools.wfAppException("StockSessionPosistions - bInit:" + oException.Message);
			}
		}

		internal bool bSave(ClientInfo oClientInfo, Int32 lSessionID, BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes nMode)
		{
			StockSessionPos oStockSessionPos = null;
			bool bError = false;

			try
			{
				foreach (StockSessionPos oItem in this.mcolPositions)
				{
					oStockSessionPos = oItem;

					// The session ID is stamped on every position, including those skipped below.
					oItem.oProperties.set_Prop("SessionID", lSessionID);
					// A stored position (PosID > 0) with PosState -1 has its state reread from
					// tdStockSessionPos; if no row is found, the default -1 comes back and the
					// property is left unchanged.
					if (oItem.oProperties.get_lProp("PosState", 0) == -1 && oItem.oProperties.get_lProp("PosID", 0) > 0)
					{
						Int32 lPosState = DataMethods.glGetDBValue(oClientInfo, "PosState", "tdStockSessionPos", "PosID=" + oItem.oProperties.get_lProp("PosID", 0).ToString(), -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);  //Immer in der Anwendungs-DB suchen
						if (lPosState != -1) oItem.oProperties.set_Prop("PosState", lPosState);
					}

					//Diese POS wurde schon bearbeitet (wurde probegelauft) -> überspringen!
					if (oItem.oProperties.get_lProp("PosState", 0) == (Int32)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateProcessed)
					{
						// Positions already in the processed state are neither saved nor processed
						// again.
						continue;
					}

					// The save runs before this position's transaction is begun; a failed save
					// rolls back and ends bSave even in batch mode.
					if (!oItem.bSave(oClientInfo))
					{
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						return false;
					}
					else { oItem.oProperties.set_Prop("PosState", (Int32)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved); }

					// This transaction covers processing and setting the process flag for the
					// current position, and is committed per position.
					oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
					//Prüfung für Imp und Komplett
					if (nMode == StockMovement.PublicEnums.wfEnumStockProcessModes.mode_IMPORT || nMode == BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.mode_COMPLETE)
					{
						// On failure the work is rolled back and the process flag is reset unless
						// the position already reached the processed state; in batch mode the loop
						// moves on without a commit.
						if (!oItem.bProcess(oClientInfo, nMode))
						{
							oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
							if (oItem.oProperties.get_lProp("PosState", 0) != (Int32)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateProcessed)
							{
								oItem.SetProcessFlag(oClientInfo, false);
							}
							bError = true;
							if (this.mbBatch) continue; else return false;
						}
						else bError = false;
					}

					if (nMode == StockMovement.PublicEnums.wfEnumStockProcessModes.mode_IMPORT || nMode == BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.mode_COMPLETE)
					{
						// bError is always false at this point, because every failure path above
						// leaves the iteration.
						if (!bError) oItem.SetProcessFlag(oClientInfo, true);
					}

					bError = false;
					oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
					// Errors are cleared after each committed position, so only errors of a
					// failing position remain afterwards.
					oClientInfo.oErrors.bClear();
				}
				return true;
			}
			catch(System.Exception e)
			{
				// Any exception rolls back and resets the process flag of the position being
				// handled at that moment.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				if (oStockSessionPos != null) oStockSessionPos.SetProcessFlag(oClientInfo, false);
				return false;
			}
		}

		//Eigener Prozess
		internal bool bSetNegative(bool bValue)
		{
			try
			{
				foreach (StockSessionPos oItem in this.mcolPositions)
				{
					// Every held position gets the same SetNegative value.
					oItem.oProperties.set_Prop("SetNegative", bValue);
				}
				return true;
			}
			catch
			{
				return false;
			}
		}


		//Bulkbuchung komplett (Rollback für alle möglich
		internal bool bSetBatchProcess(bool bValue)
		{
			try
			{
				// Positions added after this call do not receive the BatchProcess property.
				this.mbBatch = bValue;
				foreach (StockSessionPos oItem in this.mcolPositions)
				{
					oItem.oProperties.set_Prop("BatchProcess", bValue);
				}
				return true;
			}
			catch
			{
				return false;
			}
		}
		#endregion

		/// <summary>
		/// Positionen entfernen
		/// </summary>
		/// <returns></returns>
		internal bool bRemovePosition(ClientInfo oClientInfo)
		{

			try
			{
				foreach (StockSessionPos oItem in this.mcolPositions)
				{
					// Each removal runs in its own transaction; in batch mode a failed one is
					// rolled back and the rest are still tried.
					oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
					if (!oItem.bRemovePosition(oClientInfo))
					{
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						if (!this.mbBatch)
						{
							return false;
						}
					}
					else oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
				}
				return true;
			}
			catch
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				return false;
			}
		}
	}
}
