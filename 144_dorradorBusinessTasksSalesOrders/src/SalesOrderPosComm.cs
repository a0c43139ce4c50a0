/*
 * Holds commission data for one sales order position and keeps a list of sales order positions.
 * SalesOrderPosComm stores every value in a dynamic property bag. gbSetRepresentative resets that
 * bag and hands the representative's commission group to gbSetCommissionGroup, which fills in the
 * group's base, due type and rate from the commission tables. gbCalcCommission later turns the
 * stored rates and the position's amounts into a Commission value. sXml writes the bag out as XML.
 * SalesOrderPositions wraps a lazily created collection of SalesOrderPos objects with count, add,
 * remove, clear and enumeration.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Sales.Orders
{

public class SalesOrderPosComm
{
    /// <summary>
    /// Backing store for oMember; it stays null until the property is first read.
    /// </summary>
    private dorrador.Sys.Tools.DynamicObject moDynamic ;
    
    /// <summary>
    /// Property bag that holds all commission values; the getter creates it on first use, so
    /// callers never receive null.
    /// </summary>
    public dorrador.Sys.Tools.DynamicObject oMember {
        get
        {
            if (moDynamic == null)
                moDynamic = new dorrador.Sys.Tools.DynamicObject();
            return moDynamic;
        }
    }

    /// <summary>
    /// Resets every commission field to zero or empty for the new representative, then reads that
    /// representative's CommissionGroup from tdRepresentatives. The result of gbSetCommissionGroup
    /// is passed straight back. If the representative has no group, only the reset values and the
    /// event remain.
    /// </summary>
    public bool gbSetRepresentative(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, int lRepresentativeID)
    {
        oMember.set_Prop("Representative", lRepresentativeID);
        oMember.set_Prop("CommissionBase", 0);
        oMember.set_Prop("CommissionDueType", 0);
        oMember.set_Prop("CommissionGroup", "");
        oMember.set_Prop("GroupRate", 0);
        oMember.set_Prop("IndividualRate", 0);
        oMember.set_Prop("IndividualValue", 0);
        oMember.set_Prop("CustomerPaymentRate", 0);
        oMember.set_Prop("PaymentSum", 0);
        oMember.set_Prop("PaymentCompleted", 0);
        oMember.set_Prop("GroupScale", 0);
        string sCommissionGroup  = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CommissionGroup","tdRepresentatives","RepresentativeID=" + lRepresentativeID.ToString(),"");
        return gbSetCommissionGroup(oClientInfo, oSalesOrder, oSalesPos, sCommissionGroup);
    }

    /// <summary>
    /// Looks up the group row and then tries to find a more specific rate, taking the first nonzero
    /// one in a fixed order. It raises an after event and returns false only when a handler rejects
    /// it.
    /// </summary>
    public bool gbSetCommissionGroup(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, string sCommissionGroup)
    {
        dorrador.Sys.Data.Recordset rs;
        string sCommissionGroupL;
        decimal cCommissionRate;
        bool bGroupScale;

        cCommissionRate = decimal.Zero;

        sCommissionGroupL = sCommissionGroup;

        // Group and rate are cleared first, so an empty or unknown group leaves them empty and
        // zero.
        oMember.set_Prop("CommissionGroup", "");
        oMember.set_Prop("GroupRate", 0);
        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCommissionGroupL))
        {
            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCommissionGroups","CommissionGroupName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCommissionGroupL));
            // When no group row matches, the other fields keep their earlier values and the method
            // skips to the event.
            if (!rs.EOF)
            {
                oMember.set_Prop("CommissionBase", rs.get_Fields("CommissionBase").lValue);
                oMember.set_Prop("CommissionDueType", rs.get_Fields("CommissionDueType").lValue);
                oMember.set_Prop("CommissionGroup", sCommissionGroupL);
                // The group's own rate is the default; it is replaced below only if a more
                // specific rate turns up.
                oMember.set_Prop("GroupRate", rs.get_Fields("CommissionRate").cValue);
                //' staffelgruppe setzen
                if (dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "CommissionRate", "tdCommissionGroupRates", "CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroupL)))
                {
                    //    'gibt es eine passende staffel?
                    cCommissionRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissionGroupRates", "CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroupL) + " AND Discount<="  + dorrador.Sys.Tools.DataTypeFunctions.Str(oSalesPos.oMember.get_cProp("Discount", decimal.Zero)) + " ORDER BY Discount DESC");
                    // Any scale row for the group marks it as scaled. The ORDER BY puts the
                    // highest Discount threshold at or below the position's discount first. With
                    // thresholds 0, 5 and 10 and a discount of 7, the row for 5 comes first.
                    bGroupScale = true;
                }
                else
                {
                    bGroupScale = false;
                }
                // GroupScale is stored as an integer flag, which gbCalcCommission reads to decide
                // whether to query the scale table again.
                oMember.set_Prop("GroupScale", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bGroupScale));
                // Product rates are tried only for groups without a scale: first for the order's
                // customer group, then for the '*' customer group.
                if (cCommissionRate == decimal.Zero  && !bGroupScale)
                {
                    cCommissionRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissionProducts", "CommissionGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCommissionGroupL) + " AND CustomerGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("CustomerGroup", "")) + " AND ProductID=" + oSalesPos.oMember.get_lProp("ProductID", 0).ToString());
                    if (cCommissionRate == decimal.Zero)
                        cCommissionRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissionProducts", "CommissionGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCommissionGroupL) + " AND CustomerGroup='*'  AND ProductID=" + oSalesPos.oMember.get_lProp("ProductID", 0).ToString());
                }

                // Product group rates follow, tried in order: exact customer and product group,
                // then the '*' customer group, then the '*' product group.
                if (cCommissionRate == decimal.Zero)
                    cCommissionRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissions", "CommissionGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCommissionGroupL) + " AND CustomerGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("CustomerGroup", "")) + " AND ProductGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oSalesPos.oMember.get_sProp("ProductGroup", "")));
                if (cCommissionRate == decimal.Zero)
                    cCommissionRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissions", "CommissionGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCommissionGroupL) + " AND CustomerGroup='*'  AND ProductGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oSalesPos.oMember.get_sProp("ProductGroup", "")));
                if (cCommissionRate == decimal.Zero)
                    cCommissionRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissions", "CommissionGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCommissionGroupL) + " AND CustomerGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("CustomerGroup", "")) + " AND ProductGroup='*'");
                if (cCommissionRate != decimal.Zero)
                    //'nur wenn eine Rate gefunden wurde bestehende nicht überschreiben
                    oMember.set_Prop("GroupRate", cCommissionRate);
            }
        }
        // Handlers receive the order, the position and this object, so they can change the values
        // set above.
        dorrador.Sys.Tools.DynamicObject oMemberRaise = new dorrador.Sys.Tools.DynamicObject();
        oMemberRaise.set_Prop("SalesOrder", oSalesOrder);
        oMemberRaise.set_Prop("SalesOrderPos", oSalesPos);
        oMemberRaise.set_Prop("SalesOrderPosCom", this);
        if (!dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "SetCommissionGroup", "", oMemberRaise))
            return false;

        return true;
    }

    /// <summary>
    /// Works out Commission with this priority: a fixed IndividualValue, then IndividualRate, then
    /// the group's scale or GroupRate. A before event handler can set Exit to skip all of this; the
    /// method then returns true and leaves Commission as it was.
    /// </summary>
    public bool gbCalcCommission(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos)
    {
        decimal cRate;
        dorrador.Sys.Tools.DynamicObject oMemberRaise = new dorrador.Sys.Tools.DynamicObject();
        oMemberRaise.set_Prop("SalesOrder", oSalesOrder);
        oMemberRaise.set_Prop("SalesOrderPos", oSalesPos);
        oMemberRaise.set_Prop("SalesOrderPosComm", this);
        dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosComm","CalcCommission","", oMemberRaise);
        if(oMemberRaise.get_bProp("Exit",false))
            return true;

        bool bRet = true;

        // A nonzero IndividualValue is used as the commission amount itself, with no base or
        // rounding applied.
        cRate = oMember.get_cProp("IndividualValue", decimal.Zero);
        if (cRate != decimal.Zero)
        {
            //' feste Provision der Einzelposition wird direkt zugewiesen
            oMember.set_Prop("Commission", cRate);
            return bRet;
        }
        else
        {
            cRate = oMember.get_cProp("IndividualRate", decimal.Zero);
        }

        if(cRate == decimal.Zero)
        {
            // For a scaled group, the scale is queried again with the position's current discount,
            // so a discount changed after the group was set is still taken into account.
            if(oMember.get_lProp("GroupScale", 0) != 0)
            {
                // groupscale is just a boolean whether there is a scale group
                cRate = dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissionGroupRates", "CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(oMember.get_sProp("CommissionGroup", "")) + " AND Discount<="  + dorrador.Sys.Tools.DataTypeFunctions.Str(oSalesPos.oMember.get_cProp("Discount", decimal.Zero)) + " ORDER BY Discount DESC");
            }
            else
            {
                cRate = oMember.get_cProp("GroupRate", decimal.Zero);
            }
        }

        // When no rate is found, Commission is set to 0 instead of keeping an older value.
        if(cRate == decimal.Zero)
        {
            oMember.set_Prop("Commission", 0);
            return bRet;
        }

        // CommissionBase 0 and 1 treat the rate as a percentage of InternalTurnover or
        // InternalRevenue. Bases 2 and 3 multiply it by BaseQuantity or Quantity. Any other base
        // leaves Commission unchanged. Example: a rate of 5 on a turnover of 1234.56 gives 61.728,
        // which rounds to 61.73.
        if(oMember.get_lProp("CommissionBase", 0) == 0)
        {
            oMember.set_Prop("Commission", dorrador.Sys.Tools.DataTypeFunctions.gcRound((cRate * oSalesPos.oMember.get_cProp("InternalTurnover", decimal.Zero))/new decimal(100), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundMathematic));
        }
        else if(oMember.get_lProp("CommissionBase", 0) == 1)
        {
            oMember.set_Prop("Commission", dorrador.Sys.Tools.DataTypeFunctions.gcRound((cRate * oSalesPos.oMember.get_cProp("InternalRevenue", decimal.Zero))/new decimal(100), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundMathematic));
        }
        else if (oMember.get_lProp("CommissionBase", 0) == 2)
        {
            oMember.set_Prop("Commission", dorrador.Sys.Tools.DataTypeFunctions.gcRound(cRate * oSalesPos.oMember.get_cProp("BaseQuantity", decimal.Zero), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundMathematic));
        }
        else if (oMember.get_lProp("CommissionBase", 0) == 3)
        {
            oMember.set_Prop("Commission", dorrador.Sys.Tools.DataTypeFunctions.gcRound(cRate * oSalesPos.oMember.get_cProp("Quantity", decimal.Zero), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundMathematic));
        }
        return bRet;
    }

    /// <summary>
    /// Writes each property in the bag as an element named after that property, inside a
    /// tdSalesOrderPosCommissions root, one element per line. Property names are used as tag names
    /// unchanged.
    /// </summary>
    public string sXml()
    {
        dorrador.Sys.Tools.FastString xsTemp = new dorrador.Sys.Tools.FastString();

        xsTemp.bAppend("<tdSalesOrderPosCommissions>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
        foreach (dorrador.Sys.Tools.DynamicObjectProperty oProp in oMember)
        {
            xsTemp.bAppend("<" + oProp.sName + ">");
            xsTemp.bAppend(SalesOrderTools.gsFormatVariantValue(oProp.vntValue));
            xsTemp.bAppend("</" + oProp.sName + ">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
        }

        xsTemp.bAppend("</tdSalesOrderPosCommissions>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
        return xsTemp.sString;
    }
}

/// <summary>
/// Ordered list of sales order positions whose backing collection is created on demand.
/// </summary>
public class SalesOrderPositions : System.Collections.IEnumerable
{
    /// <summary>
    /// Stays null until the first add or enumeration; bClear sets it back to null.
    /// </summary>
    private dorrador.Sys.Tools.Collection mcolPositions;
    
    [System.Runtime.CompilerServices.IndexerName("oItem")]
    public SalesOrderPos this[int lIndex]
    {
        get {
            // Indexes straight into the backing collection and casts the item to SalesOrderPos.
            return (SalesOrderPos)mcolPositions[lIndex];
        }
    }

    /// <summary>
    /// Returns 0 while nothing has been added or after bClear, without creating the collection.
    /// </summary>
    public int lCount()
    {
        if (mcolPositions == null)
            return 0;

        return mcolPositions.Count();
    }

    /// <summary>
    /// A negative lPos, or one beyond the current count, appends the position at the end. Otherwise
    /// it is inserted at lPos with an empty key. The method always returns true.
    /// </summary>
    public bool bAdd(SalesOrderPos oSalesPos, int lPos = - 1)
    {
        if (mcolPositions == null)
            mcolPositions = new dorrador.Sys.Tools.Collection();

        if (lPos < 0 || lPos > mcolPositions.Count())
            mcolPositions.Add(oSalesPos);
        else
            mcolPositions.Add(oSalesPos, "", lPos);

        return true;
    }

    /// <summary>
    /// Returns false when nothing is stored or when lIndex is greater than the count. Otherwise it
    /// removes the item and returns true.
    /// </summary>
    public bool bRemove(int lIndex)
    {
        if (mcolPositions == null)
            return false;

        if (lIndex > mcolPositions.Count())
            return false;

        mcolPositions.Remove(lIndex);
        return true;
    }

    /// <summary>
    /// Creates an empty collection when none exists, so foreach over a new or cleared list simply
    /// finds no items.
    /// </summary>
    public System.Collections.IEnumerator GetEnumerator()
    {
        if (mcolPositions == null)
            mcolPositions = new dorrador.Sys.Tools.Collection();

        return mcolPositions.GetEnumerator();
    }

    /// <summary>
    /// Drops the whole collection; the next add or enumeration starts with a fresh empty one.
    /// </summary>
    public bool bClear()
    {
        mcolPositions = null;
        return true;
    }

}

}
