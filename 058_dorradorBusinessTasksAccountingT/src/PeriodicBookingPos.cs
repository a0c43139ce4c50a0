/*
 * Stores recurring-booking templates as a SessionPos subtype whose header, split and cost-account
 * rows live in the tdPeriodicBookingPos tables. bLoad fills oMember and the oSplits and oCostAccs
 * collections from those tables. bSave writes each row back by insert or update and then deletes
 * child rows that are no longer in the collections. Child rows point to their template through the
 * SessionPosID column, which holds the template's PosID. Static helpers delete a template together
 * with its children, or copy one under new IDs by way of bLoad and bSave.
 */
using System; //Int32, Decimal, String...
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools; //StringFunctions
using dorrador.BusinessTasks.Accounting.Main;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.Tools {

	/// <summary>
	/// Reuses the member and child collections of SessionPos but overrides load, save and the child
	/// deletes to use the template tables.
	/// </summary>
	public class PeriodicBookingPos : SessionPos {

		#region bInitBaseValues

		/// <summary>
		/// Sets defaults for a new template: the current division, user and period as the start,
		/// general-ledger accounts on both sides and no tax. PosID is left alone, so a later bSave
		/// assigns one.
		/// </summary>
		public Boolean bInitBaseValues(ClientInfo oClientInfo) {

			oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
			oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			oMember.set_Prop("StartPeriod", oClientInfo.oClientProperties.lCurrentPeriod);
			oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod));
			oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.acAccountTypeGL);
			oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.acAccountTypeGL);
			oMember.set_Prop("TaxType", wfEnumTaxTypes.opTaxTypeNone);
			oMember.set_Prop("TaxDirection", wfEnumTaxDirections.opTaxInput);

			return true;

		}
		#endregion

		public override Boolean bLoad(ClientInfo oClientInfo, Int32 lPosID, Boolean bWithSub) {

			//Init zurücksetzen
			bInit();

			//Kopfdaten laden
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPos", "PosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF) {
				//Fehler beim Lesen der Buchungsposition
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Buchungsposition"));
				return false;
			}
			// Every column of the header row is copied into oMember.
			DynamicObjectTools.gbInit(oMember, rs);

			//Subaufbauten laden
			if (bWithSub) {
				// Children are matched on SessionPosID, which in these tables holds the template's
				// PosID rather than a session position.
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosSplit", "SessionPosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
				while (!rs.EOF) {
					SessionPosSplit oSplit = new SessionPosSplit();
					DynamicObjectTools.gbInit(oSplit.oMember, rs);
					oSplits.bAdd(oSplit, -1);
					rs.MoveNext();
				}
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosCostAcc", "SessionPosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
				while (!rs.EOF) {
					SessionPosCostAcc oPosCost = new SessionPosCostAcc();
					DynamicObjectTools.gbInit(oPosCost.oMember, rs);
					oCostAccs.bAdd(oPosCost, -1);
					rs.MoveNext();
				}
			}

			return true;

		}

		public override Boolean bSave(ClientInfo oClientInfo, Boolean bFinal, Boolean bWithSub) {

			// PosID 0 marks a new template and draws a fresh ID. A nonzero ID that is not yet in
			// the table is also inserted, so a caller can preset the ID. bRecalc then runs before
			// any write, and if it fails nothing is stored.
			Int32 lPosID = oMember.get_lProp("PosID", 0);
			Boolean bNew;
			if (lPosID.Equals(0)) {
				lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdPeriodicBookingPos");
				oMember.set_Prop("PosID", lPosID);
				bNew = true;
			} else {
				bNew = !DataMethods.gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingPos", "PosID=" + lPosID.ToString(), wfEnumDataSources.wfDataSourceData);
			}

			//Werte berechnen
			if (!bRecalc(oClientInfo)) return false;

			String sFields;
			String sValues;
			Recordset rs;
			String sSql;
			sFields = "";
			sValues = "";
			if (bNew) {
				// The 1=2 criteria returns no rows, so the recordset is used only for the table's
				// column layout when building the insert.
				rs = DataMethods.grsGetDBRecordset(oClientInfo,"*", "tdPeriodicBookingPos", "1=2", "", "", wfEnumDataSources.wfDataSourceData);
				DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, rs, "", ref sFields, ref sValues);
				rs.Close();
				sSql = "INSERT INTO tdPeriodicBookingPos(" + sFields + ") VALUES(" + sValues + ")";
				DataMethods2.glDBExecute(oClientInfo, sSql);
			} else {
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPos", "PosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
				// PosID is passed as the key column. An empty result skips the UPDATE.
				DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, rs, "PosID", ref sValues);
				rs.Close();
				if (sValues.bIsNotNullOrEmpty()) DataMethods2.glDBUpdate(oClientInfo, "tdPeriodicBookingPos", sValues, "PosID=" + lPosID.ToString());
			}

			if (bWithSub) {
				// Collects the ID of every split saved in this call, so that rows missing from the
				// collection can be deleted afterwards.
				String sLastIDs = "";

				foreach (SessionPosSplit oSplit in oSplits) {
					// Links each split to this template, which matters when the template's PosID
					// was only just assigned.
					oSplit.oMember.set_Prop("SessionPosID", lPosID);
					if (oSplit.oMember.get_lProp("SplitPosID", 0).Equals(0)) {
						oSplit.oMember.set_Prop("SplitPosID", RecordID.glGetNextRecordID(oClientInfo, "tdPeriodicBookingPosSplit"));
						bNew = true;
					} else
						bNew = !DataMethods.gbDBExists(oClientInfo, "SplitPosID", "tdPeriodicBookingPosSplit", "SplitPosID=" + oSplit.oMember.get_lProp("SplitPosID", 0).ToString(), wfEnumDataSources.wfDataSourceData);
					sFields = "";
					sValues = "";
					if (bNew) {
						rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosSplit", "1=2", "", "", wfEnumDataSources.wfDataSourceData);
						DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oSplit.oMember, rs, "", ref sFields, ref sValues);
						rs.Close();
						sSql = "INSERT INTO tdPeriodicBookingPosSplit(" + sFields + ") VALUES(" + sValues + ")";
						DataMethods2.glDBExecute(oClientInfo, sSql);
					} else {
						rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosSplit", "SplitPosID=" + oSplit.oMember.get_lProp("SplitPosID", 0).ToString(), "", "", wfEnumDataSources.wfDataSourceData);
						DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oSplit.oMember, rs, "SplitPosID", ref sValues);
						rs.Close();
						if (sValues.bIsNotNullOrEmpty()) DataMethods2.glDBUpdate(oClientInfo, "tdPeriodicBookingPosSplit", sValues, "SplitPosID=" + oSplit.oMember.get_lProp("SplitPosID", 0).ToString());
					}
					if (sLastIDs.bIsNotNullOrEmpty()) sLastIDs += ",";
					sLastIDs += oSplit.oMember.get_lProp("SplitPosID", 0).ToString();
				}
				//Gelöschte entfernen
				String sCriteria;
				sCriteria = "SessionPosID=" + lPosID.ToString();
				// With splits 7 and 9 kept, rows of this template outside (7,9) are deleted. With
				// no splits left, the criteria has only SessionPosID, so all of the template's
				// splits go.
				if (sLastIDs.bIsNotNullOrEmpty()) sCriteria += " AND SplitPosID NOT IN(" + sLastIDs + ")";
				DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPosSplit", sCriteria);

				sLastIDs = "";
				// Cost rows follow the same insert, update and prune pattern, keyed by their own
				// PosID column.
				foreach (SessionPosCostAcc oPosCost in oCostAccs) {
					oPosCost.oMember.set_Prop("SessionPosID", lPosID);
					if (oPosCost.oMember.get_lProp("PosID", 0).Equals(0)) {
						oPosCost.oMember.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdPeriodicBookingPosCostAcc"));
						bNew = true;
					} else
						bNew = !DataMethods.gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingPosCostAcc", "PosID=" + oPosCost.oMember.get_lProp("PosID", 0).ToString(), wfEnumDataSources.wfDataSourceData);
					sFields = "";
					sValues = "";
					if (bNew) {
						rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosCostAcc", "1=2", "", "", wfEnumDataSources.wfDataSourceData);
						DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oPosCost.oMember, rs, "", ref sFields, ref sValues);
						rs.Close();
						sSql = "INSERT INTO tdPeriodicBookingPosCostAcc(" + sFields + ") VALUES(" + sValues + ")";
						DataMethods2.glDBExecute(oClientInfo, sSql);
					} else {
						rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosCostAcc", "PosID=" + oPosCost.oMember.get_lProp("PosID", 0).ToString(), "", "", wfEnumDataSources.wfDataSourceData);
						DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oPosCost.oMember, rs, "PosID", ref sValues);
						rs.Close();
						if (sValues.bIsNotNullOrEmpty()) DataMethods2.glDBUpdate(oClientInfo, "tdPeriodicBookingPosCostAcc", sValues, "PosID=" + oPosCost.oMember.get_lProp("PosID", 0).ToString());
					}
					if (sLastIDs.bIsNotNullOrEmpty()) sLastIDs += ",";
					sLastIDs += oPosCost.oMember.get_lProp("PosID", 0).ToString();
				}
				//Gelöschte entfernen
				sCriteria = "SessionPosID=" + lPosID.ToString();
				// Same pruning as for splits: an empty collection deletes every cost row of the
				// template.
				if (sLastIDs.bIsNotNullOrEmpty()) sCriteria += " AND PosID NOT IN(" + sLastIDs + ")";
				DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPosCostAcc", sCriteria);
			
			}

			return true;

		}

		/// <summary>
		/// Deletes one split row directly in the table, independent of the in-memory collection,
		/// and reports true in every case.
		/// </summary>
		public override Boolean bDeleteSplitPos(ClientInfo oClientInfo, Int32 lSplitPosID) {
			//Aus Datenbank löschen
			string sCriteria;
			sCriteria = "SplitPosID=" + lSplitPosID.ToString();
			DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPosSplit", sCriteria);
			return true;
		}

		public override Boolean bDeleteCostAccPos(ClientInfo oClientInfo, Int32 lCostPosID) {
			//Aus Datenbank löschen
			string sCriteria;
			sCriteria = "PosID=" + lCostPosID.ToString();
			DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPosCostAcc", sCriteria);
			return true;
		}

		/// <summary>
		/// Removes the child rows first, found through SessionPosID, and then the header row.
		/// </summary>
		public static Boolean bDeletePeriodicBookingPos(ClientInfo oClientInfo, Int32 lPosID) {
			//Aus Datenbank löschen
			string sCriteria;
			sCriteria = "SessionPosID=" + lPosID.ToString();
			DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPosSplit", sCriteria);
			DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPosCostAcc", sCriteria);
			sCriteria = "PosID=" + lPosID.ToString();
			DataMethods2.glDBDelete(oClientInfo, "tdPeriodicBookingPos", sCriteria);
			return true;
		}

		/// <summary>
		/// Returns the new template's PosID, or 0 with an error added when loading or saving fails.
		/// </summary>
		public static Int32 lCopyPeriodicBookingPos(ClientInfo oClientInfo, Int32 lPosID) {

			//Baseline laden
			PeriodicBookingPos oPosFrom = new PeriodicBookingPos();

			if (!oPosFrom.bLoad(oClientInfo, lPosID, true)) {
				//Fehler beim laden der Position
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der Position."));
				return 0;
			}

			//IDs auf 0 zurücksetzen damit neuer Eintrag angelegt wird.
			oPosFrom.oMember.set_Prop("PosID", 0);
			// Zeroing every ID makes bSave draw new IDs and insert new rows, which leaves the
			// source template's rows unchanged.
			foreach (SessionPosSplit oSplitPos in oPosFrom.oSplits) {
				oSplitPos.oMember.set_Prop("SplitPosID", 0);
			}
			foreach (SessionPosCostAcc oCostPos in oPosFrom.oCostAccs) {
				oCostPos.oMember.set_Prop("PosID", 0);
			}
			// Left(49) plus '*' keeps both texts at 50 characters at most and marks the copy.
			// Example: "Rent" becomes "Rent*".
			oPosFrom.oMember.set_Prop("PeriodicBookingDesc", oPosFrom.oMember.get_sProp("PeriodicBookingDesc", "").Left(49) + "*");
			oPosFrom.oMember.set_Prop("DocumentNumber", oPosFrom.oMember.get_sProp("DocumentNumber", "").Left(49) + "*");

			//Kopie speichern
			if (!oPosFrom.bSave(oClientInfo, false, true)) {
				//Fehler beim speichern der Position
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Position."));
				return 0;
			}

			// bSave set this PosID when it found 0.
			return oPosFrom.oMember.get_lProp("PosID",0);

		}


	}

}
