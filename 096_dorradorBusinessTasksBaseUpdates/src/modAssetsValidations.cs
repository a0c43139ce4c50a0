/*
 * Validation hooks run before asset master data is saved. Each class implements IBaseUpdate, and
 * its gbBaseUpdate reads the submitted form values from the new and original XML strings in
 * BaseUpdateInfo. It then returns true, or adds a translated message to oClientInfo.oErrors and
 * returns false. The checks cover accrual variants (type and interval pairing, validity dates,
 * price range), booking types flagged as system types, and assets (required accounts, dates,
 * variant limits, the inactive flag, unique numbers, and accrual settings frozen once accruals
 * exist). Each check stops at its first failure, so a call adds at most one message.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Xml.XmlFunctions;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;

namespace dorrador.BusinessTasks.Base.Updates.Assets
{

	/// <summary>
	/// Numeric codes stored in the AccrualType, BookingInterval and BookingType columns that the
	/// checks below compare against.
	/// </summary>
	internal static class AssetUpdateConstants
	{
		internal const int lAccrualTypeLinear		= 0;
		internal const int lAccrualTypePool			= 1;
		internal const int lAccrualTypeDegressive	= 3;

		internal const int lBookingIntervalYearly	= 0;
		internal const int lBookingIntervalMonthly	= 1;

		/// <summary>
		/// Marks accrual rows in tdAssetBookings; used by the inactive-flag check and the
		/// degressive-to-linear check.
		/// </summary>
		internal const int lBookingTypeAccrual		= 9;
	}

	/// <summary>
	/// Checks an accrual variant's type against its booking interval and, for degressive variants,
	/// the linked linear variant.
	/// </summary>
	public class AssetAccrualVariants_TypeIntervalValidation : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
	{
	public bool gbBaseUpdate(
			dorrador.Sys.Data.ClientInfo oClientInfo,
			dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate
		)
    {

	int		lAccrualType;
	int		lBookingInterval;
	string	sVariantName;
	
	// With an empty record ID no check runs and the save is allowed.
	if (oUpdate.sRecordID == "") return true;
	
	lAccrualType = glGetXMLTextValue(oUpdate.sXmlNewValues, "cboAccrualType", 0);
	lBookingInterval = glGetXMLTextValue(oUpdate.sXmlNewValues, "cboBookingInterval", 0);

	
	// The pool type is refused with a booking interval of 1, the value AssetUpdateConstants names
	// monthly; e.g. type 1 with interval 0 passes, type 1 with interval 1 fails.
	if (lAccrualType == AssetUpdateConstants.lAccrualTypePool && lBookingInterval == 1)
	{
		oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Validierungsfehler beim Speichern der Abschreibungsvariante." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Abschreibungstyp Pool kann nur mit dem jährlichen Buchungsintervall verwendet werden."));
		return false;
	}
	
	// Wenn der User von degressiv auf linear umstellt, muss geprüft werden ob es überhaupt
	// eine Abschreibungsvariante mit linearer Abschreibung und dem gewählten Buchungsintervall gibt
	if (lAccrualType == AssetUpdateConstants.lAccrualTypeDegressive)
	{
		// The lookup runs only when a linear variant name is supplied; an empty name lets a
		// degressive variant pass without a lookup.
		sVariantName = gsGetXMLText(oUpdate.sXmlNewValues, "txtLinearVariantName", "");
		if (!String.IsNullOrEmpty(sVariantName))
		{
			// Looks for a row with the linear type, exactly this name and the same booking
			// interval as the variant being saved; e.g. name X with interval 1 needs a linear
			// variant X with interval 1.
			if (!dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "1", "tdAssetAccrualVariants", "AccrualType=" + AssetUpdateConstants.lAccrualTypeLinear + " AND " + "AssetAccrualVariantName=" + dorrador.Sys.Data.Extensions.gs2Sql(sVariantName) + " AND " +  "BookingInterval=" + lBookingInterval, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Validierungsfehler beim Speichern der Abschreibungsvariante." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Wechsel der Abschreibungsvariante nur auf Abschreibungstyp 'Linear' zulässig."));
				return false;
			}
		}
	}
	
	return true;
	}
}

	
	// Buchungstypen
	public class AssetBookingTypes_SystemTypeValidation : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
	{
	/// <summary>
	/// Blocks edits to booking types whose original txtIsSystem value is nonzero; an empty record
	/// ID skips the check.
	/// </summary>
	public bool gbBaseUpdate(
			dorrador.Sys.Data.ClientInfo oClientInfo,
			dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate
		)
    {
	
	if (oUpdate.sRecordID == "") return true;
	
	// The system flag is read from the original values, so the flag in the submitted form has no
	// effect here.
	if (glGetXMLTextValue(oUpdate.sXmlOrigValues, "txtIsSystem", 0) != 0)
	{
		// Only these five fields are compared as text; any other field, such as the template named
		// in the message, may still change on a system type.
		if (gsGetXMLText(oUpdate.sXmlOrigValues, "txtTypeDesc", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtTypeDesc", "")		 ||
			gsGetXMLText(oUpdate.sXmlOrigValues, "txtBookingText", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtBookingText", "")		 ||
			gsGetXMLText(oUpdate.sXmlOrigValues, "cboBookingDirection", "") != gsGetXMLText(oUpdate.sXmlNewValues, "cboBookingDirection", "") ||
			gsGetXMLText(oUpdate.sXmlOrigValues, "cboIsCalcPurchase", "") != gsGetXMLText(oUpdate.sXmlNewValues, "cboIsCalcPurchase", "")  ||
			gsGetXMLText(oUpdate.sXmlOrigValues, "cboAttributionType", "") != gsGetXMLText(oUpdate.sXmlNewValues, "cboAttributionType", "")
			)
		{
			oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Validierungsfehler beim Speichern des Buchungstyps." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Buchungstyp ist ein Systemtyp und darf mit Ausnahme der Buchungsschablone nicht verändert werden."));
			return false;
		}
	}
	
	return true;
	}
}








// Anlagen
public class Assets_AccrualDataValidation : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
{
/// <summary>
/// Runs the asset checks in a fixed order. Required accounts and dates are checked on every save.
/// For an existing record it then looks up the new and original variant and the stored asset,
/// applies the optional variant limits and the inactive-flag rule, and finally the rules that
/// freeze accrual settings once accruals have been booked.
/// </summary>
public bool gbBaseUpdate(
		dorrador.Sys.Data.ClientInfo oClientInfo,
		dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate
	)
{

int				lLftAccountID;
int				lRetirementAccountID;
int				lAccrualAccountID;

DateTime		dtPurchaseDate;
DateTime		dtRetirementDate;

string			sMessage;

string			sOrigVariantName;
string			sVariantName;
Recordset		rsAccrualVariant;
Recordset		rsOrigAccrualVariant;
Recordset		rsAsset;



// All three account IDs fall back to 0 when absent, and 0 is treated as not chosen.
lLftAccountID			= glGetXMLTextValue(oUpdate.sXmlNewValues, "txtAssetAccountID", 0);
lRetirementAccountID	= glGetXMLTextValue(oUpdate.sXmlNewValues, "txtRetirementAccountID", 0);
lAccrualAccountID		= glGetXMLTextValue(oUpdate.sXmlNewValues, "txtAccrualAccountID", 0);



// These checks run before the record ID test, so they also apply when the record ID is empty.
if (lLftAccountID == 0)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein Anlagenkonto an."));
	return false;
}
if (lAccrualAccountID == 0)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein Abschreibungskonto an."));
	return false;
}
if (lRetirementAccountID == 0)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein Anlagenabgangkonto an."));
	return false;
}



dtPurchaseDate	= dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(gsGetXMLText(oUpdate.sXmlNewValues, "txtPurchaseDate", ""));
// The purchase date is required: a converted value equal to DateTime.MinValue is refused.
if (dtPurchaseDate == System.DateTime.MinValue)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Anschaffungsdatum ungültig."));
	return false;
}

dtRetirementDate	= dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(gsGetXMLText(oUpdate.sXmlNewValues, "txtRetirementDate", ""));
// A retirement date is optional; when set it may equal the purchase date but not precede it.
if (dtRetirementDate != System.DateTime.MinValue && dtRetirementDate < dtPurchaseDate)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Abgangsdatum darf nicht kleiner als das Anschaffungsdatum sein."));
	return false;
}



// From here on the stored asset is needed, so an empty ID, or one converting to 0, ends the checks
// with success.
if (oUpdate.sRecordID == "") return true;
int lRecordID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sRecordID);
if (lRecordID == 0) return true;


// Both the original and the new variant are loaded by name; if either name matches no row the save
// is refused, even when the name is unchanged.
sOrigVariantName	= gsGetXMLText(oUpdate.sXmlOrigValues, "txtAssetAccrualVariantName", "");
sVariantName		= gsGetXMLText(oUpdate.sXmlNewValues, "txtAssetAccrualVariantName", "");
rsAccrualVariant	= dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAssetAccrualVariants", "AssetAccrualVariantName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sVariantName), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
if (rsAccrualVariant.EOF){
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Abschreibungsvariante."));
	return false;
}

rsOrigAccrualVariant = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAssetAccrualVariants", "AssetAccrualVariantName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sOrigVariantName), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
if (rsOrigAccrualVariant.EOF)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Abschreibungsvariante."));
	return false;
}


// The stored asset row supplies PurchasePrice, IsVirtualPool, CurrentValue and
// AccrualVariantChangeDate below; these are the saved values, not the submitted ones.
rsAsset = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAssets", "AssetID=" + lRecordID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
if (rsAsset.EOF)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Anlage."));
	return false;
}



// Shared prefix for several messages below; the validity-period message does not use it.
sMessage = "Validierungsfehler beim Speichern der Anlage.";

// The variant limits are checked only when the general property ValidateAccrualVariants is set; it
// defaults to false.
if (dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "ValidateAccrualVariants", false, 0, 0))
{
	System.DateTime dtValidFromDate	= rsAccrualVariant["ValidFromDate"].dtValue;
	System.DateTime dtValidToDate	= rsAccrualVariant["ValidToDate"].dtValue;
	
    // && binds tighter than ||, so this fails when the purchase date is before ValidFromDate, or
    // when an end date is set and the purchase date is after it; a MinValue end date means no
    // upper limit.
    if (dtPurchaseDate < dtValidFromDate || dtValidToDate != System.DateTime.MinValue && dtPurchaseDate > dtValidToDate)
	{
		oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Anschaffungsdatum muß innerhalb der Gültigkeitsperiode der gewählten Abschreibungsvariante liegen."));
		return false;
	}
	
	// Price limits apply only to assets with a positive stored price whose IsVirtualPool value is
	// not -1, and a zero bound means no limit on that side. E.g. with bounds 1000 and 0, a price
	// of 800 fails the lower test and 5000 passes both.
	if (rsAsset["PurchasePrice"].cValue > 0 && rsAsset["IsVirtualPool"].lValue != -1)
	{
        if (rsAccrualVariant["ValidFromAmount"].cValue != 0)
		{
			if (rsAsset["PurchasePrice"].cValue < rsAccrualVariant["ValidFromAmount"].cValue)
			{
				oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Anschaffungspreis der Anlage liegt unterhalb der Anschaffungspreisgrenze in der Abschreibungsvariante. " + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Bitte wählen Sie eine andere Abschreibungsvariante für diese Anlage."));
				return false;
			}
		}
		
		if (rsAccrualVariant["ValidToAmount"].cValue != 0)
		{
			if (rsAccrualVariant["ValidToAmount"].cValue < rsAsset["PurchasePrice"].cValue)
			{
				oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Anschaffungspreis der Anlage liegt oberhalb der Anschaffungspreisgrenze in der Abschreibungsvariante. " + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Bitte wählen Sie eine andere Abschreibungsvariante für diese Anlage."));
				return false;
			}
		}
	}
}



// Only the act of setting the inactive flag is checked: the original value must be empty and the
// new one -1, so an asset that already carried a value is not rechecked.
if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(gsGetXMLText(oUpdate.sXmlOrigValues, "chkInActive", "")))
{
	if (gsGetXMLText(oUpdate.sXmlNewValues, "chkInActive", "") == "-1")
	{
		string sDBWhere = "BookingType=" + AssetUpdateConstants.lBookingTypeAccrual + " AND AssetID=" + lRecordID;
		// The period filter is the booking year followed by three single-character wildcards and
		// %, so it matches periods of the current booking year.
		sDBWhere = sDBWhere.gsClauseAnd("BookingPeriod like " + (oClientInfo.oClientProperties.dtBookingDate.Year + "___%").gs2Sql());

		// Setting the flag is refused while a book value remains, or while accrual bookings exist
		// for this asset in the booking year.
		if (rsAsset["CurrentValue"].cValue != 0 || dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "1", "tdAssetBookings", sDBWhere, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
		{
			oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Anlagegut ist noch nicht bzw. erst in diesem Jahr voll abgeschrieben worden." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Das Inaktiv-Kennzeichen kann daher nicht gesetzt werden."));
			return false;
		}
	}
}



// The remaining rules apply only once the asset has been accrued; before that, the parameters and
// the variant may still change freely.
if (!dorrador.BusinessTasks.Accounting.Assets.AssetFunctions.gbAssetAlreadyAccrualed(oClientInfo, lRecordID))
	return true;


// Compared as text from the two XML sets, so any change in table, lifetime, percentage, purchase
// date or last carrying amount is refused.
if (gsGetXMLText(oUpdate.sXmlOrigValues, "txtAssetAccrualTableID", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtAssetAccrualTableID", "") ||
	gsGetXMLText(oUpdate.sXmlOrigValues, "txtLifetime", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtLifetime", "") 			 ||
	gsGetXMLText(oUpdate.sXmlOrigValues, "txtLifetimePercental", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtLifetimePercental", "")     ||
	gsGetXMLText(oUpdate.sXmlOrigValues, "txtPurchaseDate", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtPurchaseDate", "")	 ||
	gsGetXMLText(oUpdate.sXmlOrigValues, "txtLastCarryingAmount", "") != gsGetXMLText(oUpdate.sXmlNewValues, "txtLastCarryingAmount", "")
	)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Auf diese Anlage wurde bereits abgeschrieben." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Sie können daher die Abschreibungsparameter für diese Anlage nicht mehr verändern."));
	return false;
}



// The loaded variant rows are compared, not the names, so a switch to a differently named variant
// with the same interval and type passes.
if (rsAccrualVariant["BookingInterval"].lValue != rsOrigAccrualVariant["BookingInterval"].lValue)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Auf diese Anlage wurde bereits abgeschrieben." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Sie können daher die Abschreibungsvariante für diese Anlage nicht mehr verändern."));
	return false;
}


// After accruals, the only allowed type change is from degressive to linear; every other type
// change is refused.
if (rsAccrualVariant["AccrualType"].lValue != rsOrigAccrualVariant["AccrualType"].lValue)
{
	if (rsOrigAccrualVariant["AccrualType"].lValue == AssetUpdateConstants.lAccrualTypeDegressive &&
		rsAccrualVariant["AccrualType"].lValue == AssetUpdateConstants.lAccrualTypeLinear)
	{
		// A change date still equal to dtNull means the asset has not switched before; a set date
		// means the single allowed switch is used up.
		if (rsAsset["AccrualVariantChangeDate"].dtValue == dorrador.Sys.Tools.DataTypeFunctions.dtNull)
		{
			
			// The cut-off is the start of the original variant's current booking interval, taken
			// from the client booking date. For a booking date in May of year Y it is 1 January of
			// Y when yearly and 1 May of Y when monthly. Any other interval leaves it at
			// DateTime.MinValue, so every accrual booking of the asset counts.
			System.DateTime dtChangeDateFrom = System.DateTime.MinValue;
			
			if (rsOrigAccrualVariant["BookingInterval"].lValue == AssetUpdateConstants.lBookingIntervalYearly)
				dtChangeDateFrom = new System.DateTime(oClientInfo.oClientProperties.dtBookingDate.Year, 1, 1);
			else if (rsOrigAccrualVariant["BookingInterval"].lValue == AssetUpdateConstants.lBookingIntervalMonthly)
				dtChangeDateFrom = new System.DateTime(oClientInfo.oClientProperties.dtBookingDate.Year, oClientInfo.oClientProperties.dtBookingDate.Month, 1);
				
			
			String sWhere = "AssetID=" + lRecordID; 
			sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "BookingType=" + AssetUpdateConstants.lBookingTypeAccrual);
			sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "BookingDate>=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtChangeDateFrom));
			
			// Any accrual booking on or after the cut-off blocks the switch.
			if (dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "AssetBookingID", "tdAssetBookings", sWhere, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Wechsel der Abschreibungsvariante von degressiv auf linear ist nur zulässig wenn im laufenden Buchungsintervall noch keine Abschreibungsbuchungen vorgenommen wurden."));
				return false;
			}
			else
			{
				// This write happens inside a validation and before the save itself; the save's
				// plug-ins share one transaction, so a later refusal or a failing save undoes it.
				dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdAssets", "AccrualVariantChangeDate=" + dorrador.Sys.Data.DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate), "AssetID=" + lRecordID);
				// Success after recording the switch date; that stored date is what makes a second
				// switch fail the dtNull test.
				return true;
			}
		}
		else
		{
			oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Wechsel der Abschreibungsvariante von degressiv auf linear ist nur einmal möglich."));
			return false;
		}
	}
	else
	{
		oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMessage + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Auf diese Anlage wurde bereits abgeschrieben." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Der Wechsel der Abschreibungsvariante ist nicht zulässig."));
		return false;
	}
}

return true;
}
}



/// <summary>
/// Refuses a changed asset number that already exists in tdAssets. An unchanged number is not
/// looked up, and an empty record ID skips the check.
/// </summary>
public class Assets_UniqueNumberValidation : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
{
    public bool gbBaseUpdate(
        dorrador.Sys.Data.ClientInfo oClientInfo,
        dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate
    )
    {

        if (oUpdate.sRecordID == "") return true;

        if (gsGetXMLText(oUpdate.sXmlNewValues, "txtAssetNumber", "") !=
            gsGetXMLText(oUpdate.sXmlOrigValues, "txtAssetNumber", ""))
        {

            string sAssetNumber = gsGetXMLText(oUpdate.sXmlNewValues, "txtAssetNumber", "");
            // The lookup covers all assets; e.g. renaming to a number already held by another
            // asset fails.
            if (dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "AssetID", "tdAssets", "AssetNumber=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sAssetNumber), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Validierungsfehler beim Speichern der Anlage." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Die Anlagennummer ist bereits vergeben."));
                return false;
            }
        }
        return true;
    }
}



/// <summary>
/// Checks that a variant's own validity period and price range are in order, using the same
/// open-ended conventions the asset check applies when it reads these fields back.
/// </summary>
public class AssetAccrualVariants_RangeValidation : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
{
public bool gbBaseUpdate(
		dorrador.Sys.Data.ClientInfo oClientInfo,
		dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate
	)
{

System.DateTime dtValidFromDate;
System.DateTime dtValidToDate;
decimal cAmountFrom;
decimal cAmountTo;

// As in the other variant checks, an empty record ID skips the validation.
if (oUpdate.sRecordID == "") return true;

dtValidFromDate = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(gsGetXMLText(oUpdate.sXmlNewValues, "txtValidFromDate", ""));
dtValidToDate	= dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(gsGetXMLText(oUpdate.sXmlNewValues, "txtValidToDate", ""));

// An empty end date converts to DateTime.MinValue and counts as open-ended, as in the asset check.
if (dtValidToDate != System.DateTime.MinValue && dtValidToDate < dtValidFromDate)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Validierungsfehler beim Speichern der Abschreibungsvariante." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Die Gültigkeitsdauer ist ungültig."));
	return false;
}

// E.g. from 500 to 100 fails below, from 500 to 0 passes, and equal bounds also pass.
cAmountFrom = dorrador.Sys.Tools.DataTypeFunctions.gcCCur(gsGetXMLText(oUpdate.sXmlNewValues, "txtValidFromAmount", ""));
cAmountTo	= dorrador.Sys.Tools.DataTypeFunctions.gcCCur(gsGetXMLText(oUpdate.sXmlNewValues, "txtValidToAmount", ""));

// A zero or missing upper bound means unlimited, as in the asset check.
if (cAmountTo != 0 && cAmountTo < cAmountFrom)
{
	oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Validierungsfehler beim Speichern der Abschreibungsvariante." + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "Die Anschaffungspreisspanne ist ungültig."));
	return false;
}

return true;
}
}
}
