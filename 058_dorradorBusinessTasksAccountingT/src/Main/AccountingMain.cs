using System;
using System.Collections;
using System.Collections.Generic;
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Main
{
	// The ledger booking engine: booking sessions (tdBookingSessions) hold positions
	// (tdBookingSessionPos: debit and credit account with their types, amount, currency) with
	// their splits, cost allocations and open items. Processing a position journals it in
	// tdBookingJournalPos, one row per side (the account, its contra account, debit or credit in
	// the position's and in the internal currency); the balances are read from there. It also
	// pays the partner's open items assigned to the position (112, as bookings of the position).

	public enum wfEnumAccountTypes
	{
		wfAccountTypeImpersonal = 1, acAccountTypeGL = 1, atGLAccount = 1, MainAccount = 1, wfLeadingAccount = 1, AccountHasBalanceSheetEntry = 1,
		Customer = 2, atCustomer = 2,
		Supplier = 3, atSupplier = 3,
		wfAccountTypePrivate = 4
	}

	/// <summary>Manual: positions are journalled when the session is fixed; Immediate: when saved.</summary>
	public enum wfEnumProcessTypes { wfProtNormal = 0, ptManual = 0, Manual = 0, wfProcessTypeImmediate = 1, wfProtSuppress = 2 }
	public enum wfEnumPosStates { New = 0, Processed = 1 }
	public enum wfEnumTaxTypes { opTaxTypeNone = 0 }
	public enum wfEnumTaxDirections { opTaxInput = 0 }
	public enum wfEnumJournalKinds { jkAccountsReceivableJournal = 2, jkAccountsPayableJournal = 3 }
	public enum wfEnumDocumentSessionCategories { wfDSCAccounting = 1 }
	public enum wfEnumSessionPosSource { spsCashBook = 7 }
	public enum wfEnumAccWorkLogFileTypes { wfAWOutputJournalCASH = 7 }
	public enum wfEnumSessionTypes { wfSessionCashBook = 1 }
	public enum wfEnumSessionLoadTypes { wfEditModeNewAuto = 4 }
	public enum DescTypes { wfDTEntityLegacyNumber = 2 }
	public static class SessionRelType { public const int opPeriodicBooking = 8; }

	/// <summary>The sub rows of a position, added at an index (-1: at the end).</summary>
	public class SessionPosItems<T> : IEnumerable<T>
	{
		private readonly List<T> moItems = new List<T>();
		public bool bAdd(T oItem, int lIndex = -1)
		{
			if (lIndex < 0 || lIndex >= moItems.Count) moItems.Add(oItem); else moItems.Insert(lIndex, oItem);
			return true;
		}
		public int lCount() { return moItems.Count; }
		[System.Runtime.CompilerServices.IndexerName("oItem")]
		public T this[int lIndex] { get { return moItems[lIndex]; } }
		public void Clear() { moItems.Clear(); }
		/// <summary>The split with that SplitPosID, null when there is none.</summary>
		public T oSplitID(int lSplitPosID)
		{
			return moItems.Find(o => o is SessionPosSplit && ((SessionPosSplit)(object)o).oMember.get_lProp("SplitPosID", 0) == lSplitPosID);
		}
		public IEnumerator<T> GetEnumerator() { return moItems.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return moItems.GetEnumerator(); }
	}


	internal static class MainQuery
	{
		/// <summary>Query parameters from name/value pairs.</summary>
		internal static QueryParams Q(params object[] aPairs)
		{
			QueryParams oParams = new QueryParams();
			for (int i = 0; i < aPairs.Length; i += 2)
			{
				string sName = (string)aPairs[i];
				object v = aPairs[i + 1];
				if (v is int) oParams.AddParam(sName, (int)v);
				else if (v is decimal) oParams.AddParam(sName, (decimal)v);
				else if (v is DateTime) oParams.AddParam(sName, (DateTime)v);
				else oParams.AddParam(sName, Convert.ToString(v));
			}
			return oParams;
		}
	}

	public class Session
	{
		public DynamicObject oMember = new DynamicObject();

		public bool bInsert(ClientInfo oClientInfo)
		{
			int lSessionID = RecordID.glGetNextRecordID(oClientInfo, "tdBookingSessions");
			oMember.set_Prop("SessionID", lSessionID);
			if (DynamicObjectTools.gbInsertTable(oClientInfo, oMember, "tdBookingSessions", "")) return true;
			oMember.set_Prop("SessionID", 0);
			return false;
		}
	}

	public static class SessionMethods
	{
		/// <summary>A new session, not yet stored, for the client's division, booking date and period.</summary>
		public static Session goCreateNewSession(ClientInfo oClientInfo, string sSessionDesc, int lSessionCategory)
		{
			Session oSession = new Session();
			oSession.oMember.set_Prop("SessionDesc", sSessionDesc);
			oSession.oMember.set_Prop("SessionCategory", lSessionCategory);
			oSession.oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
			oSession.oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
			oSession.oMember.set_Prop("BookingPeriod", oClientInfo.oClientProperties.lCurrentPeriod);
			oSession.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			oSession.oMember.set_Prop("ProcessType", (int)wfEnumProcessTypes.wfProtNormal);
			oSession.oMember.set_Prop("IsFixed", 0);
			oSession.oMember.set_Prop("CreationDate", DateTime.Now);
			return oSession;
		}

		/// <summary>
		/// Stores a new session; 0 (and bLocked set) when the period takes no more bookings.
		/// </summary>
		public static int glCreateNewSession(ClientInfo oClientInfo, string sSessionDesc, int lSessionCategory, int lDivisionNr, int lJournalID,
			DateTime dtBookingDate, int lPeriod, string sUserName, ref bool bLocked, wfEnumProcessTypes enProcessType = wfEnumProcessTypes.wfProtNormal, bool bShowError = false)
		{
			bLocked = Period.gbPeriodLocked(oClientInfo, lPeriod);
			if (bLocked)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Periode ist gesperrt.") + " " + lPeriod);
				return 0;
			}
			Session oSession = goCreateNewSession(oClientInfo, sSessionDesc, lSessionCategory);
			oSession.oMember.set_Prop("DivisionNr", lDivisionNr);
			oSession.oMember.set_Prop("BookingJournalID", lJournalID);
			oSession.oMember.set_Prop("BookingDate", dtBookingDate);
			oSession.oMember.set_Prop("BookingPeriod", lPeriod);
			oSession.oMember.set_Prop("ProcessType", (int)enProcessType);
			if (!string.IsNullOrEmpty(sUserName)) oSession.oMember.set_Prop("UserName", sUserName);
			return oSession.bInsert(oClientInfo) ? oSession.oMember.get_lProp("SessionID", 0) : 0;
		}

		/// <summary>Journals every open position of the session and marks it fixed.</summary>
		public static bool gbFixSession(ClientInfo oClientInfo, int lSessionID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "PosID", "tdBookingSessionPos", "SessionID=@SessionID AND PosState=@PosState",
				MainQuery.Q("SessionID", lSessionID, "PosState", (int)wfEnumPosStates.New));
			while (!rs.EOF)
			{
				SessionPos oPos = new SessionPos();
				if (!(oPos.bLoad(oClientInfo, rs["PosID"].lValue, true) && oPos.bProcess(oClientInfo))) return false;
				rs.MoveNext();
			}
			return DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdBookingSessions SET IsFixed=1 WHERE SessionID=@SessionID", new QueryParams("SessionID", lSessionID)) == 1;
		}

		/// <summary>The highest numeric document number of the session plus one.</summary>
		public static string gsGetNextDocumentNumber(ClientInfo oClientInfo, int lSessionID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DocumentNumber", "tdBookingSessionPos", "SessionID=@SessionID", new QueryParams("SessionID", lSessionID));
			long qMax = 0;
			while (!rs.EOF)
			{
				long qNr;
				if (long.TryParse(rs["DocumentNumber"].sValue, out qNr) && qNr > qMax) qMax = qNr;
				rs.MoveNext();
			}
			return (qMax + 1).ToString();
		}
	}

	public class SessionPosSplit
	{
		public DynamicObject oMember = new DynamicObject();
	}

	public class SessionPosCostAcc
	{
		public DynamicObject oMember = new DynamicObject();

		/// <summary>All (Percentage 100) of the position's amount, reckoned when it is saved; the caller sets the cost center/objective.</summary>
		public bool bInitCreation(ClientInfo oClientInfo, SessionPos oSessionPos)
		{
			oMember.set_Prop("SessionPosID", oSessionPos.oMember.get_lProp("PosID", 0));
			oMember.set_Prop("Amount", oSessionPos.oMember.get_cProp("BookingAmountInternal", 0m));
			oMember.set_Prop("Percentage", 100m);
			return true;
		}
	}

	public class SessionPosOpenItem
	{
		public DynamicObject oMember = new DynamicObject();

		/// <summary>An open item of the position: its amount, currency, date and division.</summary>
		public bool bInitCreation(ClientInfo oClientInfo, SessionPos oSessionPos)
		{
			oMember.set_Prop("SessionPosID", oSessionPos.oMember.get_lProp("PosID", 0));
			oMember.set_Prop("OpenItemNumber", oSessionPos.oMember.get_sProp("DocumentNumber", ""));
			oMember.set_Prop("Amount", oSessionPos.oMember.get_cProp("BookingAmount", 0m));
			oMember.set_Prop("AmountInternal", oSessionPos.oMember.get_cProp("BookingAmountInternal", 0m));
			oMember.set_Prop("CurrUnit", oSessionPos.oMember.get_sProp("CurrUnit", ""));
			oMember.set_Prop("OpenItemDate", oSessionPos.oMember.get_dtProp("BookingDate", DateTime.Today));
			oMember.set_Prop("DueDate", oSessionPos.oMember.get_dtProp("BookingDate", DateTime.Today));
			oMember.set_Prop("DivisionNr", oSessionPos.oMember.get_lProp("DivisionNr", 0));
			return true;
		}

		/// <summary>The due date from the payment condition's days (tdPaymentConditions.PaymentTarget).</summary>
		public bool bSetPaymentCondition(ClientInfo oClientInfo, int lPaymentCondition)
		{
			oMember.set_Prop("PaymentCondition", lPaymentCondition);
			int lDays = DataMethods.glGetDBValuePQ(oClientInfo, "PaymentTarget", "tdPaymentConditions", "ConditionID=@ConditionID", new QueryParams("ConditionID", lPaymentCondition), 0);
			oMember.set_Prop("DueDate", oMember.get_dtProp("OpenItemDate", DateTime.Today).AddDays(lDays));
			return true;
		}
	}

	public class SessionPos
	{
		public DynamicObject oMember = new DynamicObject();
		public SessionPosItems<SessionPosSplit> oSplits = new SessionPosItems<SessionPosSplit>();
		public SessionPosItems<SessionPosCostAcc> oCostAccs = new SessionPosItems<SessionPosCostAcc>();
		public SessionPosItems<SessionPosOpenItem> oOpenItems = new SessionPosItems<SessionPosOpenItem>();
		/// <summary>The splits carry the debit (credit) side: the position itself names no account there.</summary>
		public bool bDebitSplit { get { return oSplits.lCount() > 0 && oMember.get_lProp("DebitAccount", 0) == 0; } }
		public bool bCreditSplit { get { return oSplits.lCount() > 0 && oMember.get_lProp("CreditAccount", 0) == 0; } }

		public bool bInit()
		{
			oMember = new DynamicObject();
			oMember.set_Prop("PosState", (int)wfEnumPosStates.New);
			oSplits.Clear(); oCostAccs.Clear(); oOpenItems.Clear();
			return true;
		}

		/// <summary>Division, journal, date, period and internal currency of the session.</summary>
		public bool bInitSessionValues(ClientInfo oClientInfo, int lSessionID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBookingSessions", "SessionID=@SessionID", new QueryParams("SessionID", lSessionID));
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungssitzung existiert nicht.") + " (" + lSessionID + ")");
				return false;
			}
			oMember.set_Prop("SessionID", lSessionID);
			oMember.set_Prop("DivisionNr", rs["DivisionNr"].lValue);
			oMember.set_Prop("BookingJournalID", rs["BookingJournalID"].lValue);
			oMember.set_Prop("BookingDate", rs["BookingDate"].dtValue);
			oMember.set_Prop("BookingPeriod", rs["BookingPeriod"].lValue);
			oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oClientInfo, rs["BookingPeriod"].lValue));
			oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			if (!oMember.bPropExists("PosState")) oMember.set_Prop("PosState", (int)wfEnumPosStates.New);
			return true;
		}

		/// <summary>The booking template's filled values (tdBookingTemplates) over the position's; none for template 0.</summary>
		public bool bInitTemplateValues(ClientInfo oClientInfo, int lTemplateID)
		{
			if (lTemplateID == 0) return true;
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBookingTemplates", "TemplateID=@TemplateID", new QueryParams("TemplateID", lTemplateID));
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungsvorlage existiert nicht.") + " (" + lTemplateID + ")");
				return false;
			}
			DynamicObject oTemplate = new DynamicObject();
			DynamicObjectTools.gbInit(oTemplate, rs);
			foreach (string sName in new[] { "DebitAccountType", "DebitAccount", "CreditAccountType", "CreditAccount", "TaxKey", "BookingText" })
				if (oTemplate.get_sProp(sName, "") != "" && oTemplate.get_sProp(sName, "") != "0") oMember.set_Prop(sName, oTemplate.get_oProp(sName, null));
			oMember.set_Prop("TemplateID", lTemplateID);
			return true;
		}

		/// <summary>
		/// The values a template would give, from the accounts: an account given without its type
		/// is an impersonal one; the tax key of an impersonal debit or credit account where the
		/// position has none.
		/// </summary>
		public bool bInitTemplateValuesFromAccounts(ClientInfo oClientInfo)
		{
			foreach (string sSide in new[] { "Debit", "Credit" })
				if (oMember.get_lProp(sSide + "AccountType", 0) == 0 && oMember.get_lProp(sSide + "Account", 0) != 0)
					oMember.set_Prop(sSide + "AccountType", (int)wfEnumAccountTypes.wfAccountTypeImpersonal);
			if (oMember.get_lProp("TaxKey", 0) != 0) return true;
			foreach (string sSide in new[] { "Debit", "Credit" })
			{
				if (oMember.get_lProp(sSide + "AccountType", 0) != (int)wfEnumAccountTypes.wfAccountTypeImpersonal) continue;
				int lTaxKey = DataMethods.glGetDBValuePQ(oClientInfo, "TaxKey", "tdImpersonalAccounts", "AccountID=@AccountID", new QueryParams("AccountID", oMember.get_lProp(sSide + "Account", 0)), 0);
				if (lTaxKey != 0) { oMember.set_Prop("TaxKey", lTaxKey); break; }
			}
			return true;
		}

		/// <summary>The internal amount from the booking amount, unless the caller fixed it.</summary>
		public bool bRecalc(ClientInfo oClientInfo)
		{
			string sCurrUnit = oMember.get_sProp("CurrUnit", "");
			int lPeriod = oMember.get_lProp("BookingPeriod", 0);
			if (string.IsNullOrEmpty(sCurrUnit)) oMember.set_Prop("CurrUnit", sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod));
			if (!oMember.bPropExists("BookingAmountInternal") || Currencies.gbCurrUnitInternal(oClientInfo, lPeriod, sCurrUnit))
				oMember.set_Prop("BookingAmountInternal", Currencies.gcCurrConvert(oClientInfo, oMember.get_cProp("BookingAmount", 0m),
					oMember.get_dtProp("BookingDate", DateTime.Today), sCurrUnit, 0, "", 0, true));
			return true;
		}

		public bool bDebitCost(ClientInfo oClientInfo) { return mbSideCost(oClientInfo, "Debit"); }
		public bool bCreditCost(ClientInfo oClientInfo) { return mbSideCost(oClientInfo, "Credit"); }

		private bool mbSideCost(ClientInfo oClientInfo, string sSide)
		{
			return oMember.get_lProp(sSide + "AccountType", 0) == (int)wfEnumAccountTypes.wfAccountTypeImpersonal
				&& BasicFunctions.gbAccountCostAcc(oClientInfo, oMember.get_lProp(sSide + "Account", 0));
		}

		public bool bAddCostAcc(ClientInfo oClientInfo, int lCostCenterID, int lCostObjectiveID, int lProjectID)
		{
			SessionPosCostAcc oCostAcc = new SessionPosCostAcc();
			oCostAcc.bInitCreation(oClientInfo, this);
			oCostAcc.oMember.set_Prop("CostCenter", lCostCenterID);
			oCostAcc.oMember.set_Prop("CostObjective", lCostObjectiveID);
			oCostAcc.oMember.set_Prop("ProjectID", lProjectID);
			return oCostAccs.bAdd(oCostAcc, -1);
		}

		/// <summary>The cost allocation to the default cost center/objective of the cost-bearing account.</summary>
		public bool bAddDefaultCostAcc(ClientInfo oClientInfo)
		{
			string sSide = bDebitCost(oClientInfo) ? "Debit" : bCreditCost(oClientInfo) ? "Credit" : null;
			if (sSide == null) return false;
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "CostCenter,CostObjective", "tdImpersonalAccounts", "AccountID=@AccountID",
				new QueryParams("AccountID", oMember.get_lProp(sSide + "Account", 0)));
			if (rs.EOF || (rs["CostCenter"].lValue == 0 && rs["CostObjective"].lValue == 0)) return false;
			return bAddCostAcc(oClientInfo, rs["CostCenter"].lValue, rs["CostObjective"].lValue, 0);
		}

		/// <summary>
		/// For a payment from or to a customer or supplier: an open-item row for each of the
		/// partner's open items (tdOpenItemsDebtMain/CredMain) with the same number as the
		/// position's document; false when there is none.
		/// </summary>
		public bool bInitDefaultPaymentOpenItems(ClientInfo oClientInfo)
		{
			string sSide = mbPartnerSide();
			if (sSide == null) return false;
			bool bDebt = oMember.get_lProp(sSide + "AccountType", 0) == (int)wfEnumAccountTypes.Customer;
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "OpenItemID,OpenItemNr", bDebt ? "tdOpenItemsDebtMain" : "tdOpenItemsCredMain",
				(bDebt ? "CustomerID" : "SupplierID") + "=@PartnerID AND OpenItemNr=@OpenItemNr AND Completed=0",
				MainQuery.Q("PartnerID", oMember.get_lProp(sSide + "Account", 0), "OpenItemNr", oMember.get_sProp("DocumentNumber", "")));
			bool bFound = false;
			while (!rs.EOF)
			{
				SessionPosOpenItem oItem = new SessionPosOpenItem();
				oItem.bInitCreation(oClientInfo, this);
				oItem.oMember.set_Prop("OpenItemID", rs["OpenItemID"].lValue);
				oItem.oMember.set_Prop("OpenItemNumber", rs["OpenItemNr"].sValue);
				oItem.oMember.set_Prop("PayedAmount", oMember.get_cProp("BookingAmount", 0m));
				oOpenItems.bAdd(oItem, -1);
				bFound = true;
				rs.MoveNext();
			}
			return bFound;
		}

		private string mbPartnerSide()
		{
			if (oMember.get_lProp("DebitAccountType", 0) == (int)wfEnumAccountTypes.Customer || oMember.get_lProp("DebitAccountType", 0) == (int)wfEnumAccountTypes.Supplier) return "Debit";
			if (oMember.get_lProp("CreditAccountType", 0) == (int)wfEnumAccountTypes.Customer || oMember.get_lProp("CreditAccountType", 0) == (int)wfEnumAccountTypes.Supplier) return "Credit";
			return null;
		}

		public virtual bool bLoad(ClientInfo oClientInfo, int lPosID, bool bWithSub)
		{
			bInit();
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBookingSessionPos", "PosID=@PosID", new QueryParams("PosID", lPosID));
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Buchungsposition") + " (" + lPosID + ")");
				return false;
			}
			DynamicObjectTools.gbInit(oMember, rs);
			if (!bWithSub) return true;
			QueryParams oParams = new QueryParams("PosID", lPosID);
			rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBookingSessionPosSplit", "SessionPosID=@PosID", oParams);
			for (; !rs.EOF; rs.MoveNext()) { SessionPosSplit o = new SessionPosSplit(); DynamicObjectTools.gbInit(o.oMember, rs); oSplits.bAdd(o, -1); }
			rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBookingSessionPosCostAcc", "SessionPosID=@PosID", oParams);
			for (; !rs.EOF; rs.MoveNext()) { SessionPosCostAcc o = new SessionPosCostAcc(); DynamicObjectTools.gbInit(o.oMember, rs); oCostAccs.bAdd(o, -1); }
			rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBookingSessionPosOpenItems", "SessionPosID=@PosID", oParams);
			for (; !rs.EOF; rs.MoveNext()) { SessionPosOpenItem o = new SessionPosOpenItem(); DynamicObjectTools.gbInit(o.oMember, rs); oOpenItems.bAdd(o, -1); }
			return true;
		}

		/// <summary>
		/// Stores the position (and with bWithSub its sub rows anew). With bFinal, or in a session
		/// that processes immediately, the position is journalled as well.
		/// </summary>
		public virtual bool bSave(ClientInfo oClientInfo, bool bFinal, bool bWithSub)
		{
			if (oMember.get_lProp("PosState", 0) == (int)wfEnumPosStates.Processed)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungsposition ist bereits verarbeitet."));
				return false;
			}
			if (Period.gbPeriodLocked(oClientInfo, oMember.get_lProp("BookingPeriod", 0)))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Periode ist gesperrt.") + " " + oMember.get_lProp("BookingPeriod", 0));
				return false;
			}
			if (!bRecalc(oClientInfo)) return false;
			int lPosID = oMember.get_lProp("PosID", 0);
			if (lPosID == 0)
			{
				lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBookingSessionPos");
				oMember.set_Prop("PosID", lPosID);
				if (!DynamicObjectTools.gbInsertTable(oClientInfo, oMember, "tdBookingSessionPos", "")) return false;
			}
			else if (!DynamicObjectTools.gbUpdateTable(oClientInfo, oMember, "tdBookingSessionPos", "PosID=" + lPosID, "PosID"))
				return false;

			if (bWithSub)
			{
				QueryParams oParams = new QueryParams("PosID", lPosID);
				foreach (string sTable in new[] { "tdBookingSessionPosSplit", "tdBookingSessionPosCostAcc", "tdBookingSessionPosOpenItems" })
					DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM " + sTable + " WHERE SessionPosID=@PosID", oParams);
				mSetCostAccAmounts(oClientInfo);
				bool bSub = true;
				foreach (SessionPosSplit o in oSplits) bSub &= mbInsertSub(oClientInfo, o.oMember, "tdBookingSessionPosSplit", "SplitPosID", lPosID);
				foreach (SessionPosCostAcc o in oCostAccs) bSub &= mbInsertSub(oClientInfo, o.oMember, "tdBookingSessionPosCostAcc", "PosID", lPosID);
				foreach (SessionPosOpenItem o in oOpenItems) bSub &= mbInsertSub(oClientInfo, o.oMember, "tdBookingSessionPosOpenItems", "PosID", lPosID);
				if (!bSub)
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Buchungsposition") + " (" + oMember.get_sProp("DocumentNumber", "") + ")");
					return false;
				}
			}

			int lProcessType = DataMethods.glGetDBValuePQ(oClientInfo, "ProcessType", "tdBookingSessions", "SessionID=@SessionID",
				new QueryParams("SessionID", oMember.get_lProp("SessionID", 0)), 0);
			if (bFinal || lProcessType == (int)wfEnumProcessTypes.wfProcessTypeImmediate) return bProcess(oClientInfo);
			return true;
		}

		/// <summary>
		/// The amounts of the cost allocations: one that names none takes its Percentage of the
		/// position's amount, at most what the allocations before it leave, on the cost side
		/// (debit, unless only the credit account bears costs); the internal amount follows at the
		/// position's rate, and Amount is the internal amount of the allocation's side.
		/// </summary>
		private void mSetCostAccAmounts(ClientInfo oClientInfo)
		{
			decimal cTotal = oMember.get_cProp("BookingAmount", 0m), cRest = cTotal;
			decimal cRate = cTotal == 0 ? 1m : oMember.get_cProp("BookingAmountInternal", 0m) / cTotal;
			string sCostSide = bCreditCost(oClientInfo) && !bDebitCost(oClientInfo) ? "Credit" : "Debit";
			foreach (SessionPosCostAcc o in oCostAccs)
			{
				DynamicObject oAcc = o.oMember;
				string sSide = oAcc.get_cProp("CreditAmount", 0m) != 0 || oAcc.get_cProp("CreditAmountInternal", 0m) != 0 ? "Credit"
					: oAcc.get_cProp("DebitAmount", 0m) != 0 || oAcc.get_cProp("DebitAmountInternal", 0m) != 0 ? "Debit" : null;
				if (sSide == null)
					oAcc.set_Prop((sSide = sCostSide) + "Amount", Math.Min(cRest, Currencies.gcCurrRound(oClientInfo, cTotal * oAcc.get_cProp("Percentage", 0m) / 100m, oMember.get_sProp("CurrUnit", ""))));
				if (oAcc.get_cProp(sSide + "AmountInternal", 0m) == 0)
					oAcc.set_Prop(sSide + "AmountInternal", Currencies.gcCurrRound(oClientInfo, oAcc.get_cProp(sSide + "Amount", 0m) * cRate));
				oAcc.set_Prop("Amount", oAcc.get_cProp(sSide + "AmountInternal", 0m));
				cRest -= oAcc.get_cProp(sSide + "Amount", 0m);
			}
		}

		private static bool mbInsertSub(ClientInfo oClientInfo, DynamicObject oSub, string sTable, string sKey, int lPosID)
		{
			oSub.set_Prop("SessionPosID", lPosID);
			oSub.set_Prop(sKey, RecordID.glGetNextRecordID(oClientInfo, sTable));
			return DynamicObjectTools.gbInsertTable(oClientInfo, oSub, sTable, "");
		}

		/// <summary>
		/// Journals the position in tdBookingJournalPos: the debit account against the credit
		/// account, or, with splits, each split account against the position's credit account;
		/// pays the open items assigned to it (PayedAmount, CashDiscount, SetCompleted) on the
		/// partner's open items, found by OpenItemID or by number, as bookings of the position
		/// (112, BookingID = PosID, source FMS); then raises SessionPos/Process with the position
		/// ("SessionPos"), which a handler refuses with "Exit" -1 and "ErrText". Nothing stays
		/// booked when a step fails.
		/// </summary>
		public bool bProcess(ClientInfo oClientInfo)
		{
			if (oMember.get_lProp("PosState", 0) == (int)wfEnumPosStates.Processed) return true;
			if (oMember.get_lProp("DebitAccountType", 0) == 0 || oMember.get_lProp("CreditAccountType", 0) == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Soll- und Habenkonto müssen angegeben sein.") + " (" + oMember.get_sProp("DocumentNumber", "") + ")");
				return false;
			}
			if (Period.gbPeriodLocked(oClientInfo, oMember.get_lProp("BookingPeriod", 0)))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Periode ist gesperrt.") + " " + oMember.get_lProp("BookingPeriod", 0));
				return false;
			}
			int lCreditType = oMember.get_lProp("CreditAccountType", 0), lCredit = oMember.get_lProp("CreditAccount", 0);
			bool bJournal = true;
			if (oSplits.lCount() == 0)
				bJournal = mbJournal(oClientInfo, oMember, oMember.get_lProp("DebitAccountType", 0), oMember.get_lProp("DebitAccount", 0), lCreditType, lCredit);
			else
				foreach (SessionPosSplit o in oSplits)
					bJournal = bJournal && mbJournal(oClientInfo, o.oMember, o.oMember.get_lProp("AccountType", 0), o.oMember.get_lProp("Account", 0), lCreditType, lCredit);
			if (!bJournal) oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Journalisieren der Buchungsposition") + " (" + oMember.get_sProp("DocumentNumber", "") + ")");
			if (!(bJournal && mbPayOpenItems(oClientInfo)))
			{
				mRemoveBookings(oClientInfo);
				return false;
			}
			if (!mbRaiseEvent(oClientInfo, false))
			{
				mbRaiseEvent(oClientInfo, true);
				mRemoveBookings(oClientInfo);
				return false;
			}
			oMember.set_Prop("PosState", (int)wfEnumPosStates.Processed);
			return DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdBookingSessionPos SET PosState=@PosState WHERE PosID=@PosID",
				MainQuery.Q("PosState", (int)wfEnumPosStates.Processed, "PosID", oMember.get_lProp("PosID", 0))) == 1;
		}

		/// <summary>The debit and the credit row of an amount (the position's or a split's member).</summary>
		private bool mbJournal(ClientInfo oClientInfo, DynamicObject oAmount, int lDebitType, int lDebit, int lCreditType, int lCredit)
		{
			return mbJournalRow(oClientInfo, oAmount, lDebitType, lDebit, lCreditType, lCredit, true)
				&& mbJournalRow(oClientInfo, oAmount, lCreditType, lCredit, lDebitType, lDebit, false);
		}

		private bool mbJournalRow(ClientInfo oClientInfo, DynamicObject oAmount, int lType, int lAccount, int lContraType, int lContra, bool bDebit)
		{
			decimal cAmount = oAmount.get_cProp("BookingAmount", 0m), cInternal = oAmount.get_cProp("BookingAmountInternal", 0m);
			QueryParams oParams = MainQuery.Q("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdBookingJournalPos"), "AccountType", lType, "AccountID", lAccount,
				"ContraAccountType", lContraType, "ContraAccountID", lContra, "DivisionNr", oMember.get_lProp("DivisionNr", 0),
				"BookingDate", oMember.get_dtProp("BookingDate", DateTime.Today), "BookingPeriod", oMember.get_lProp("BookingPeriod", 0),
				"Debit", bDebit ? cInternal : 0m, "Credit", bDebit ? 0m : cInternal, "DebitCurr", bDebit ? cAmount : 0m, "CreditCurr", bDebit ? 0m : cAmount,
				"CurrUnit", oMember.get_sProp("CurrUnit", ""), "TaxKey", oAmount.get_lProp("TaxKey", 0), "TaxAmount", oAmount.get_cProp("TaxAmount", 0m),
				"BookingText", oMember.get_sProp("BookingText", ""), "SessionID", oMember.get_lProp("SessionID", 0), "SessionPosID", oMember.get_lProp("PosID", 0),
				"DocumentNumber", oMember.get_sProp("DocumentNumber", ""));
			// The tax of a taxed amount stands once, with the position's TaxType (1 output tax, on the
			// credit row; 2 input tax, on the debit row), its internal amount at the amount's rate.
			int lTaxType = oMember.get_lProp("TaxType", 0);
			decimal cTax = oAmount.get_cProp("TaxAmount", 0m), cTaxInternal = oAmount.get_cProp("TaxAmountInternal", 0m);
			oParams.AddParam("TaxType", lTaxType);
			oParams.AddParam("TaxInternal", cTaxInternal != 0 || cAmount == 0 ? cTaxInternal : Currencies.gcCurrRound(oClientInfo, cTax * cInternal / cAmount));
			try
			{
				return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBookingJournalPos(PosID,AccountType,AccountID,ContraAccountType,ContraAccountID,DivisionNr,BookingDate,BookingPeriod," +
					"DebitAmountInternal,CreditAmountInternal,DebitAmount,CreditAmount,CurrUnit,TaxKey,TaxAmount,BookingText,SessionID,SessionPosID,DocumentNumber) VALUES (@PosID,@AccountType," +
					"@AccountID,@ContraAccountType,@ContraAccountID,@DivisionNr,@BookingDate,@BookingPeriod,@Debit,@Credit,@DebitCurr,@CreditCurr,@CurrUnit,@TaxKey,@TaxAmount,@BookingText," +
					"@SessionID,@SessionPosID,@DocumentNumber)", oParams) == 1
					&& (oAmount.get_lProp("TaxKey", 0) == 0 || cTax == 0 || bDebit == (lTaxType == 1)
						|| DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBookingJournalPosTax(JournalPosID,TaxKey,TaxType,TaxAmount,TaxAmountInternal) VALUES (@PosID,@TaxKey,@TaxType,@TaxAmount,@TaxInternal)", oParams) == 1);
			}
			catch (Exception)
			{
				// The data layer has logged the failed row; the caller removes what the position booked.
				return false;
			}
		}

		/// <summary>The payments of the position's open items on the customer's (supplier's) open items.</summary>
		private bool mbPayOpenItems(ClientInfo oClientInfo)
		{
			string sSide = mbPartnerSide();
			if (sSide == null) return true;
			bool bDebt = oMember.get_lProp(sSide + "AccountType", 0) == (int)wfEnumAccountTypes.Customer;
			int lAccountID = oMember.get_lProp((sSide == "Debit" ? "Credit" : "Debit") + "Account", 0);
			DateTime dtBookingDate = oMember.get_dtProp("BookingDate", DateTime.Today);
			string sCurrUnit = oMember.get_sProp("CurrUnit", ""), sDocumentNumber = oMember.get_sProp("DocumentNumber", "");
			foreach (SessionPosOpenItem o in oOpenItems)
			{
				decimal cPayed = o.oMember.get_cProp("PayedAmount", 0m), cCashDiscount = o.oMember.get_cProp("CashDiscount", 0m);
				bool bCompleted = o.oMember.get_lProp("SetCompleted", 0) != 0;
				int lOpenItemID = o.oMember.get_lProp("OpenItemID", 0);
				if (lOpenItemID == 0)
					lOpenItemID = DataMethods.glGetDBValuePQ(oClientInfo, "MIN(OpenItemID)", bDebt ? "tdOpenItemsDebtMain" : "tdOpenItemsCredMain",
						(bDebt ? "CustomerID" : "SupplierID") + "=@PartnerID AND OpenItemNr=@OpenItemNr",
						MainQuery.Q("PartnerID", oMember.get_lProp(sSide + "Account", 0), "OpenItemNr", o.oMember.get_sProp("OpenItemNumber", "")), 0);
				if (lOpenItemID == 0 || (cPayed == 0 && cCashDiscount == 0 && !bCompleted)) continue;
				decimal cRemain = 0, cRemainInternal = 0;
				if (!(bDebt ? OIDebtAccounting.gbAddPaymentEx(oClientInfo, lOpenItemID, dtBookingDate, sCurrUnit, cPayed, cCashDiscount, bCompleted, lAccountID, sDocumentNumber,
						true, oMember.get_lProp("PosID", 0), (int)wfEnumBookingSources.wfBookingSourceBookingSession, ref cRemain, ref cRemainInternal, dtBookingDate)
					: OICredAccounting.gbAddPaymentEx(oClientInfo, lOpenItemID, dtBookingDate, sCurrUnit, cPayed, cCashDiscount, bCompleted, lAccountID, sDocumentNumber,
						true, oMember.get_lProp("PosID", 0), (int)wfEnumBookingSources.wfBookingSourceBookingSession, ref cRemain, ref cRemainInternal, dtBookingDate)))
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ausgleich des offenen Postens") + " " + o.oMember.get_sProp("OpenItemNumber", ""));
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// SessionPos/Process (after the position is booked) or SessionPos/UndoProcess (before its
		/// bookings are removed) with the position as "SessionPos"; false when a handler refuses.
		/// </summary>
		private bool mbRaiseEvent(ClientInfo oClientInfo, bool bUndo)
		{
			DynamicObject oParams = new DynamicObject();
			oParams.set_Prop("SessionPos", this);
			string sMsg = "";
			bool bOK = bUndo ? SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SessionPos", "UndoProcess", "", oParams, ref sMsg)
				: SysEvents.gbRaiseAfterEventObject(oClientInfo, "SessionPos", "Process", "", oParams, ref sMsg);
			if (bOK && oParams.get_lProp("Exit", 0) != -1) return true;
			string sErrText = oParams.get_sProp("ErrText", "") + sMsg;
			if (sErrText != "") oClientInfo.oErrors.bAdd(sErrText);
			return false;
		}

		/// <summary>The position's journal rows and the payments it booked on open items.</summary>
		private void mRemoveBookings(ClientInfo oClientInfo)
		{
			int lPosID = oMember.get_lProp("PosID", 0);
			string sError = "";
			DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdBookingJournalPosTax WHERE JournalPosID IN (SELECT PosID FROM tdBookingJournalPos WHERE SessionPosID=@PosID)", new QueryParams("PosID", lPosID));
			DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE SessionPosID=@PosID", new QueryParams("PosID", lPosID));
			OIDebtAccounting.gbDeleteOpenItem(oClientInfo, lPosID, false, ref sError, (int)wfEnumBookingSources.wfBookingSourceBookingSession);
			OICredAccounting.gbDeleteOpenItem(oClientInfo, lPosID, false, ref sError, (int)wfEnumBookingSources.wfBookingSourceBookingSession);
		}

		public bool bUndoProcess(ClientInfo oClientInfo) { return bUndoProcess(oClientInfo, 0); }

		/// <summary>
		/// Raises SessionPos/UndoProcess, then removes the position's journal rows and open-item
		/// payments and sets it back to new.
		/// </summary>
		public bool bUndoProcess(ClientInfo oClientInfo, int lSessionPosSource)
		{
			if (Period.gbPeriodLocked(oClientInfo, oMember.get_lProp("BookingPeriod", 0)))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Periode ist gesperrt.") + " " + oMember.get_lProp("BookingPeriod", 0));
				return false;
			}
			if (!mbRaiseEvent(oClientInfo, true)) return false;
			mRemoveBookings(oClientInfo);
			DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdBookingSessionPos SET PosState=0 WHERE PosID=@PosID", new QueryParams("PosID", oMember.get_lProp("PosID", 0)));
			oMember.set_Prop("PosState", (int)wfEnumPosStates.New);
			return true;
		}

		/// <summary>Deletes a position that is not journalled, with its sub rows.</summary>
		public static bool bDelete(ClientInfo oClientInfo, int lPosID)
		{
			QueryParams oParams = new QueryParams("PosID", lPosID);
			if (DataMethods.glGetDBValuePQ(oClientInfo, "PosState", "tdBookingSessionPos", "PosID=@PosID", oParams, 0) == (int)wfEnumPosStates.Processed)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Eine verarbeitete Buchungsposition kann nicht gelöscht werden.") + " (" + lPosID + ")");
				return false;
			}
			foreach (string sTable in new[] { "tdBookingSessionPosSplit", "tdBookingSessionPosCostAcc", "tdBookingSessionPosOpenItems" })
				DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM " + sTable + " WHERE SessionPosID=@PosID", oParams);
			return DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdBookingSessionPos WHERE PosID=@PosID", oParams) == 1;
		}

		/// <summary>
		/// A reversal of position lPosID in session lSessionID (debit and credit swapped), saved
		/// and handed back in oNewPos; returns its PosID, 0 on failure.
		/// </summary>
		public static int lCancel(ClientInfo oClientInfo, int lPosID, ref SessionPos oNewPos, int lSessionID, DateTime dtBookingDate, int lPeriod)
		{
			SessionPos oPos = new SessionPos();
			if (!oPos.bLoad(oClientInfo, lPosID, true)) return 0;
			oNewPos = new SessionPos();
			oNewPos.oMember = oPos.oMember;
			foreach (string sField in new[] { "Account", "AccountType" })
			{
				object vDebit = oPos.oMember.get_oProp("Debit" + sField, 0);
				oNewPos.oMember.set_Prop("Debit" + sField, oPos.oMember.get_oProp("Credit" + sField, 0));
				oNewPos.oMember.set_Prop("Credit" + sField, vDebit);
			}
			oNewPos.oMember.set_Prop("PosID", 0);
			oNewPos.oMember.set_Prop("PosState", (int)wfEnumPosStates.New);
			oNewPos.oMember.set_Prop("CancelPosID", lPosID);
			oNewPos.oMember.set_Prop("SessionID", lSessionID);
			oNewPos.oMember.set_Prop("BookingDate", dtBookingDate);
			oNewPos.oMember.set_Prop("BookingPeriod", lPeriod);
			foreach (SessionPosCostAcc o in oPos.oCostAccs) oNewPos.oCostAccs.bAdd(o, -1);
			return oNewPos.bSave(oClientInfo, false, true) ? oNewPos.oMember.get_lProp("PosID", 0) : 0;
		}

		public virtual bool bDeleteSplitPos(ClientInfo oClientInfo, int lSplitPosID)
		{
			return DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdBookingSessionPosSplit WHERE SplitPosID=@ID", new QueryParams("ID", lSplitPosID)) >= 0;
		}

		public virtual bool bDeleteCostAccPos(ClientInfo oClientInfo, int lCostPosID)
		{
			return DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdBookingSessionPosCostAcc WHERE PosID=@ID", new QueryParams("ID", lCostPosID)) >= 0;
		}
	}

	public static class BasicFunctions
	{
		/// <summary>Closes the period: it takes no more bookings.</summary>
		public static bool gbClosePeriod(ClientInfo oClientInfo, int lPeriod)
		{
			return DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdPeriods SET PeriodClosed=1 WHERE Period=@Period", new QueryParams("Period", lPeriod)) == 1;
		}

		/// <summary>Whether bookings on the impersonal account are allocated to costs.</summary>
		public static bool gbAccountCostAcc(ClientInfo oClientInfo, int lAccountID)
		{
			return DataMethods.glGetDBValuePQ(oClientInfo, "CostAccounting", "tdImpersonalAccounts", "AccountID=@AccountID", new QueryParams("AccountID", lAccountID), 0) != 0;
		}
	}

	public static class Balance
	{
		/// <summary>The journalled balance (debit minus credit) of an account up to dtDate, in the internal currency.</summary>
		public static decimal gcGetAccountBalanceInternal(ClientInfo oClientInfo, int lAccountID, wfEnumAccountTypes enAccountType, int lDivisionNr, DateTime dtDate)
		{
			QueryParams oParams = MainQuery.Q("AccountType", (int)enAccountType, "AccountID", lAccountID, "Date", dtDate);
			string sClause = "AccountType=@AccountType AND AccountID=@AccountID AND BookingDate<=@Date";
			if (lDivisionNr != 0) { sClause += " AND DivisionNr=@DivisionNr"; oParams.AddParam("DivisionNr", lDivisionNr); }
			return DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(DebitAmountInternal-CreditAmountInternal)", "tdBookingJournalPos", sClause, oParams, 0m);
		}

		/// <summary>The balance; the journal keeps internal amounts, so sCurrUnit is the internal currency.</summary>
		public static decimal gcGetAccountBalance(ClientInfo oClientInfo, int lAccountID, wfEnumAccountTypes enAccountType, int lDivisionNr, DateTime dtDate, ref string sCurrUnit)
		{
			sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, Period.glDate2Period(oClientInfo, dtDate));
			return gcGetAccountBalanceInternal(oClientInfo, lAccountID, enAccountType, lDivisionNr, dtDate);
		}
	}
}
