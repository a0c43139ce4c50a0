/*
 * Static helpers for bills of materials. Headers live in tdComponents, and positions live in
 * tdComponentPos as a tree linked by ParentID and ordered by PosIndex. The helpers create, copy,
 * reorder and delete positions, refuse inserts that would make a bill contain itself, and allocate
 * version numbers as values of a 'Version' dimension under a system lock. Recursive walkers
 * flatten a bill into DynamicObject rows with multiplied quantities, stock figures and prices, or
 * sum weights down the tree. Queries are built as SQL text, and several operations raise SysEvents
 * so handlers can read or change the values passed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Attributes;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Base.Updates;
using dorrador.BusinessTasks.Base.Updates.General;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Manufacturing.Workprocesses;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;


namespace dorrador.BusinessTasks.Manufacturing.Components
{
    public class Functions
    {
        /// <summary>
        /// Static, so one value is shared by every caller in the process.
        /// bGetPlainComponentMembersPos appends it to the TreeLevel key of rows collected while
        /// bIsFixed is set.
        /// </summary>
        public static int mlTreeNodeCount;

        /// <summary>
        /// Creates an empty bill header for a product and returns its new ComponentID. It returns 0
        /// when the product row is missing or when the INSERT affects no row. Number, description
        /// and units are taken from the product, and the status starts at 0.
        /// </summary>
        public static int glCreateComponentFirst(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            int lComponentID = RecordID.glGetNextRecordID(oClientInfo, "tdComponents");
            // This is a tdDimensionValues ValueID from the Version dimension, not a running
            // number. It is written into the VersionID column even though the variable name says
            // component number.
            int lNewComponentNumber = lGetNewVersionID(oClientInfo);
            string sSql;

            // The product row supplies ProductNumber, Name1, Matchcode and BaseUnit. Without that
            // row the method stops here.
            Recordset oProduct = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", string.Concat("ProductID=", lProductID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (oProduct.EOF) return 0;
            string sDescriptionText = oProduct.get_Fields("Name1").sValue;
            // Name1 is kept only when it is filled and the PPS property
            // CreateComponentFirst_DescriptionText exists with a value other than "0". A missing
            // property returns the default "0", so without the property the Matchcode becomes the
            // description.
            if (string.IsNullOrEmpty(sDescriptionText) || DataMethods.gsGetDBValueCache(oClientInfo, "PropertyValue", "tdPPSGeneralProperties", "PropertyName='CreateComponentFirst_DescriptionText'", "0") == "0")
            {
                sDescriptionText = oProduct.get_Fields("Matchcode").sValue;
            }

            // Each placeholder is wrapped in dollar signs on both sides, so replacing $1$ cannot
            // hit the text of $10$ or $11$. Numbers are inserted as they are, and text values are
            // first passed through gsStr2Sql.
            sSql = "INSERT tdComponents(ComponentID,ProductID,VariantID,VersionID,ComponentNumber,DescriptionText,Status,BaseUnit,ComponentUnit,CreationUser,CreationDate) " +
                " VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)";
            sSql = StringFunctions.Replace(sSql, "$1$", lComponentID, true);
            sSql = StringFunctions.Replace(sSql, "$2$", lProductID, true);
            sSql = StringFunctions.Replace(sSql, "$3$", lVariantID, true);
            sSql = StringFunctions.Replace(sSql, "$4$", lNewComponentNumber, true);
            // The product number becomes the bill number.
            sSql = StringFunctions.Replace(sSql, "$5$", DataTools.gsStr2Sql(oProduct.get_Fields("ProductNumber").sValue), true);
            sSql = StringFunctions.Replace(sSql, "$6$", DataTools.gsStr2Sql(sDescriptionText), true);
            sSql = StringFunctions.Replace(sSql, "$7$", "0", true); //Status;
            // Base unit and component unit both start as the product's base unit, so a fresh bill
            // counts in the product's own unit.
            sSql = StringFunctions.Replace(sSql, "$8$", DataTools.gsStr2Sql(oProduct.get_Fields("BaseUnit").sValue), true);
            sSql = StringFunctions.Replace(sSql, "$9$", DataTools.gsStr2Sql(oProduct.get_Fields("BaseUnit").sValue), true);
            sSql = StringFunctions.Replace(sSql, "$10$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
            // CreationDate is the local time of this process from DateTime.Now, formatted for SQL
            // by gsDateTime2Sql.
            sSql = StringFunctions.Replace(sSql, "$11$", DataTools.gsDateTime2Sql(DateTime.Now), true);

            // Success is judged only by the row count of the INSERT. Any count above zero returns
            // the new ID.
            if (DataMethods2.glDBExecute(oClientInfo, sSql) > 0)
                return lComponentID;
            else
                return 0;

        }

        /// <summary>
        /// Create Component-Version-ChangeLog-Entry by Component-ID
        /// </summary>
        /// <param name="oClientinfo"></param>
        /// <param name="lComponentID"></param>
        /// <param name="lComponentPosID"></param>
        /// <returns></returns>
        public static bool gbWriteChangeLog(ClientInfo oClientinfo, int lComponentID, int lComponentPosID)
        {
            // With a null entity and null fields, only the ChangeUser/ChangeDate stamp on the
            // header is written, followed by the ChangeLog after-event. No history entry is
            // attempted.
            return gbWriteChangeLog(oClientinfo, null, lComponentID, lComponentPosID, null, null, null);
        }

        /// <summary>
        /// Create Component-Version-ChangeLog-Entry by Component-ID or by ComponentPosID
        /// </summary>
        /// <param name="oClientinfo"></param>
        /// <param name="sEntity"></param>
        /// <param name="lComponentID"></param>
        /// <param name="sFields">Fields in ChangeLogStructure: (1 - 2500LongDesc,2520ReferenceKey, Quantity, DescriptionText,3-2520WorkprocessOperator,4-2520DispatchType,5-2520ExternalProduction bzw. 4 - 2510ReferenceKey, Quantity, DescriptionText)</param>
        /// <returns></returns>
        public static bool gbWriteChangeLog(ClientInfo oClientinfo, string sEntity, int lComponentID, int lComponentPosID, string sFields, string sNewValues, string sOldValues)
        {
            // When only the position is known, the owning bill is found through tdComponentPos, so
            // the stamp lands on the bill that holds the position.
            if (lComponentID == 0)
                lComponentID = DataMethods.glGetDBValue(oClientinfo, "ComponentID", "tdComponentPos", "ComponentPosID=" + lComponentPosID.ToString());

            // bOK starts as whether the header stamp touched at least one row. If it touched none,
            // the history branch below is skipped and the result is false unless an event handler
            // changes it.
            bool bOK = DataMethods2.glDBUpdate(oClientinfo, "tdComponents", "ChangeUser=" + oClientinfo.oClientProperties.sCurrentUser.gs2Sql() + ",ChangeDate=" + System.DateTime.Now.gs2Sql(true), "ComponentID=" + lComponentID) > 0;
            DynamicObject oResult;

            if (bOK && !string.IsNullOrEmpty(sEntity) && !string.IsNullOrEmpty(sFields))
            {
                int lChangeLogEntityID = 0;
                string sChangeLogRecordID = string.Empty;
                string sChangeLogBaseTable = null;
                // Only two entity names map to a change-log entity: "Components" maps to 2500 on
                // tdComponents, and "ComponentPositions" maps to 2510 on tdComponentPos. Any other
                // name leaves the entity ID at 0, skips the history write, and keeps bOK from the
                // stamp.
                switch (sEntity)
                {
                    case "Components":
                        lChangeLogEntityID = 2500;
                        sChangeLogRecordID = lComponentID.ToString();
                        sChangeLogBaseTable = "tdComponents";
                        break;

                    case "ComponentPositions":
                        lChangeLogEntityID = 2510;
                        sChangeLogRecordID = lComponentPosID.ToString();
                        sChangeLogBaseTable = "tdComponentPos";
                        break;


                }
                if (lChangeLogEntityID > 0)
                {
                    // The history entry is written only when gbChangeLog returns true for that
                    // entity ID. Otherwise bOK keeps the result of the header stamp.
                    if (ChangeLogMethods.gbChangeLog(oClientinfo, lChangeLogEntityID))
                    {
                        // The old values are passed before the new values here, which is the
                        // reverse of this method's own parameter order.
                        bOK = (ChangeLogMethods.gbWriteChangeLogChange(oClientinfo,
                            sEntity,
                            sChangeLogRecordID,
                            string.Empty,
                            sFields,
                            sOldValues,
                            sNewValues,
                            oClientinfo.oClientProperties.sCurrentUser));
                        if (!bOK)
                        {
                            // A failed history write adds an error built from the base table name
                            // and makes the method's result false.
                            oClientinfo.oErrors.bAdd(BaseUpdateData.gsGetUpdateErrorMessage(oClientinfo,
                                sChangeLogBaseTable, Dictionary.gsTranslate(oClientinfo, "Eintrag in die Historie fehlgeschlagen")));
                        }
                    }
                }
            }

            // The outcome is packed into a DynamicObject, so after-event handlers see both IDs
            // together with the OK flag.
            oResult = new DynamicObject();
            oResult.set_Prop("ComponentID", lComponentID);
            oResult.set_Prop("ComponentPosID", lComponentPosID);
            oResult.set_Prop("OK", bOK);

            SysEvents.gbRaiseAfterEventObject(oClientinfo, "Components", "ChangeLog", "", oResult);

            // The result is read back from the object after the event. A handler that changes OK
            // therefore changes what the caller receives.
            return oResult.get_bProp("OK", false);
        }

        /// <summary>
        /// Computes the cost of one time entry: a time quantity chosen by the time type's flags,
        /// multiplied by the wage converted to cost per base time unit. When lResourceID is 0,
        /// lWorkProcessTimeID is a WorkProcessTimeID in tdWorkProcessTimes. Otherwise it is a
        /// WorkProcessResourceTimeID in tdWorkProcessResourceTimes, and lResourceID itself is not
        /// used in the query.
        /// </summary>
        public static decimal gcGetTimeTypeCosts(ClientInfo oClientInfo, int lWorkProcessTimeID, int lResourceID, decimal cCalcQuantity, decimal cParentQuantity, decimal cQuantity)
        {
            Recordset oTypes;
            decimal cCosts = default(decimal);

            if (lResourceID == 0)
                oTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessTimes wpt INNER JOIN tdComponentTimeTypes ctt ON wpt.TimeTypeID=ctt.ComponentTimeTypeID", "wpt.WorkProcessTimeID=" + lWorkProcessTimeID.ToString(), "", "");
            else
                oTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResourceTimes wprt INNER JOIN tdComponentTimeTypes ctt ON wprt.TimeTypeID=ctt.ComponentTimeTypeID", "wprt.WorkProcessResourceTimeID=" + lWorkProcessTimeID.ToString(), "", "");

            // Each flag that is set overwrites cCosts, so with several flags the last one tested
            // wins. The order runs IsFixedAll, IsFixedPerProcess, IsTimePerUnit, IsCalculated.
            // Example with BaseTimeValue 5, cCalcQuantity 2, cParentQuantity 3 and cQuantity 4:
            // fixed-all gives 5, per-process gives 2×3×5 = 30, and per-unit gives 2×4×5 = 40.
            if (!oTypes.EOF)
            {
                if (oTypes.get_Fields("IsFixedAll").bValue)
                    cCosts = (decimal)1.0 * oTypes.get_Fields("BaseTimeValue").cValue;

                if (oTypes.get_Fields("IsFixedPerProcess").bValue)
                    cCosts = cCalcQuantity * cParentQuantity * oTypes.get_Fields("BaseTimeValue").cValue;

                if (oTypes.get_Fields("IsTimePerUnit").bValue)
                    cCosts = cCalcQuantity * cQuantity * oTypes.get_Fields("BaseTimeValue").cValue;

                // A calculated time evaluates the TimeCalculation formula. The process quantity is
                // cCalcQuantity × cParentQuantity and the position quantity is cCalcQuantity ×
                // cQuantity. The result is then converted from BaseTimeUnit into base time.
                if (oTypes.get_Fields("IsCalculated").bValue)
                    cCosts = gcBaseTimeValue(oClientInfo, gcCalculateFormula(oClientInfo, oTypes.get_Fields("TimeCalculation").sValue, cCalcQuantity * cParentQuantity, cCalcQuantity * cQuantity),
                                                            oTypes.get_Fields("BaseTimeUnit").sValue);
            }

            // No row, or an empty WageTimeUnit, yields 0 even when a time was found. Otherwise the
            // time is multiplied by WagePerTime converted into cost per base time unit.
            if (!oTypes.EOF && oTypes.get_Fields("WageTimeUnit").sValue.bIsNotNullOrEmpty())
                return cCosts * gcBaseCostValue(oClientInfo, oTypes.get_Fields("WagePerTime").cValue, oTypes.get_Fields("WageTimeUnit").sValue);
            else
                return decimal.Zero;
        }

        /// <summary>
        /// Calculate time to Base-Time
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="cTimeValue"></param>
        /// <param name="sTimeUnit"></param>
        /// <returns></returns>
        public static decimal gcBaseTimeValue(ClientInfo oClientInfo, decimal cTimeValue, string sTimeUnit)
        {
            // Converts a time into base time using the unit's factor. Factor 1 returns the value
            // unchanged, IsDivide divides by the factor, and otherwise the value is multiplied.
            // Example with factor 60: 120 gives 2 when IsDivide is set and 7200 when it is not.
            Recordset oUnit = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdTimeUnits", "UnitName=" + sTimeUnit.gs2Sql());
            if (!oUnit.EOF)
            {
                if (oUnit.get_Fields("UnitFactor").lValue == 1)
                    return cTimeValue;
                else if (oUnit.get_Fields("IsDivide").bValue)
                    return cTimeValue / oUnit.get_Fields("UnitFactor").lValue;
                else
                    return cTimeValue * oUnit.get_Fields("UnitFactor").lValue;
            }
            else
            {
                // An unknown unit is logged, not thrown, and gives 0. A caller such as
                // gcGetTimeTypeCosts then computes a cost of 0.
                oClientInfo.LogSysEvent("TimeUnit not found:UnitName=" + sTimeUnit);
                return decimal.Zero;
            }
        }

        /// <summary>
        /// Calculate costs to Base-Costs
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="cCostValue"></param>
        /// <param name="sTimeUnit"></param>
        /// <returns></returns>
        public static decimal gcBaseCostValue(ClientInfo oClientInfo, decimal cCostValue, string sTimeUnit)
        {
            // A cost per time unit converts the opposite way to a time: IsDivide multiplies and
            // otherwise it divides. With factor 60 and IsDivide set, a wage of 10 becomes 600.
            // gcBaseTimeValue turns 120 units into 2, so time × wage stays 1200 on both sides of
            // the conversion.
            Recordset oUnit = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdTimeUnits", "UnitName=" + sTimeUnit.gs2Sql());
            if (!oUnit.EOF)
            {
                if (oUnit.get_Fields("UnitFactor").lValue == 1)
                    return cCostValue;
                else if (oUnit.get_Fields("IsDivide").bValue)
                    return cCostValue * oUnit.get_Fields("UnitFactor").lValue;
                else
                    return cCostValue / oUnit.get_Fields("UnitFactor").lValue;

            }
            else
            {
                oClientInfo.LogSysEvent("TimeUnit not found:UnitName=" + sTimeUnit);
                return decimal.Zero;
            }
        }

        /// <summary>
        /// Calculate Time by Formula
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sFormula"></param>
        /// <param name="cProcessQuantity"></param>
        /// <param name="cPosQuantity"></param>
        /// <returns></returns>
        public static decimal gcCalculateFormula(ClientInfo oClientInfo, string sFormula, decimal cProcessQuantity, decimal cPosQuantity)
        {
            //Umwandlung in UpperCase (VBFunktionen)
            sFormula = StringFunctions.UCase(sFormula);
            //Variablen einsetzen
            sFormula = StringFunctions.Replace(sFormula, "$PROZESSMENGE$", DataTypeFunctions.gsCStr(cProcessQuantity), true);
            // Together with the line above, this fills the two placeholders with the text form of
            // the process and position quantities. Upper-casing first lets the placeholders match
            // in any letter case. Example: $Prozessmenge$*2 with a process quantity of 5 becomes
            // 5*2.
            sFormula = StringFunctions.Replace(sFormula, "$POSITIONSMENGE$", DataTypeFunctions.gsCStr(cPosQuantity), true);

            //Leerzeichen entfernen
            sFormula = sFormula.Replace(" ", "");
            //Punkt durch Komma ersetzen
            sFormula = sFormula.Replace(".", ",");
            //Negative Vorzeichen umdrehen
            sFormula = sFormula.Replace("+-", "+#");
            // A minus right after another operator, or at the very start, is a sign rather than a
            // subtraction. It is changed to # so the operator splits below ignore it, and # turns
            // back into - only when a bare number remains. Example: 5--3 becomes 5-#3, splits at
            // its last minus into 5 and #3, and gives 5 - (-3) = 8.
            sFormula = sFormula.Replace("--", "-#");
            sFormula = sFormula.Replace("*-", "*#");
            sFormula = sFormula.Replace("/-", "/#");
            sFormula = sFormula.Replace("^-", "^#");
            // A leading minus is a sign too: -2*3 becomes #2*3, splits at *, and evaluates #2 as
            // -2, giving -6.
            if (sFormula.IndexOf("-") == 0)
                sFormula = "#" + sFormula.Substring(1);

            //Klammern suchen
            int lPos, lFirstPos;
            long lOpen = 0, lClose = 0;
            //Anzahl öffnender Klammern
            lPos = sFormula.IndexOf("(");
            // lFirstPos keeps the position of the first opening bracket for the bracket step
            // below. The counts of opening and closing brackets must be equal, or an error is
            // added and 0 is returned.
            lFirstPos = lPos;
            while (lPos > -1)
            {
                lOpen++;
                lPos = sFormula.IndexOf("(", lPos + 1);
            }
            //Anzahl schliessender Klammern
            lPos = sFormula.IndexOf(")");
            int lLastPos = lPos;
            while (lPos > -1)
            {
                lClose++;
                lLastPos = lPos;
                lPos = sFormula.IndexOf(")", lPos + 1);
            }
            /* Test Klammern */
            if (lOpen != lClose)
            {
                oClientInfo.oErrors.bAdd(0, "Fehler bei der Klammersetzung in der Formel:" + sFormula, "",
                                        dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return decimal.Zero;
            }

            string sA, sB, sLeft, sRight;

            //Klammern ausrechnen
            if (lFirstPos > -1)
            {
                // Counting depth finds the closing bracket that matches the first opening one, so
                // nested brackets stay inside the inner text. In (2*(3+1))+1 the inner text is
                // 2*(3+1), which is evaluated recursively.
                int lDepth = 0;
                for (lPos = lFirstPos; lPos < sFormula.Length; lPos++)
                {
                    if (sFormula[lPos] == '(')
                        lDepth++;
                    else if (sFormula[lPos] == ')' && --lDepth == 0)
                    {
                        lLastPos = lPos;
                        break;
                    }
                }
                // sA is the text strictly between the matching brackets.
                sA = sFormula.Substring(lFirstPos + 1, lLastPos - lFirstPos - 1);
                decimal cCalc = gcCalculateFormula(oClientInfo, sA, cProcessQuantity, cPosQuantity);
                // Every occurrence of the same bracketed text is replaced by its value. The whole
                // string is then evaluated again, so each pass removes one bracket group until
                // none remain.
                sA = sFormula.Replace("(" + sA + ")", cCalc.ToString());
                return gcCalculateFormula(oClientInfo, sA, cProcessQuantity, cPosQuantity);
            }

                //Addition
            else if (sFormula.IndexOf("+") > -1)
            {
                // Operators are tried in the order +, -, *, /, ^. The first one found binds
                // weakest, and both sides are evaluated recursively. Example: 2+3*4 splits at +
                // into 2 and 3*4 and gives 14.
                lPos = sFormula.IndexOf("+");
                sLeft = sFormula.Substring(0, lPos);
                sRight = sFormula.Substring(lPos + 1);
                return gcCalculateFormula(oClientInfo, sLeft, cProcessQuantity, cPosQuantity) + gcCalculateFormula(oClientInfo, sRight, cProcessQuantity, cPosQuantity);
            }
                //Subtraktion
            else if (sFormula.IndexOf("-") > -1)
            {
                // Splitting at the last minus keeps subtraction left to right: 10-4-3 becomes
                // (10-4)-3 = 3. Because + is split earlier, 10-4+3 becomes (10-4)+3 = 9.
                lPos = sFormula.LastIndexOf("-");
                sLeft = sFormula.Substring(0, lPos);
                sRight = sFormula.Substring(lPos + 1);
                return gcCalculateFormula(oClientInfo, sLeft, cProcessQuantity, cPosQuantity) - gcCalculateFormula(oClientInfo, sRight, cProcessQuantity, cPosQuantity);
            }
                //Multiplikation
            else if (sFormula.IndexOf("*") > -1)
            {
                lPos = sFormula.IndexOf("*");
                sLeft = sFormula.Substring(0, lPos);
                sRight = sFormula.Substring(lPos + 1);
                return gcCalculateFormula(oClientInfo, sLeft, cProcessQuantity, cPosQuantity) * gcCalculateFormula(oClientInfo, sRight, cProcessQuantity, cPosQuantity);

            }
                //Divion
            else if (sFormula.IndexOf("/") > -1)
            {
                // Division also splits at the last operator, so 8/4/2 becomes (8/4)/2 = 1.
                // Multiplication is split first, so 8/4*2 becomes (8/4)*2 = 4.
                lPos = sFormula.LastIndexOf("/");
                sLeft = sFormula.Substring(0, lPos);
                sRight = sFormula.Substring(lPos + 1);
                return gcCalculateFormula(oClientInfo, sLeft, cProcessQuantity, cPosQuantity) / gcCalculateFormula(oClientInfo, sRight, cProcessQuantity, cPosQuantity);

            }
                //Potenzieren
            else if (sFormula.IndexOf("^") > -1)
            {
                lPos = sFormula.IndexOf("^");
                sLeft = sFormula.Substring(0, lPos);
                sRight = sFormula.Substring(lPos + 1);
                // Math.Pow works on double, so both sides are converted from decimal and the
                // result is converted back. It therefore carries double precision.
                return Convert.ToDecimal(Math.Pow((double)gcCalculateFormula(oClientInfo, sLeft, cProcessQuantity, cPosQuantity), (double)gcCalculateFormula(oClientInfo, sRight, cProcessQuantity, cPosQuantity)));

            }
                //einfache Ziffer
            else
            {
                // No operator is left at this point. # turns back into a minus, and the text must
                // be numeric, or an error is added and 0 is returned. Because every point was
                // earlier replaced by a comma, the number reaches Convert.ToDecimal with a comma
                // as its decimal separator.
                sFormula = sFormula.Replace("#", "-");
                if (!DataTypeFunctions.IsNumeric(sFormula))
                {
                    oClientInfo.oErrors.bAdd(0, "Fehler beim berechnen der Formel:" + sFormula, "",
                                            dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return decimal.Zero;
                }
                else
                    return Convert.ToDecimal(sFormula);
            }
        }

        /// <summary>
        /// Delete position in a component tree
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentID"></param>
        /// <param name="lComponentPosID"></param>
        /// <param name="lDeleteType"></param>
        /// <returns></returns>
        public static bool gbDeleteComponentPos(ClientInfo oClientInfo, int lComponentID,
                                                    int lComponentPosID, PublicEnums.wfEnumComponentDeleteTypes lDeleteType)
        {
            // wfWithStructure removes the position together with its whole subtree. wfOnlyPosition
            // removes only the row and moves its children up one level. Any other delete type
            // changes nothing and still returns true. An exception is logged and returns false.
            Recordset oPos;
            int lParentID, lPosIndex;

            DynamicObject oTestObject = new DynamicObject();
            oTestObject.set_Prop("ComponentID", lComponentID);
            oTestObject.set_Prop("ComponentPosID", lComponentPosID);
            oTestObject.set_Prop("DeleteType", lDeleteType);
            // Handlers are raised before anything is removed, with bill, position and delete type
            // in the object.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Components", "DeleteComponentPos", "", oTestObject);

            try
            {
                switch (lDeleteType)
                {
                    case PublicEnums.wfEnumComponentDeleteTypes.wfWithStructure:
                        bDeleteComponentPos(oClientInfo, lComponentID, lComponentPosID);
                        break;

                    case PublicEnums.wfEnumComponentDeleteTypes.wfOnlyPosition:
                        // The parent has to be read before the row is deleted, because the
                        // children are moved to it and its level is renumbered afterwards.
                        lParentID = DataMethods.glGetDBValue(oClientInfo, "ParentID", "tdComponentPos", "ComponentID=" + lComponentID.ToString() +
                                                                    " AND ComponentPosID=" + lComponentPosID.ToString());

                        oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos",
                                                    "ComponentID=" + lComponentID.ToString() +
                                                    " AND ParentID=" + lComponentPosID.ToString(), "", "PosIndex");
                        // Each child is moved to the deleted row's parent but keeps its own
                        // PosIndex until the renumbering pass below.
                        while (!oPos.EOF)
                        {
                            DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos",
                                                        "ParentID=" + lParentID.ToString(),
                                                        "ComponentPosID=" + oPos.get_Fields("ComponentPosID").lValue.ToString());
                            oPos.MoveNext();
                        }
                        oPos.Close();

                        oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos",
                                                    "ComponentID=" + lComponentID.ToString() +
                                                    " AND ComponentPosID=" + lComponentPosID.ToString(),
                                                    "", "PosIndex");
                        // A type 3 position points to its own workprocess. That workprocess is
                        // deleted only when no PPS order position of type 3 still references the
                        // same ID.
                        if (oPos.get_Fields("ComponentPosTypeID").lValue == 3)
                        {
                            //Nachschlagen ob anderweitig verwendet
                            if (!DataMethods.gbDBExists(oClientInfo, "*", "tdPPSOrderPositions",
                                                       "ReferenceKeyID=" + oPos["ReferenceKeyID"].lValue.ToString() + " AND ComponentPosTypeID=3"))
                            {
                                //Arbeitsplan löschen
                                DataMethods2.glDBDelete(oClientInfo, "tdWorkprocesses",
                                            "WorkprocessID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString());
                            }
                        }
                        oPos.Close();

                        //Update ChangeLog
                        ChangeLogMethods.gbWriteChangeLogDelete(oClientInfo, "ComponentPositions", lComponentPosID.ToString(), "");

                        DataMethods2.glDBDelete(oClientInfo, "tdComponentPos",
                                                    "ComponentPosID=" + lComponentPosID.ToString());

                        //Attributwerte löschen
                        DataMethods2.glDBDelete(oClientInfo, "tdAttributeValues", "EntityID=2510 AND RecordID=" + lComponentPosID.ToString());

                        // Renumbering sorts every row under the former parent by its stored
                        // PosIndex, moved children included, and rewrites them as 1, 2, 3 and so
                        // on. Example: siblings left at 1 and 3 after deleting 2 become 1 and 2.
                        lPosIndex = 1;
                        oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos",
                                                    "ComponentID=" + lComponentID.ToString() +
                                                    " AND ParentID=" + lParentID.ToString(),
                                                    "", "PosIndex");
                        while (!oPos.EOF)
                        {
                            DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos",
                                                        "PosIndex=" + lPosIndex.ToString(),
                                                        "ComponentPosID=" + oPos.get_Fields("ComponentPosID").lValue.ToString());
                            lPosIndex = lPosIndex + 1;
                            oPos.MoveNext();
                        }
                        oPos.Close();
                        break;
                }

                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Deletes a subtree recursively. The outer call passes lParentID 0 and selects the
        /// position itself. Each recursion passes a row's ID as lParentID and selects that row's
        /// children, so descendants are deleted before their parent. Only the outer call renumbers
        /// the level that is left behind. Exceptions are logged and give false.
        /// </summary>
        public static bool bDeleteComponentPos(ClientInfo oClientInfo, int lComponentID, int lComponentPosID, int lParentID = 0)
        {
            Recordset oPos;
            string sSql;
            int lPosIndex;
            int lMyParentID = 0;

            try
            {
                if (lParentID == 0)
                    sSql = "SELECT * FROM tdComponentPos WHERE ComponentID=" + lComponentID + " AND ComponentPosID=" + lComponentPosID + " ORDER BY PosIndex";
                else
                    sSql = "SELECT * FROM tdComponentPos WHERE ComponentID=" + lComponentID + " AND ParentID=" + lParentID + " ORDER BY PosIndex";

                oPos = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                // The ParentID of the first row is kept for renumbering. In the outer call this is
                // the parent of the deleted position.
                if (!oPos.EOF) lMyParentID = oPos.get_Fields("ParentID").lValue;
                while (!oPos.EOF)
                {
                    // The child rows of the current row are removed first, before the current row
                    // itself is logged and deleted.
                    bDeleteComponentPos(oClientInfo, lComponentID, lComponentPosID, oPos.get_Fields("ComponentPosID").lValue);

                    //Update ChangeLog
                    ChangeLogMethods.gbWriteChangeLogDelete(oClientInfo, "ComponentPositions", oPos.get_Fields("ComponentPosID").sValue, "");

                    DataMethods2.glDBDelete(oClientInfo, "tdComponentPos",
                                                "ComponentPosID=" + oPos.get_Fields("ComponentPosID").lValue.ToString());
                    // As in gbDeleteComponentPos, a referenced workprocess is dropped only when no
                    // PPS order position of type 3 uses it.
                    if (oPos.get_Fields("ComponentPosTypeID").lValue == 3)
                    {
                        //Nachschlagen ob anderweitig verwendet
                        if (!DataMethods.gbDBExists(oClientInfo, "*", "tdPPSOrderPositions",
                                                   "ReferenceKeyID=" + oPos["ReferenceKeyID"].lValue.ToString() + " AND ComponentPosTypeID=3"))
                        {
                            //Arbeitsplan löschen
                            DataMethods2.glDBDelete(oClientInfo, "tdWorkprocesses",
                                        "WorkprocessID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString());
                        }
                    }
                    oPos.MoveNext();
                }

                if (lParentID == 0)
                {
                    lPosIndex = 1;
                    // Rewrites PosIndex as 1, 2, 3 and so on across the level the deleted position
                    // belonged to, in the current PosIndex order.
                    sSql = "SELECT * FROM tdComponentPos WHERE ComponentID=" + lComponentID + " AND ParentID=" + lMyParentID + " ORDER BY PosIndex";

                    oPos = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                    while (!oPos.EOF)
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos",
                                                    "PosIndex=" + lPosIndex.ToString(),
                                                    "ComponentPosID=" + oPos.get_Fields("ComponentPosID").lValue.ToString());
                        lPosIndex = lPosIndex + 1;
                        oPos.MoveNext();
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Determine stock level for a product
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="dtStockProofDate"></param>
        /// <param name="lStockProofType"></param>
        /// <returns>Planned stock level</returns>
        public static decimal gcGetProductStock(ClientInfo oClientInfo, int lProductID, int lVariantID, DateTime dtStockProofDate, int lStockProofType = 1)
        {
            // Default stock proof type is 1. No order position is excluded, and the stock of all
            // divisions is used.
            return gcGetProductStock(oClientInfo, lProductID, lVariantID, dtStockProofDate, lStockProofType, 0);
        }


        /// <summary>
        /// Determine stock level for a product
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="dtStockProofDate"></param>
        /// <param name="lStockProofType"></param>
        /// <param name="lPPSOrderPosID"></param>
        /// <returns></returns>
        public static decimal gcGetProductStock(ClientInfo oClientInfo, int lProductID, int lVariantID, DateTime dtStockProofDate, int lStockProofType, int lPPSOrderPosID)
        {
            // By default the stock is read for division 0, which stands for all divisions.
            return gcGetProductStock(oClientInfo, lProductID, lVariantID, dtStockProofDate, lStockProofType, lPPSOrderPosID, true);
        }


        /// <summary>
        /// Computes available stock by proof type. Type 0 gives 0. Types up to 4 take Stock from
        /// tdProductStockInfo, types up to 3 subtract warehouse stock without dispo, and types up
        /// to 2 subtract planned quantities due by dtStockProofDate. Type 1 additionally leaves out
        /// planning type 1. Example for type 2: stock 100, warehouse 20 and planned 30 give 50.
        /// Types above 4 read nothing and give 0.
        /// </summary>
        public static decimal gcGetProductStock(ClientInfo oClientInfo, int lProductID, int lVariantID, DateTime dtStockProofDate, int lStockProofType, int lPPSOrderPosID, bool bStockAllDivisions)
        {
            string sWhereStock = "";
            string sWhereDispo = "";
            decimal cStockAll = default(decimal);
            decimal cStockWarehouse = default(decimal);
            decimal cDispo = default(decimal);
            int lDivisionNrTmp = 0;

            try
            {
                DynamicObject oTestObject = new DynamicObject();
                oTestObject.set_Prop("ProductID", lProductID);
                oTestObject.set_Prop("VariantID", lVariantID);
                oTestObject.set_Prop("PPSOrderPosID", lPPSOrderPosID);
                oTestObject.set_Prop("StockProofDate", dtStockProofDate);
                oTestObject.set_Prop("StockProofType", lStockProofType);
                // A before-event handler can set Return to true and supply Stock. That value then
                // replaces the whole calculation, even for type 0.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ComponentsFunctions", "GetProductStock", "",
                                         oTestObject);
                if (oTestObject.get_bProp("Return", false))
                    return oTestObject.get_cProp("Stock", decimal.Zero);

                if (lStockProofType == 0) return decimal.Zero;

                if (lStockProofType <= 4)
                {
                    //Lagerstand aus tdStock (bDispo) berücksichtigen
                    if (bStockAllDivisions)
                    {
                        lDivisionNrTmp = 0;
                    }
                    else
                    {
                        lDivisionNrTmp = oClientInfo.oClientProperties.lDivisionNr;
                    }
                    // Division 0 is used when all divisions are wanted; otherwise the client's
                    // current division is used.
                    sWhereStock = sWhereStock.gsClauseAnd("DivisionNr=" + lDivisionNrTmp.ToString());
                    sWhereStock = sWhereStock.gsClauseAnd("ProductID=" + lProductID.ToString());
                    sWhereStock = sWhereStock.gsClauseAnd("VariantID=" + lVariantID.ToString());
                    cStockAll = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo",
                                                         sWhereStock);
                }
                // Subtracting the warehouse stock makes type 3 return the remaining stock, while
                // type 4 keeps the figure from tdProductStockInfo unchanged.
                if (lStockProofType <= 3)
                {
                    //Firma&Lager berücksichtigen
                    //Lagerstand komplett zum Dispodatum addieren
                    cStockWarehouse = StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID);
                }
                if (lStockProofType <= 2)
                {
                    //Geplanten Bedarf vom Lagerstand subtrahieren
                    sWhereDispo = sWhereDispo.gsClauseAnd("ProductID=" + lProductID.ToString());
                    sWhereDispo = sWhereDispo.gsClauseAnd("VariantID=" + lVariantID.ToString());
                    // Only planning with a DeliveryDate on or before the proof date counts. With
                    // an order position given, its planning rows of PlanningType 6 are excluded
                    // through the subquery.
                    sWhereDispo = sWhereDispo.gsClauseAnd("DeliveryDate<=" + DataTools.gsDateTime2Sql(dtStockProofDate));

                    //Bedarfe vom eigenen Auftrag ignorieren
                    if (lPPSOrderPosID > 0)
                        sWhereDispo = sWhereDispo.gsClauseAnd("PlanningID NOT IN (SELECT PlanningID FROM tdProductPlanning WHERE PlanningType=6 AND OrderPosID=" + lPPSOrderPosID.ToString() + ")");

                }
                //Keine Baugruppen Zugänge berücksichtigen
                if (lStockProofType == 1)
                    sWhereDispo = sWhereDispo.gsClauseAnd("PlanningType<>1");

                //Summe Bedarf & Auflagen
                if (!string.IsNullOrEmpty(sWhereDispo))
                    cDispo = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning",
                                                        sWhereDispo);
                // For types 3 and 4 the dispo clause stays empty and cDispo stays 0. The result is
                // then stock minus warehouse stock, or the plain stock.
                return cStockAll - cStockWarehouse - cDispo;
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown, so callers never get a stock figure from a
                // failed calculation.
                oClientInfo.LogSysEvent("ProductionTools.gcGetProductStock:" + ex.Message);
                throw ex; // Error Since we cant determine the stock level we cant proceed to production!
            }
        }

        //Prüfung ob aktuelles Produkt als Komponente in der neuen Stückliste verwendet wird
        //ohne Abfrage der Stücklisten untereinander nicht ausführbar
        public static bool bCheckRecursion(ClientInfo oClientInfo, int lComponentID, int lNewID)
        {
            // Returns true when product lNewID may be placed into bill lComponentID. It returns
            // false when lNewID owns that bill, or when a bill of lNewID already holds
            // lComponentID in a type 1 position's ReferenceKeyID. It also returns false when a
            // fixed type 1 reference in a bill of lNewID fails the same test recursively, or on
            // any exception.
            Recordset oPos;
            string sSql;
            bool bRes = false;

            try
            {
                if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdComponents",
                                                "ProductID=" + lNewID.ToString() + " AND ComponentID=" + lComponentID.ToString()))
                    bRes = false;
                else if (DataMethods.gbDBExists(oClientInfo, "ReferenceKeyID",
                                "tdComponentPos CP INNER JOIN tdComponents C ON CP.ComponentID=C.ComponentID",
                                "CP.ReferenceKeyID=" + lComponentID.ToString() + " AND CP.ComponentPosTypeID=1 " +
                                " AND C.ProductID=" + lNewID.ToString()))
                    bRes = false;
                else
                {
                    bRes = true;
                    // Only fixed references (ReferenceIsFixed -1) of type 1 are followed, because
                    // those point to another bill rather than to positions stored inline.
                    sSql = "SELECT C.ComponentID,CP.ReferenceKeyID,CP.ReferenceIsFixed FROM tdComponentPos CP " +
                           " INNER JOIN tdComponents C ON CP.ComponentID=C.ComponentID " +
                           "WHERE CP.ComponentPosTypeID = 1 AND CP.ReferenceIsFixed=-1 AND C.ProductID = " + lNewID.ToString();
                    oPos = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                    while (!oPos.EOF)
                    {
                        // The referenced ReferenceKeyID is passed as the next product to test, so
                        // the walk follows fixed sub-bills downward. The first failure ends the
                        // loop.
                        if (!bCheckRecursion(oClientInfo, lComponentID, oPos.get_Fields("ReferenceKeyID").lValue))
                        {
                            bRes = false;
                            break;
                        }

                        oPos.MoveNext();
                    }

                    oPos.Close();
                }
            }
            catch (Exception ex)
            {
                bRes = false;
                oClientInfo.LogSysEvent(ex.Message);

            }
            return bRes;
        }

        public static bool bCopyComponentPos2ComponentPos(ClientInfo oClientInfo, int lSrcComponentPosID, int lSrcParentID, int lDestComponentID, int lDescParentID, int lDestIndex)
        {
            // Copies one position row into another bill under lDescParentID; its children are not
            // copied. The row goes through XML into a ComponentPos, gets the new ComponentID and a
            // cleared ComponentPosID, and is saved. The new ID is then read from lComponentPosID.
            // Returns true even when the source row does not exist.
            Recordset oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos",
                                        "ComponentPosID=" + lSrcComponentPosID.ToString(), "", "");

            if (!oPos.EOF)
            {
                ComponentPos oComponentPos = new ComponentPos();
                string sTemp = DataTools.gsRecord2Xml(oPos, true);
                oComponentPos.gbInitFromXML(oClientInfo, sTemp);
                oComponentPos.oMember.set_Prop("ComponentID", lDestComponentID);
                oComponentPos.oMember.set_Prop("ComponentPosID", 0);

                // A destination index of 0 keeps the PosIndex of the source row.
                if (lDestIndex != 0) oComponentPos.oMember.set_Prop("PosIndex", lDestIndex);

                // A workprocess position gets its own copy of the workprocess, named from its
                // template and the target bill. Both the reference and the description switch to
                // the copy.
                if (oComponentPos.oMember.get_lProp("ComponentPosTypeID", 0) == 3)
                {
                    string sDescription = msGetNewWorkprocessDesc(oClientInfo, lDestComponentID, oComponentPos.oMember.get_lProp("ReferenceKeyID", 0));
                    int lNewWorkprocessID = Workprocesses.Functions.mlCopyWorkprocess(oClientInfo, oComponentPos.oMember.get_lProp("ReferenceKeyID", 0), sDescription, false);
                    oComponentPos.oMember.set_Prop("ReferenceKeyID", lNewWorkprocessID);
                    oComponentPos.oMember.set_Prop("DescriptionText", sDescription);
                }

                oComponentPos.gbSave(oClientInfo, lDestComponentID, lDescParentID, false, false);

                //Attribute neue Userattribute ab BasicVersion 2007.1
                gbCreatePositionAttributeValues(oClientInfo, oComponentPos.lComponentPosID, lSrcComponentPosID);
                // The attribute copy just above runs after gbSave because it needs the new
                // position ID. The PosSaved after-event then reports the new and source IDs of
                // bill and position.
                DynamicObject oComponentCopiedArgs = new DynamicObject();
                oComponentCopiedArgs.set_Prop("NewComponentID", lDestComponentID);
                oComponentCopiedArgs.set_Prop("NewComponentPosID", oComponentPos.lComponentPosID);
                oComponentCopiedArgs.set_Prop("SrcComponentID", oPos.get_Fields("ComponentID").lValue);
                oComponentCopiedArgs.set_Prop("SrcComponentPosID", lSrcComponentPosID);
                string loSrc = "";
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "CopyComponentPos", "PosSaved", "", oComponentCopiedArgs, ref loSrc);
            }
            oPos.Close();
            return true;
        }

        public static bool bCopyComponent2ComponentPos(ClientInfo oClientInfo, int lSrcComponentID, int lDestComponentID, int lDestPosID, int lSrcParentID=0, int lNewParentID=0)
        {
            // Copies the level of a bill under lSrcParentID and recurses into each copied row's
            // children. At the top, where lSrcParentID is 0, rows go under lDestPosID. Deeper
            // calls receive the new parent in lNewParentID. Example: source row 10 with child 11
            // and target position 500. Row 10 is saved under 500 as 900, then the call for parent
            // 10 saves 11 under 900.
            String sRecord;

            String sSql = "SELECT * FROM tdComponentPos WHERE ComponentID=" + lSrcComponentID.ToString() + " AND ParentID=" + lSrcParentID.ToString() + " ORDER BY PosIndex";
            Recordset oPos = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            while (!oPos.EOF)
            {
                ComponentPos oComponentPos = new ComponentPos();
                // The row is turned into XML and loaded into a ComponentPos, so every column of
                // the source reaches the copy. Only the bill ID and the cleared position ID
                // differ.
                sRecord = DataTools.gsRecord2Xml(oPos, true);
                oComponentPos.gbInitFromXML(oClientInfo, sRecord);
                oComponentPos.oMember.set_Prop("ComponentID", lDestComponentID);
                oComponentPos.oMember.set_Prop("ComponentPosID", 0);

                if (oComponentPos.oMember.get_lProp("ComponentPosTypeID", 0) == 3)
                {
                    string sNewWorkprocessDesc;
                    // If either the general property or the PPS property
                    // NotUseWorkProcessDescFromTemplate is set, the copied workprocess keeps the
                    // source position's description. Otherwise the name is built from the template
                    // and the target bill.
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "NotUseWorkProcessDescFromTemplate", false) || DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties", "PropertyName='NotUseWorkProcessDescFromTemplate'", false))
                        sNewWorkprocessDesc = oPos.get_Fields("DescriptionText").sValue;
                    else
                        sNewWorkprocessDesc = msGetNewWorkprocessDesc(oClientInfo, lDestComponentID, oComponentPos.oMember.get_lProp("ReferenceKeyID", 0));
                    int lNewWorkprocessID = dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.mlCopyWorkprocess(oClientInfo, oComponentPos.oMember.get_lProp("ReferenceKeyID", 0), sNewWorkprocessDesc, false);
                    oComponentPos.oMember.set_Prop("ReferenceKeyID", lNewWorkprocessID);
                    oComponentPos.oMember.set_Prop("DescriptionText", sNewWorkprocessDesc);

                }
                // Only the top call replaces the parent with lDestPosID; recursive calls keep the
                // lNewParentID they were given.
                if (lSrcParentID == 0) lNewParentID = lDestPosID;
                oComponentPos.gbSave(oClientInfo, lDestComponentID, lNewParentID, false, false);

                //Attribute neue Userattribute ab BasicVersion 2007.1
                gbCreatePositionAttributeValues(oClientInfo, oComponentPos.lComponentPosID, oPos.get_Fields("ComponentPosID").lValue);

                DynamicObject oComponentCopiedArgs = new DynamicObject();
                oComponentCopiedArgs.set_Prop("NewComponentID", lDestComponentID);
                oComponentCopiedArgs.set_Prop("NewComponentPosID", oComponentPos.lComponentPosID);
                oComponentCopiedArgs.set_Prop("SrcComponentID", lSrcComponentID);
                oComponentCopiedArgs.set_Prop("SrcComponentPosID", oPos.get_Fields("ComponentPosID").lValue);
                string loSrc = "";
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "CopyComponent", "PosSaved", "", oComponentCopiedArgs, ref loSrc);

                // The new position ID becomes the parent for the children of this source row,
                // which keeps the copied tree in the same shape.
                int lParentID = oComponentPos.lComponentPosID;
                bCopyComponent2ComponentPos(oClientInfo, lSrcComponentID, lDestComponentID, lDestPosID, 
                    oPos.get_Fields("ComponentPosID").lValue, lParentID);
                oPos.MoveNext();
            }
            oPos.Close();
            return true;
        }

        /**
        * Erzeugt nur Copy des Stücklistenkopfes. 
        * Zudem muss vorher im entsprechenden Programmteil geprüft werden, ob bereits eine Komponente 
        * für das KombElement im Status Freigabe vorhanden ist.
        * 		
        * @param	oClientInfo		 		
        * @param	lSrcComponentID		ID des Copy-Source	
        * @param	lVersionID			VersionID der neuen Stückliste
        * @param	lVariantID			VariantenID der neuen Stückliste
        * @return   lCopComID			ComponentID der neuen Stückliste
*/
        public static int lCopyComponent(ClientInfo oClientInfo, int lSrcComponentID, int lNewVersionID, int lNewVariantID = -1, int lNewProductID = 0)
        {
            // This overload copies the header together with all positions.
            return dorrador.BusinessTasks.Manufacturing.Components.Functions.lCopyComponent(oClientInfo, lSrcComponentID, lNewVersionID, lNewVariantID, lNewProductID, true);
        }

        /// <summary>
        /// Clones a bill header through Component with ComponentID 0, the given VersionID,
        /// SrcComponentID pointing back, and status 0. lNewVariantID -1 and lNewProductID 0 keep
        /// the source values. After a successful save it can copy every position and raises
        /// ComponentSaved. It returns the new ID, or 0 when the save fails.
        /// </summary>
        public static int lCopyComponent(ClientInfo oClientInfo, int lSrcComponentID, int lNewVersionID, int lNewVariantID, int lNewProductID, bool bWithPositions)
        {
            int lComponentID;

            Component oComponent = new Component();
            oComponent.gbLoad(oClientInfo, lSrcComponentID);
            oComponent.oMember.set_Prop("ComponentID", 0);
            oComponent.oMember.set_Prop("VersionID", lNewVersionID);
            oComponent.oMember.set_Prop("SrcComponentID", lSrcComponentID);
            if (lNewVariantID != -1) oComponent.oMember.set_Prop("VariantID", lNewVariantID);
            if (lNewProductID != 0) oComponent.oMember.set_Prop("ProductID", lNewProductID);
            oComponent.oMember.set_Prop("Status", 0);
            if (oComponent.gbSave(oClientInfo, false))
            {
                lComponentID = oComponent.lComponentID;
                if (bWithPositions)
                    bCopyComponent2ComponentPos(oClientInfo, lSrcComponentID, lComponentID, 0);
                DynamicObject oComponentCopiedArgs = new DynamicObject();
                oComponentCopiedArgs.set_Prop("NewComponentID", lComponentID);
                oComponentCopiedArgs.set_Prop("SrcComponentID", lSrcComponentID);
                string loSrc = "";
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "CopyComponent", "ComponentSaved", "", oComponentCopiedArgs, ref loSrc);
                
                return lComponentID;

            }
            else return 0;
        }

        /// <summary>
        /// Appends one position at the end of a level and returns its new ComponentPosID, or 0 when
        /// a check fails; errors go to oErrors. Types 1 and 2 are checked for rings and for
        /// combination products, and type 1 also gets a version of the referenced bill. Type 3
        /// without a description gets its own copy of the workprocess.
        /// </summary>
        public static int lCreatePosition(ClientInfo oClientInfo, int lComponentID, int lParentID,
                            int lTypeID, int lKeyID, int lKeyVariantID, string sNewDesc)
        {
            int lPosID = 0;
            try
            {
                // This value ends up in the IsPrintable column: -1 by default, and 0 when the
                // referenced product has HideCombinationPart set.
                int lIsRingRotating = -1;
                int lVersionID = 0;
                if (lTypeID == 1 || lTypeID == 2)//Product or Combination
                {
                    FastRecordset oRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "ProductID,VariantID", "tdComponents", "ComponentID=" + lComponentID.ToString());

                    if (oRS.EOF)
                    {
                        oClientInfo.oErrors.bAdd("Component is missing");
                        return 0;
                    }

                    // The check uses the product and variant that own this bill. Inserting an item
                    // whose structure contains this bill anywhere below it is therefore refused.
                    if (!bCheckNewPosition(oClientInfo, oRS[0].lValue, oRS[1].lValue, lKeyID, lKeyVariantID, 0))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dieses Element kann nicht eingefügt werden, da sonst eine Ringverkettung entstehen würde."));
                        return 0;
                    }
                    // Products whose type has IsCombination set cannot go into a bill at all.
                    if (DataMethods.gbDBExists(oClientInfo, "1", "tdProducts p INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID",
                                                            "pt.IsCombination<>0 AND p.ProductID=" + lKeyID.ToString()))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Artikel handelt es sich um ein Handelsset und kann daher nicht in eine Stückliste eingefügt werden."));
                        return 0;
                    }
                    if (DataMethods.gbGetDBValue(oClientInfo, "HideCombinationPart", "tdProducts", "ProductID=" + lKeyID.ToString()))
                    {
                        lIsRingRotating = 0;
                    }

                    if (lTypeID == 1)
                    {
                        // The version is chosen in this order. First the released bill of the
                        // referenced product and variant. If there is none, the highest VersionID
                        // of any bill of that product. If the product has no bill at all and the
                        // user may insert into BaseEdit_Components, a new empty bill is created by
                        // glCreateComponentFirst and its version is used.
                        lVersionID = DataMethods.glGetDBValue(oClientInfo, "VersionID", "tdComponents",
                                                                                        "ProductID=" + lKeyID.ToString() + " AND VariantID=" + lKeyVariantID.ToString() + " AND Status=" + ((int)PublicEnums.wfEnumComponentStatus.wfComponentStatusRelease).ToString());
                        if (lVersionID == 0)
                            lVersionID = DataMethods.glGetDBValue(oClientInfo, "max(VersionID)", "tdComponents",
                                                                                            "ProductID=" + lKeyID.ToString());
                        if (lVersionID == 0)
                        {
                            int lNewComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents",
                                                                                        "ProductID=" + lKeyID.ToString());
                            if (lNewComponentID == 0 && Permissions.gbCheckDataPermissionInsert(oClientInfo, "BaseEdit_Components", ""))
                            {
                                lNewComponentID = dorrador.BusinessTasks.Manufacturing.Components.Functions.glCreateComponentFirst(oClientInfo, lKeyID, lKeyVariantID);
                                if (lNewComponentID > 0)
                                    lVersionID = DataMethods.glGetDBValue(oClientInfo, "VersionID", "tdComponents",
                                                                            "ComponentID=" + lNewComponentID.ToString());
                            }
                        }
                    }
                    else
                        lVersionID = 0;
                }
                else if (lTypeID == 3)    //Workprocess
                {
                    // Without a description the workprocess is copied, and lKeyID is switched to
                    // the copy, named from the workprocess and this bill. A description supplied
                    // by the caller keeps the original workprocess ID.
                    if (string.IsNullOrEmpty(sNewDesc))
                    {
                        sNewDesc = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" + lKeyID.ToString(), "")
                            + " - " + DataMethods.gsGetDBValue(oClientInfo, "DescriptionText", "tdComponents", "ComponentID=" + lComponentID.ToString(), "");
                        lKeyID = dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.mlCopyWorkprocess(oClientInfo, lKeyID, sNewDesc, false);
                    }
                }

                //Beschreibung ermitteln
                if (string.IsNullOrEmpty(sNewDesc))
                {
                    sNewDesc = sGetDescription(oClientInfo, lTypeID, lKeyID, lKeyVariantID, lVersionID);
                }

                string sBaseUnit = null;
                int lBaseDecimals = 0;
                // Unit and decimals come from the referenced bill or product, or from fixed
                // defaults for the type.
                bGetDefaults(oClientInfo, lTypeID, lKeyID, lKeyVariantID, lVersionID, ref sBaseUnit, ref lBaseDecimals);

                // New rows are appended: the index is one more than the highest PosIndex under the
                // same parent in this bill.
                int lIndex = DataMethods.glGetDBValue(oClientInfo, "max(PosIndex)", "tdComponentPos",
                                                "ParentID=" + lParentID.ToString() + " AND ComponentID=" + lComponentID.ToString())
                                                + 1;

                // $11$, $12$ and $13$ each appear twice. Quantity and BaseQuantity therefore both
                // start at 1, BaseUnit and ComponentPosUnit share one unit, and both decimal
                // columns share one count.
                string sSql = "INSERT tdComponentPos(ComponentPosID,ComponentID,ParentID,ComponentPosTypeID,PosIndex,ReferenceKeyID," +
                              "ReferenceKeyVariantID,ReferenceKeyVersionID,ReferenceIsFixed,DescriptionText,Quantity,BaseUnit," +
                              "BaseQuantity,ComponentPosUnit,BaseDecimals,ComponentPosDecimals,ExternalProduction,IsPrintable) " +
                              "VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$11$,$12$,$13$,$13$,$14$,$15$)";
                // The key is taken from RecordID just before the INSERT, and it is the value this
                // method returns.
                lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos");
                sSql = StringFunctions.Replace(sSql, "$1$", lPosID, true);
                sSql = StringFunctions.Replace(sSql, "$2$", lComponentID, true);
                sSql = StringFunctions.Replace(sSql, "$3$", lParentID, true);
                sSql = StringFunctions.Replace(sSql, "$4$", lTypeID, true);
                sSql = StringFunctions.Replace(sSql, "$5$", lIndex, true);
                sSql = StringFunctions.Replace(sSql, "$6$", lKeyID, true);
                sSql = StringFunctions.Replace(sSql, "$7$", lKeyVariantID, true);
                sSql = StringFunctions.Replace(sSql, "$8$", lVersionID, true);
                // Component positions reference another bill as fixed (-1); all other types are not
                // fixed.
                if (lTypeID == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent)
                    sSql = StringFunctions.Replace(sSql, "$9$", -1, true);
                else
                    sSql = StringFunctions.Replace(sSql, "$9$", 0, true);
                sSql = StringFunctions.Replace(sSql, "$10$", sNewDesc.gs2Sql(255), true);
                sSql = StringFunctions.Replace(sSql, "$11$", 1, true);
                sSql = StringFunctions.Replace(sSql, "$12$", sBaseUnit.gs2Sql(), true);
                sSql = StringFunctions.Replace(sSql, "$13$", lBaseDecimals, true);
                // ExternalProduction gets the default type for this position type, using the same
                // lookup as glGetDefaultComponentExternalProductionPosType.
                sSql = StringFunctions.Replace(sSql, "$14$", DataMethods.glGetDBValue(oClientInfo, "ExternalProductionTypeID", "tdComponentPosExternalProductionTypes", "IsDefault=-1 and ComponentPosTypeID=" + lTypeID.ToString()), true);
                sSql = StringFunctions.Replace(sSql, "$15$", lIsRingRotating, true);
                DataMethods2.glDBExecute(oClientInfo, sSql);
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(ex.Message);
            }
            return lPosID;
        }



        /// <summary>
        /// Returns false when putting lProductID/lVariantID into the bill of
        /// lMainProductID/lMainVariantID would form a ring. That is the case when the two are
        /// equal, when a bill of the candidate directly holds the main product as a type 1 or 2
        /// position, or when the same is true for anything reachable below. A depth above 300
        /// counts as a ring. Example: adding B to A, where B holds C and C holds A, fails at C.
        /// </summary>
        public static bool bCheckNewPosition(ClientInfo oClientInfo, int lMainProductID, int lMainVariantID, int lProductID, int lVariantID, int lCounter = 0)
        {
            if (lCounter > 300) return false;//Recursion is't endless
            if (lProductID == lMainProductID & lMainVariantID == lVariantID) return false;
            if (DataMethods.gbDBExists(oClientInfo,
                            "tdComponents.ProductID", @"tdComponents inner join tdComponentPos on tdComponentPos.ComponentID = tdComponents.ComponentID",
                            "tdComponents.ProductID=" + lProductID.ToString() + " AND tdComponents.VariantID=" + lVariantID.ToString() +
                            " AND tdComponentPos.ReferenceKeyID=" + lMainProductID.ToString() +
                            " AND tdComponentPos.ReferenceKeyVariantID=" + lMainVariantID.ToString() +
                            " AND (ComponentPosTypeID=1 OR ComponentPosTypeID=2)"))
                return false;
            // Every product or combination referenced by the candidate's bills is tested in turn
            // as the next candidate, with the depth raised by one.
            Recordset oPos = DataMethods.grsGetDBRecordset(oClientInfo,
                            "tdComponentPos.ReferenceKeyID,tdComponentPos.ReferenceKeyVariantID",
                            "tdComponents inner join tdComponentPos on tdComponentPos.ComponentID = tdComponents.ComponentID",
                            "tdComponents.ProductID=" + lProductID.ToString() + " AND tdComponents.VariantID=" + lVariantID.ToString() +
                            " AND (ComponentPosTypeID=1 OR ComponentPosTypeID=2)", "tdComponentPos.ReferenceKeyID,tdComponentPos.ReferenceKeyVariantID");
            while (!oPos.EOF)
            {
                if (!bCheckNewPosition(oClientInfo, lMainProductID, lMainVariantID, oPos.get_Fields("ReferenceKeyID").lValue, oPos.get_Fields("ReferenceKeyVariantID").lValue, lCounter + 1))
                {
                    oPos.Close();
                    return false;
                }
                oPos.MoveNext();
            }
            oPos.Close();
            return true;
        }


        /// <summary>
        /// Builds a default description for a position by its type. The FastComponent
        /// GetDescription after-event may then replace it.
        /// </summary>
        public static string sGetDescription(ClientInfo oClientInfo, int lComponentPosTypeID, int lReferenceKeyID, int lReferenceKeyVariantID, int lVersionID)
        {
            string sNewDesc;
            switch (lComponentPosTypeID)
            {
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent:
                    // A component position takes the DescriptionText of the referenced bill with
                    // the exact product, variant and version.
                    sNewDesc = DataMethods.gsGetDBValue(oClientInfo, "DescriptionText", "tdComponents",
                                            "ProductID=" + lReferenceKeyID.ToString() +
                                            " AND VariantID=" + lReferenceKeyVariantID.ToString() +
                                            " AND VersionID=" + lVersionID.ToString());
                    break;
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial:
                    // ISNULL falls back to Matchcode only when Name1 is NULL, not when it is an
                    // empty string. A non-zero variant appends '-' and its VariantDesc.
                    sNewDesc = DataMethods.gsGetDBValue(oClientInfo, "ISNULL(Name1,Matchcode)", "tdProducts",
                                            "ProductID=" + lReferenceKeyID.ToString(), "");
                    if (lReferenceKeyVariantID != 0)
                        sNewDesc = sNewDesc + "-" + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                             "VariantID=" + lReferenceKeyVariantID.ToString(), "");
                    break;
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess:
                    sNewDesc = DataMethods.gsGetDBValue(oClientInfo, "ISNULL(Name1,WorkProcessNumber)", "tdWorkProcesses",
                                "WorkProcessID=" + lReferenceKeyID.ToString(), "");
                    break;
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosText:
                    sNewDesc = DataMethods.gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments",
                                    "DocumentID=" + lReferenceKeyID.ToString());
                    break;
                default:
                    // Other types name their entity in tdComponentPosTypes. With no entity name
                    // the description is empty; otherwise gsGetEntityDesc supplies it.
                    string sEntityName = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tdComponentPosTypes",
                                                                    string.Concat("ComponentPosTypeID=", lComponentPosTypeID.ToString()));
                    if (string.IsNullOrEmpty(sEntityName))
                    {
                        sNewDesc = "";
                    }
                    else
                        sNewDesc = Entities.gsGetEntityDesc(oClientInfo, sEntityName, lReferenceKeyID);
                    break;

            }

            DynamicObject oGetDescription = new DynamicObject();
            oGetDescription.set_Prop("ComponentPosTypeID", lComponentPosTypeID);
            oGetDescription.set_Prop("ReferenceKeyID", lReferenceKeyID);
            oGetDescription.set_Prop("ReferenceKeyVariantID", lReferenceKeyVariantID);
            oGetDescription.set_Prop("VersionID", lVersionID);
            oGetDescription.set_Prop("DescriptionText", sNewDesc);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastComponent", "GetDescription", "", oGetDescription);
            // The description read back after the event is returned, so handlers decide the final
            // text.
            sNewDesc = oGetDescription.get_sProp("DescriptionText", "");

            return sNewDesc;
        }
        
        /// <summary>
        /// Fills the unit and decimals for a new position and returns true in every case. Component
        /// positions read ComponentUnit and ComponentDecimals of the referenced bill version. When
        /// that unit equals an empty string, they fall back to the product's base unit. Materials
        /// take the product's values, workprocess and text get "Stk" with 0 decimals, and other
        /// types get "mal" with 0.
        /// </summary>
        public static bool bGetDefaults(ClientInfo oclientinfo, int lComponentPosTypeID, int lReferenceKeyID, int lReferenceKeyVariantID, int lVersionID, ref string sBaseUnit, ref int lBaseDecimals)
        {
            Recordset oPos;
            switch (lComponentPosTypeID)
            {
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent:
                    oPos = DataMethods.grsGetDBRecordset(oclientinfo, "ComponentID,ComponentDecimals,ComponentUnit", "tdComponents",
                                                "ProductID=" + lReferenceKeyID.ToString() + " AND VariantID=" + lReferenceKeyVariantID.ToString()
                                                + " AND VersionID=" + lVersionID.ToString());
                    if (!oPos.EOF)
                    {
                        sBaseUnit = oPos.get_Fields("ComponentUnit").sValue;
                        lBaseDecimals = oPos.get_Fields("ComponentDecimals").lValue;
                    }
                    if (sBaseUnit == "")
                    {
                        oPos = DataMethods.grsGetDBRecordset(oclientinfo, "BaseUnit,BaseDecimals", "tdProducts",
                                            "ProductID=" + lReferenceKeyID.ToString());
                        if (!oPos.EOF)
                        {
                            sBaseUnit = oPos.get_Fields("BaseUnit").sValue;
                            lBaseDecimals = oPos.get_Fields("BaseDecimals").lValue;
                        }
                    }
                    break;
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial:
                    oPos = DataMethods.grsGetDBRecordset(oclientinfo, "BaseUnit,BaseDecimals", "tdProducts",
                                       "ProductID=" + lReferenceKeyID.ToString());
                    if (!oPos.EOF)
                    {
                        sBaseUnit = oPos.get_Fields("BaseUnit").sValue;
                        lBaseDecimals = oPos.get_Fields("BaseDecimals").lValue;
                    }
                    break;
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess:
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosText:
                    sBaseUnit = "Stk";
                    lBaseDecimals = 0;
                    break;
                default:
                    sBaseUnit = "mal";
                    lBaseDecimals = 0;
                    break;
            }
            return true;
        }
        
        public static string sGetBaseUnitFromComponentType(ClientInfo oClientInfo, ComponentPos oCompPos)
        {
            return "";
        }

        /// <summary>
        /// Lists the bills of a product, optionally of one variant. Records are joined by $!$ and
        /// fields by $;$. Without the dimension ID, a bill with VersionID 57 and ValueDesc 3 gives
        /// 57$;$description - Version 3 - status text$;$3. With it, the first field becomes
        /// DimensionID-57 and the status and last field are left out.
        /// </summary>
        public static string sGetVersions(ClientInfo oClientInfo, int lProductID, int lVariantID = 0 , bool bWithDimensionID = false)
        {
            Recordset oComp;
            string sSql;
            string sRes = "";

            sSql = "SELECT * FROM tdComponents WHERE ProductID=" + lProductID.ToString();
            if (lVariantID != 0)
                sSql = sSql + " AND VariantID=" + lVariantID.ToString();
            oComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            while (!oComp.EOF)
            {
                // The separator is added before every record except the first.
                if (sRes.bIsNotNullOrEmpty()) sRes = sRes + "$!$";

                // The version number shown is the ValueDesc of the VersionID in tdDimensionValues,
                // read as an integer.
                int lVersionValue = DataMethods.glGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues",
                    "ValueID=" + oComp.get_Fields("VersionID").lValue.ToString());
                if (bWithDimensionID)
                {
                    int lDimensionID = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdDimensionValues",
                            "ValueID=" + oComp.get_Fields("VersionID").lValue.ToString());
                    sRes = sRes + lDimensionID.ToString() + "-" + oComp.get_Fields("VersionID").sValue + "$;$"
                            + oComp.get_Fields("DescriptionText").sValue + " - Version " + lVersionValue.ToString();
                }
                else
                {
                    sRes = sRes + oComp.get_Fields("VersionID").sValue + "$;$"
                            + oComp.get_Fields("DescriptionText").sValue + " - Version " + lVersionValue.ToString()
                            + " - " + gsGetStatusDesc(oClientInfo, oComp.get_Fields("Status").lValue) + "$;$"
                            + lVersionValue.ToString();
                }

                oComp.MoveNext();
            }
            return sRes;
        }

        /// <summary>
        /// Uses the same $!$ and $;$ format, one record VariantID$;$VariantDesc per distinct
        /// variant that has a bill and is not expired.
        /// </summary>
        public static string sGetVariants(ClientInfo oClientInfo, int lProductID)
        {
            Recordset oComp;
            string sSql;
            string sRes = "";

            sSql = "SELECT DISTINCT c.VariantID,pv.VariantDesc FROM tdComponents c INNER JOIN tdProductVariants pv " +
                   "ON c.VariantID=pv.VariantID WHERE c.ProductID=" + lProductID.ToString() + " AND pv.IsExpired=0";
            oComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            while (!oComp.EOF)
            {
                if (sRes.bIsNotNullOrEmpty()) sRes = sRes + "$!$";
                sRes = sRes + oComp.get_Fields("VariantID").sValue + "$;$" + oComp.get_Fields("VariantDesc").sValue;
                oComp.MoveNext();
            }
            return sRes;
        }

        /// <summary>
        /// Builds node text from the XML-encoded description, the quantity formatted with the
        /// position's decimals, and the XML-encoded unit, separated by spaces.
        /// </summary>
        public static string sGetComponentTreeNodeText(ClientInfo oClientinfo, int lComponentPosID)
        {
            Recordset oPos = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdComponentPos",
                                            "ComponentPosID=" + lComponentPosID.ToString());

            return XmlFunctions.gsXMLEncode(oPos.get_Fields("DescriptionText").sValue) + " " +
                DataTypeFunctions.gsFormatNumber(oPos.get_Fields("Quantity").cValue, oPos.get_Fields("ComponentPosDecimals").lValue) +
                " " + XmlFunctions.gsXMLEncode(oPos.get_Fields("ComponentPosUnit").sValue);
        }

        //liefert die neue Versions-ID einer Stückliste
        public static int lGetNewVersionID(ClientInfo oClientInfo, int lVersionID = 0)
        {
            // Returns a tdDimensionValues ValueID of the Version dimension, not the version number
            // itself. With lVersionID 0 it returns the value for 1 and creates it when missing.
            // Otherwise it returns the value one above lVersionID's ValueDesc, reusing it below
            // the current maximum and creating it at or above. Example: values 1 to 3 exist. From
            // 2 it returns the ID of 3; from 3 it creates 4.
            int lNewVersionID, lVersionDimensionID, lMaxValueDesc;
            int lVersionDimensionValueDesc;
            string sError = "";
            const int MAX_SYSLOCK_TIMEOUT = 10;

            // Allocation runs under the exclusive system lock Component_GetNewVersionID. If the
            // lock is not obtained within MAX_SYSLOCK_TIMEOUT, a translated exception is thrown
            // before anything is read.
            if (!SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive,"Component_GetNewVersionID", "*", ref sError, MAX_SYSLOCK_TIMEOUT))
            {
                throw new Exception(Dictionary.gsTranslate(oClientInfo, "Neue VersionsID konnte nicht erzeugt werden"));
            }
            
              
            try
            {
               

                lVersionDimensionID = lGetVersionDimensionID(oClientInfo);
                // ValueDesc is text. Prefixing six zeros and keeping the right six characters
                // makes the text maximum equal the numeric one, so 9 becomes 000009 and sorts
                // below 10, which becomes 000010.
                lMaxValueDesc = DataMethods.glGetDBValue(oClientInfo, "MAX(RIGHT('000000' + ValueDesc,6))", "tdDimensionValues",
                                                                "DimensionID=" + lVersionDimensionID.ToString());


                // A maximum of 0 means the dimension has no positive value yet, so value 1 is
                // created.
                if (lMaxValueDesc > 0)
                {
                    //neue Versionsnummer ermitteln
                    if (lVersionID == 0)
                    {
                        // When the largest value is 1, the dimension's ValueID is read without a
                        // ValueDesc filter and taken as the value for 1.
                        if (lMaxValueDesc > 1)
                        {
                            lNewVersionID = lGetVersionDimensionValueID(oClientInfo, 1);
                            if (lNewVersionID == 0)
                                lNewVersionID = lGetNewVersionDimensionValueID(oClientInfo, 1);
                        }
                        else
                            lNewVersionID = DataMethods.glGetDBValue(oClientInfo, "ValueID", "tdDimensionValues",
                                                            "DimensionID=" + lVersionDimensionID.ToString());
                    }
                    else
                    {
                        lVersionDimensionValueDesc = DataMethods.glGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues",
                                                        "ValueID=" + lVersionID.ToString());
                        // Below the maximum, the next value already exists and is looked up; at or
                        // above it, a new value is created.
                        if (lVersionDimensionValueDesc < lMaxValueDesc)
                            lNewVersionID = lGetVersionDimensionValueID(oClientInfo, lVersionDimensionValueDesc + 1);
                        else
                            lNewVersionID = lGetNewVersionDimensionValueID(oClientInfo, lVersionDimensionValueDesc + 1);
                    }
                }
                else
                    lNewVersionID = lGetNewVersionDimensionValueID(oClientInfo, 1);
            }
            catch(Exception exc)
            {
                // Errors are logged and replaced by a translated exception. The finally block
                // releases the lock on every path, including success.
                SysLocks.gReleaseSysLock(oClientInfo, "Component_GetNewVersionID", "*");
                oClientInfo.LogSysEvent("Exception GetNewVersionID: " + exc.Message);
                throw new Exception(Dictionary.gsTranslate(oClientInfo, "Neue VersionsID konnte nicht erzeugt werden"));
            } 
            finally
            {
                SysLocks.gReleaseSysLock(oClientInfo, "Component_GetNewVersionID", "*");
            }
            return lNewVersionID;
        }


        //Position in der Stückliste verschieben
        public static bool bSetNewIndex(ClientInfo oClientinfo, int lComponentPosID, bool bSetIndexUp)
        {
            // Swaps a position with its neighbour under the same parent. Moving up goes from
            // PosIndex n to n-1 when n is above 1. Moving down goes to n+1 when n is below the
            // level's maximum. Returns true only when both updates touch a row.
            Recordset oPos;
            string sSql;
            int lIndex;
            bool bRet = false;

            oPos = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdComponentPos", "ComponentPosID=" + lComponentPosID.ToString());
            if (!oPos.EOF)
            {
                lIndex = oPos.get_Fields("PosIndex").lValue;
                if (bSetIndexUp)
                {
                    if (lIndex > 1)
                    {
                        // The neighbour is moved first, found by its PosIndex. Example: moving the
                        // row at 3 up first sets the row at 2 to 3, then this row, by its ID, to
                        // 2. In the other order two rows would share n-1 and the neighbour update
                        // would hit both.
                        sSql = "UPDATE tdComponentPos SET PosIndex=" + lIndex.ToString() +
                                " WHERE ComponentID=" + oPos.get_Fields("ComponentID").lValue.ToString() +
                                " AND ParentID=" + oPos.get_Fields("ParentID").lValue.ToString() +
                                " AND PosIndex=" + (lIndex - 1).ToString();
                        if (DataMethods2.glDBExecute(oClientinfo, sSql) > 0)
                        {
                            sSql = "UPDATE tdComponentPos SET PosIndex=" + (lIndex - 1).ToString() +
                                    " WHERE ComponentPosID=" + lComponentPosID.ToString();
                            if (DataMethods2.glDBExecute(oClientinfo, sSql) > 0)
                                bRet = true;
                            else
                                bRet = false;
                        }
                        else
                            bRet = false;
                    }
                }
                else
                {
                    // The upper bound is the highest PosIndex in the same bill under the same
                    // parent.
                    if (lIndex < DataMethods.glGetDBValue(oClientinfo, "MAX(PosIndex)", "tdComponentPos",
                                                "ComponentID=" + oPos.get_Fields("ComponentID").lValue.ToString() +
                                                " AND ParentID=" + oPos.get_Fields("ParentID").lValue.ToString()))
                    {
                        sSql = "UPDATE tdComponentPos SET PosIndex=" + lIndex.ToString() +
                                " WHERE ComponentID=" + oPos.get_Fields("ComponentID").lValue.ToString() +
                                " AND ParentID=" + oPos.get_Fields("ParentID").lValue.ToString() +
                                " AND PosIndex=" + (lIndex + 1).ToString();
                        if (DataMethods2.glDBExecute(oClientinfo, sSql) > 0)
                        {
                            sSql = "UPDATE tdComponentPos SET PosIndex=" + (lIndex + 1).ToString() +
                                    " WHERE ComponentPosID=" + lComponentPosID.ToString();
                            if (DataMethods2.glDBExecute(oClientinfo, sSql) > 0)
                                bRet = true;
                            else
                                bRet = false;
                        }
                        else
                            bRet = false;
                    }
                }
            }
            oPos.Close();
            return bRet;
        }

        //Hilfsfunktion zum Ermitteln der Mengen einer Stückliste auf alle Ebenen hinunter.
        //lRekID muss vorher gleich dem AuftragsPositionen sein, oder bei festen Stücklisten die 
        //ComponentPosIDs der untergeordneten Baugruppen.
        public static string gsGetComponentQuantities(ClientInfo oClientInfo, int lParentID, decimal cQuantity, bool bRootCall = false, bool bIsFixed = false, int lParentPosID = 0, bool bAllTypes = false)
        {
            // A root call reads the top level of the bill whose ComponentID is lParentID. Other
            // calls read the children of the position with ID lParentID.
            Recordset oPos;
            string sSql;
            int lComponentID;
            bool bFixed;
            decimal cPosQuantity;

            if (bRootCall)
                sSql = "SELECT * FROM tdComponentPos WHERE ComponentID=" + lParentID.ToString() + " AND ParentID=0 ORDER BY PosIndex";
            else
                sSql = "SELECT * FROM tdComponentPos WHERE ParentID=" + lParentID + " ORDER BY PosIndex";
            oPos = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            while (!oPos.EOF)
            {
                // A row's quantity is multiplied by the quantity handed down from above.
                cPosQuantity = oPos.get_Fields("Quantity").cValue * cQuantity;
                bFixed = oPos.get_Fields("ReferenceIsFixed").bValue;
                if (!bFixed)
                    return gsGetComponentQuantities(oClientInfo, oPos.get_Fields("ComponentPosID").lValue, cPosQuantity, false, bIsFixed, lParentPosID, bAllTypes);
                else
                {
                    // A fixed reference is resolved to the bill of the referenced product, variant
                    // and version, and that bill is walked as a root with bIsFixed set.
                    lComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents",
                                                    "ProductID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString() +
                                                    " AND VariantID=" + oPos.get_Fields("ReferenceKeyVariantID").lValue.ToString() +
                                                    " AND VersionID=" + oPos.get_Fields("ReferenceKeyVersionID").lValue.ToString());
                    return gsGetComponentQuantities(oClientInfo, lComponentID, cPosQuantity, true, true, oPos.get_Fields("ComponentPosID").lValue, bAllTypes);
                }
            }
            oPos.Close();
            return "";
        }

        /// <summary>
        /// Returns a reference number for a position. It is empty for text, the Products entity
        /// description for components, and otherwise the entity listed for the type in
        /// tdComponentPosTypes, or empty when no entity is listed.
        /// </summary>
        public static string gsGetTypeNumber(ClientInfo oClientInfo, int lPosTypeID, int lPosRefID)
        {
            switch (lPosTypeID)
            {
                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosText:
                    return "";

                case (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent:
                    string sTableName = "Products";
                    return Entities.gsGetEntityDesc(oClientInfo, sTableName, lPosRefID, 1);

                default:
                    {
                        string sEntity = DataMethods.gsGetDBValueCache(oClientInfo, "EntityName", "tdComponentPosTypes", "ComponentPosTypeID=" + lPosTypeID.ToString());
                        if (sEntity.bIsNotNullOrEmpty())
                        {
                            return Entities.gsGetEntityDesc(oClientInfo, sEntity, lPosRefID, 1);
                        }
                        break;
                    }
            }
            return "";
        }

        //liefert ein KLASSE2 an Stücklisten-Mengen, sortiert nach den eigentlichen Bauteilen
        //Zmenge im Key, IDs für ComponentTypeID,ReferenceID, ComponentPosID in KeyParams
        public static Collection gcolGetComponentQuantities(ClientInfo oClientInfo, int lComponentID)
        {
            // This overload dissolves sub-bills by default.
            return dorrador.BusinessTasks.Manufacturing.Components.Functions.gcolGetComponentQuantities(oClientInfo, lComponentID, true);
        }

        /// <summary>
        /// Flattens the bill with the type filter set to component positions and
        /// component-as-product on, then merges entries that reference the same product. Returns
        /// null when the header is missing.
        /// </summary>
        public static Collection gcolGetComponentQuantities(ClientInfo oClientInfo, int lComponentID, bool bDisolveSubComponents)
        {
            decimal cQuantity;

            Recordset oComp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents",
                                            "ComponentID=" + lComponentID.ToString(), "", "");
            if (oComp.EOF)
            {
                return null;
            }
            else
            {
                Collection oComponentMembers = new Collection();
                Collection oOutCollection = new Collection();
                bGetPlainComponentMembersPos(oClientInfo, lComponentID, oComponentMembers, bDisolveSubComponents, true,
                    PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent, true, false, 0, "1.", decimal.One, decimal.One, decimal.One,
                    false, 0, default(DateTime), false, true);


                int lCount = oComponentMembers.Count() - 1;
                DynamicObject oPos, oPos2;
                int lPos2Count;

                // The merge walks the list backwards. Each entry absorbs earlier entries with the
                // same ReferenceKeyID, summing BaseQuantity, removing them, and counting them in
                // Counting. Example [A 2, B 1, A 3]: A 3 absorbs A 2 to give 5 with Counting 2,
                // and B stays at 1. The output is [A 5, B 1], in reverse order of the list.
                for (lCount = oComponentMembers.Count() - 1; lCount >= 0; lCount += -1)
                {
                    oPos = (DynamicObject)oComponentMembers[lCount];

                    lPos2Count = 1;
                    cQuantity = oPos.get_cProp("BaseQuantity", decimal.Zero);
                    for (int lCount2 = lCount - 1; lCount2 >= 0; lCount2 += -1)
                    {
                        oPos2 = (DynamicObject)oComponentMembers[lCount2];
                        // Only ReferenceKeyID is compared, so different variants of one product
                        // are merged into one entry.
                        if (oPos2.get_lProp("ReferenceKeyID", 0) == oPos.get_lProp("ReferenceKeyID", 0))
                        {
                            cQuantity = cQuantity + oPos2.get_cProp("BaseQuantity", decimal.Zero);
                            oComponentMembers.Remove(lCount2);
                            // Removing an earlier entry moves the current one down by one index,
                            // and lCount follows it there.
                            lCount--;
                            lPos2Count++;
                        }

                    }
                    // The surviving DynamicObject is updated in place with the sum and the count
                    // before it goes to the output.
                    oPos.set_Prop("BaseQuantity", cQuantity);
                    oPos.set_Prop("Counting", lPos2Count);
                    oOutCollection.Add(oPos);
                }
                return oOutCollection;
            }
        }



        /// <summary>
        /// Liefert ein fortlaufendes Array aller Materialien und Komponenten zu einer Komponenten-ID
        /// Es werden Unterbaugruppen und Prozesse nicht in die Liste aufgenommen
        /// Positionsdaten aus tdComponentPos , Input mit tdComponents.ComponentID
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentID"></param>
        /// <param name="cCalcQuantity"></param>
        /// <param name="lOnlyPosTypes"></param>
        /// <param name="bDisolveSubComponents"></param>
        /// <param name="bComponentAsProduct"></param>
        /// <returns></returns>
        public static Collection gcolGetPlainComponentMembers(ClientInfo oClientInfo, int lComponentID, decimal cCalcQuantity = 1.0M,
                    PublicEnums.wfEnumComponentPosTypes lOnlyPosTypes = 0, bool bDisolveSubComponents = true, bool bComponentAsProduct = false)
        {
            // This overload ignores the printable flag and keeps the given type filter and
            // dissolve setting.
            return dorrador.BusinessTasks.Manufacturing.Components.Functions.gcolGetPlainComponentMembers(oClientInfo, lComponentID, cCalcQuantity, lOnlyPosTypes, bDisolveSubComponents, bComponentAsProduct, false);
        }

        public static Collection gcolGetPlainComponentMembers(ClientInfo oClientInfo, int lComponentID, decimal cCalcQuantity,
                    PublicEnums.wfEnumComponentPosTypes lOnlyPosTypes, bool bDisolveSubComponents, bool bComponentAsProduct, bool bCheckPrintable)
        {
            // No stock proof: type 0 and DataTypeFunctions.dtNull as the date.
            return gcolGetPlainComponentMembers(oClientInfo, lComponentID, cCalcQuantity, lOnlyPosTypes, bDisolveSubComponents, bComponentAsProduct, bCheckPrintable, 0, DataTypeFunctions.dtNull);
        }

        /// <summary>
        /// Liefert ein fortlaufendes Array aller Materialien und Componenten zu einer Componenten-ID
        /// Es werden Unterbaugruppen und Prozesse nicht in die Liste aufgenommen
        /// Positionsdaten aus tdComponentPos , Input mit tdComponents.ComponentID
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentID"></param>
        /// <param name="cCalcQuantity"></param>
        /// <param name="lOnlyPosTypes"></param>
        /// <param name="bDisolveSubComponents"></param>
        /// <param name="bComponentAsProduct"></param>
        /// <param name="lStockProofType"></param>
        /// <param name="dtStockProofDate"></param>
        /// <returns>
        /// </returns>
        public static Collection gcolGetPlainComponentMembers(ClientInfo oClientInfo, int lComponentID, decimal cCalcQuantity,
                    PublicEnums.wfEnumComponentPosTypes lOnlyPosTypes, bool bDisolveSubComponents, bool bComponentAsProduct, bool bCheckPrintable,
                    int lStockProofType, DateTime dtStockProofDate)
        {
            // Special handling of externally produced sub-components is off.
            return dorrador.BusinessTasks.Manufacturing.Components.Functions.gcolGetPlainComponentMembers(oClientInfo, lComponentID, cCalcQuantity, lOnlyPosTypes, bDisolveSubComponents, bComponentAsProduct, bCheckPrintable, lStockProofType, dtStockProofDate, false);
        }

        /// <summary>
        /// Liefert ein fortlaufendes Array aller Materialien und Componenten zu einer Componenten-ID
        /// Es werden Unterbaugruppen und Prozesse nicht in die Liste aufgenommen
        /// Positionsdaten aus tdComponentPos , Input mit tdComponents.ComponentID
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentID"></param>
        /// <param name="cCalcQuantity"></param>
        /// <param name="lOnlyPosTypes"></param>
        /// <param name="bDisolveSubComponents"></param>
        /// <param name="bComponentAsProduct"></param>
        /// <param name="lStockProofType"></param>
        /// <param name="dtStockProofDate"></param>
        /// <param name="bSubExternalProduction"></param>
        /// <returns>
        /// </returns>
        public static Collection gcolGetPlainComponentMembers(ClientInfo oClientInfo, int lComponentID, decimal cCalcQuantity,
                    PublicEnums.wfEnumComponentPosTypes lOnlyPosTypes, bool bDisolveSubComponents, bool bComponentAsProduct, bool bCheckPrintable,
                    int lStockProofType, DateTime dtStockProofDate, bool bSubExternalProduction)
        {
            // Stock figures cover all divisions.
            return dorrador.BusinessTasks.Manufacturing.Components.Functions.gcolGetPlainComponentMembers(oClientInfo, lComponentID, cCalcQuantity, lOnlyPosTypes, bDisolveSubComponents, bComponentAsProduct, bCheckPrintable, lStockProofType, dtStockProofDate, bSubExternalProduction, true);
        }

        /// <summary>
        /// Liefert ein fortlaufendes Array aller Materialien und Componenten zu einer Componenten-ID
        /// Es werden Unterbaugruppen und Prozesse nicht in die Liste aufgenommen
        /// Positionsdaten aus tdComponentPos , Input mit tdComponents.ComponentID
        /// </summary>
        /// <returns>
        /// </returns>
        public static Collection gcolGetPlainComponentMembers(ClientInfo oClientInfo, int lComponentID, decimal cCalcQuantity,
                    PublicEnums.wfEnumComponentPosTypes lOnlyPosTypes, bool bDisolveSubComponents, bool bComponentAsProduct, bool bCheckPrintable,
                    int lStockProofType, DateTime dtStockProofDate, bool bSubExternalProduction, bool bStockAllDivisions)
        {
            // Returns null when the header is missing. Otherwise returns the flat list from the
            // root level, starting with parent quantities 1 and level prefix "1.".
            Collection oComponentMembers = new Collection();
            Recordset oComp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" + lComponentID.ToString());
            if (oComp.EOF) return null;

            bGetPlainComponentMembersPos(oClientInfo, lComponentID, oComponentMembers, bDisolveSubComponents, bComponentAsProduct, lOnlyPosTypes, true, false, 0, "1.", decimal.One, decimal.One, cCalcQuantity, bCheckPrintable, lStockProofType, dtStockProofDate, bSubExternalProduction, bStockAllDivisions);
            return oComponentMembers;
        }

        /// <summary>
        /// Get default externalproductiontyppos of the selected typepos
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentPosTypeID"></param>
        /// <returns></returns>
        public static int glGetDefaultComponentExternalProductionPosType(ClientInfo oClientInfo, int lComponentPosTypeID)
        {
            // This is the same default lookup that lCreatePosition uses for its ExternalProduction
            // column.
            return DataMethods.glGetDBValue(oClientInfo, "ExternalProductionTypeID", "tdComponentPosExternalProductionTypes", "IsDefault=-1 AND ComponentPosTypeID=" + lComponentPosTypeID.ToString());
        }

        /// <summary>
        /// Gewicht einer Baugruppe berechnen, Beachtung der Einheit des Produktgewichts
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentID"></param>
        /// <param name="bUpdateComponentProduct"></param>
        /// <param name="bCalculateSubComponent"></param>
        /// <param name="bUpdateSubComponentProduct"></param>
        /// <returns></returns>
        public static decimal gcCalculateWeight(ClientInfo oClientInfo, int lComponentID, bool bUpdateComponentProduct, bool bCalculateSubComponent, bool bUpdateSubComponentProduct)
        {
            // cCalculateWeight returns kilograms. The result is converted to the product's
            // WeightUnit for the optional product update, then to the bill's WeightUnit for
            // ComponentWeight. The last conversion made is returned. Exceptions are logged, and
            // the value reached so far is returned.
            decimal cWeight;
            decimal cWeightReturn = default(decimal);
            decimal cWeightMain = default(decimal);
            try
            {
                cWeight = cCalculateWeight(oClientInfo, lComponentID, bUpdateComponentProduct, bCalculateSubComponent, bUpdateSubComponentProduct, decimal.One, true);

                int lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdComponents", "ComponentID=" + lComponentID.ToString());

                Recordset oComponent = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" + lProductID.ToString());
                if (!oComponent.EOF)
                {
                    cWeightMain = WeightUnits.gcConvertKgToUnit(oClientInfo, cWeight, oComponent.get_Fields("WeightUnit").sValue);
                    cWeightReturn = cWeightMain;
                }
                else
                {
                    cWeightReturn = cWeight;
                }

                if (bUpdateComponentProduct)
                {
                    // A product update that touches no row is only logged.
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "ProductWeight=" + DataTypeFunctions.Str(cWeightMain),
                                            "ProductID=" + lProductID.ToString()) == 0)
                        oClientInfo.LogSysEvent("wfComponents.Functions.gcCalculateComponent:Could'nt update ProductWeight ProductID:" + lProductID.ToString());
                }

                Recordset cComponent = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" + lComponentID.ToString());
                if (!cComponent.EOF)
                {
                    cWeightMain = WeightUnits.gcConvertKgToUnit(oClientInfo, cWeight, cComponent.get_Fields("WeightUnit").sValue);
                    cWeightReturn = cWeightMain;
                }

                if (DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "ComponentWeight=" + DataTypeFunctions.Str(cWeightMain),
                                            "ComponentID=" + lComponentID.ToString()) == 0)
                    oClientInfo.LogSysEvent("wfComponents.Functions.gcCalculateComponent:Could'nt update ComponentWeight ComponentID:" + lComponentID.ToString());
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("wfComponents.Functions.gcCalculateComponent:" + ex.Message);
            }
            return cWeightReturn;
        }

        private static decimal cCalculateWeight(ClientInfo oClientInfo, int lParentID, bool bUpdateComponentProduct, bool bCalculateSubComponent, bool bUpdateSubComponentProduct, decimal cParentQuantity, bool bRootCall)
        {
            // Sums kilograms for one level and everything below it, scaled by cParentQuantity. A
            // root call reads the top level of bill lParentID; other calls read the children of
            // position lParentID. Exceptions are logged and give 0.
            Recordset oPos;
            int lComponentID = 0;
            bool bIsFixed;
            decimal cWeight;
            cWeight = default(decimal);
            decimal cWeightReturn = default(decimal);
            decimal cWeightMain = default(decimal);
            decimal cSubWeight = default(decimal);
            try
            {
                if (bRootCall)
                    oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentID="
                                                        + lParentID.ToString() + " AND ParentID =0 ORDER BY PosIndex");
                else
                    oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ParentID="
                                                        + lParentID.ToString() + " ORDER BY PosIndex");
                while (!oPos.EOF)
                {
                    bIsFixed = oPos.get_Fields("ReferenceIsFixed").bValue;
                    int lProductID;
                    if (oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent ||
                        oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial)
                    {
                        lProductID = oPos.get_Fields("ReferenceKeyID").lValue;
                        // Materials, and also components when sub-bills are not calculated, count
                        // with their product weight: ProductWeight × BaseQuantity × parent
                        // quantity, converted to kilograms. Example: 0.5 kg × 4 × 2 = 4 kg.
                        if (oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial
                             || !bCalculateSubComponent)
                        {
                            Recordset oComponent = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts",
                                                        "ProductID=" + lProductID.ToString());

                            if (!oComponent.EOF)
                            {
                                cWeight = oComponent.get_Fields("ProductWeight").cValue * oPos.get_Fields("BaseQuantity").cValue * cParentQuantity;
                                cWeightReturn = WeightUnits.gcConvertToKg(oClientInfo, cWeight, oComponent.get_Fields("WeightUnit").sValue);
                            }
                            cWeightMain = cWeightMain + cWeightReturn;
                        }
                    }

                    // Non-fixed rows carry their subtree inline, so their children are summed with
                    // this row's base quantity multiplied into the parent quantity.
                    if (!bIsFixed)
                    {
                        if (bCalculateSubComponent || oPos.get_Fields("ComponentPosTypeID").lValue !=
                                    (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent)
                            cWeightMain = cWeightMain + cCalculateWeight(oClientInfo, oPos.get_Fields("ComponentPosID").lValue,
                                                    bUpdateComponentProduct, bCalculateSubComponent, bUpdateSubComponentProduct,
                                                    oPos.get_Fields("BaseQuantity").cValue * cParentQuantity, false);
                    }
                    else
                    {
                        if (bCalculateSubComponent || oPos.get_Fields("ComponentPosTypeID").lValue !=
                                    (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent)
                        {
                            lComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents",
                                                        "ProductID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString() +
                                                        " AND VariantID=" + oPos.get_Fields("ReferenceKeyVariantID").lValue.ToString() +
                                                        " AND VersionID=" + oPos.get_Fields("ReferenceKeyVersionID").lValue.ToString());
                            cSubWeight = default(decimal);
                            // Only referenced products whose product type has IsResourceList set
                            // are followed into their own bill. For all others the sub-weight
                            // stays 0.
                            if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProducts p INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID",
                                                       "pt.IsResourceList=0 AND p.ProductID=@ProductID", new QueryParams("ProductID", oPos.get_Fields("ReferenceKeyID").lValue)))
                                lComponentID = 0;
                            if (lComponentID > 0)
                            {

                                // The sub-bill is weighed for one unit and scaled by this row's
                                // quantities below.
                                cSubWeight = cCalculateWeight(oClientInfo, lComponentID,
                                                    bUpdateComponentProduct, bCalculateSubComponent, bUpdateSubComponentProduct,
                                                    decimal.One, true);
                            }
                        }
                        // With bUpdateSubComponentProduct, the per-unit weight is written back to
                        // the referenced product and to its bill, each converted to its own
                        // WeightUnit.
                        if (bUpdateSubComponentProduct && cSubWeight > decimal.Zero)
                        {
                            lProductID = oPos.get_Fields("ReferenceKeyID").lValue;
                            Recordset oComponent = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts",
                                                        "ProductID=" + lProductID.ToString());
                            if (!oComponent.EOF)
                                cWeight = WeightUnits.gcConvertKgToUnit(oClientInfo, cSubWeight,
                                                                        oComponent.get_Fields("WeightUnit").sValue);
                            if (DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "ProductWeight=" + DataTypeFunctions.Str(cWeight),
                                                    "ProductID=" + lProductID.ToString()) == 0)
                                oClientInfo.LogSysEvent("wfComponents.Functions.cCalculateComponent:Could'nt update ProductWeight ProductID:" + lProductID.ToString());

                            Recordset cComponent = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents",
                                                        "ComponentID=" + lComponentID.ToString());
                            if (!cComponent.EOF)
                                cWeight = WeightUnits.gcConvertKgToUnit(oClientInfo, cSubWeight,
                                                                        cComponent.get_Fields("WeightUnit").sValue);
                            if (DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "ComponentWeight=" + DataTypeFunctions.Str(cWeight),
                                                    "ComponentID=" + lComponentID.ToString()) == 0)
                                oClientInfo.LogSysEvent("wfComponents.Functions.cCalculateComponent:Could'nt update ComponentWeight ComponentID:" + lComponentID.ToString());
                        }
                        cWeightMain = cWeightMain + (cSubWeight * oPos.get_Fields("BaseQuantity").cValue * cParentQuantity);
                    }
                    oPos.MoveNext();
                }
                return cWeightMain;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("wfComponents.Functions.cCalculateComponent:" + ex.Message);
            }
            return decimal.Zero;
        }

        private static bool bGetPlainComponentMembersPos(ClientInfo oClientInfo, int lParentID, Collection colMembers,
            bool bDisolveSubComponents = true, bool bComponentAsProduct = false, PublicEnums.wfEnumComponentPosTypes lOnlyPosTypes = 0,
            bool bRootCall = false, bool bIsFixed = false, int lParentPosID = 0, string sParentLevel = "1.",
            decimal cParentQuantity = 1m, decimal cParentBaseQuantity=1m, decimal cCalcQuantity = 1m, bool bCheckPrintable = true, int lStockProofType = 0, 
            DateTime dtStockProofDate = default(DateTime), bool bSubExternalProduction = false, bool bStockAllDivisions = true)
        {
            // Appends one DynamicObject per selected position to colMembers, depth first in
            // PosIndex order, each row before its subtree. Quantities multiply down the path, and
            // Level numbers the path for display starting from sParentLevel. A root call reads the
            // top level of bill lParentID; other calls read the children of position lParentID.
            Recordset oPos;
            DynamicObject oClassNew;
            int lPosCounter = 1;
            if (bRootCall)
                oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentID="
                                                        + lParentID.ToString() + " AND ParentID=0 ORDER BY PosIndex");
            else
                oPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ParentID="
                                                        + lParentID.ToString() + " ORDER BY PosIndex");
            if (!oPos.EOF)
            {
                int lComponentID = oPos.get_Fields("ComponentID").lValue;
                // The PPSVariantMatching flag of the bill's product is cached per bill in the
                // session cache, so it is read from the database once per bill and session.
                if (!oClientInfo.oSessionCache.gbExistsValue("Components", "Functions", "ComponentVariantMatching_" + lComponentID.ToString()))
                {
                    int lComponentVariantMatching = DataMethods.glGetDBValue(oClientInfo, "p.PPSVariantMatching",
                                                                   "tdComponents c INNER JOIN tdProducts p ON p.ProductID=c.ProductID",
                                                                   "c.ComponentID=" + lComponentID.ToString());
                    oClientInfo.oSessionCache.gbSetValue("Components", "Functions", "ComponentVariantMatching_" + lComponentID.ToString(), lComponentVariantMatching);
                }
                bool bVariantMatching = oClientInfo.oSessionCache.glGetValue("Components", "Functions", "ComponentVariantMatching_" + lComponentID.ToString(), 0) != 0;
                while (!oPos.EOF)
                {
                    int lIsFixed = oPos.get_Fields("ReferenceIsFixed").lValue;
                    bool lIsQuantityFixed = oPos.get_Fields("IsQuantityFixed").bValue;
                    decimal cMyParentQuantity;
                    decimal cMyBaseParentQuantity;

                    // Rows with IsQuantityFixed ignore the quantity handed down, so they and their
                    // subtree start again from 1.
                    if (lIsQuantityFixed)
                    {
                        cMyParentQuantity = decimal.One;
                        cMyBaseParentQuantity = decimal.One;
                    }
                    else
                    {
                        cMyParentQuantity = cParentQuantity;
                        cMyBaseParentQuantity = cParentBaseQuantity;
                    }

                    bool bIgnorePosForCreatingList = false;
                    // With bSubExternalProduction, component rows with ExternalProduction 10 or 3
                    // can be marked by general properties, whose defaults are true for 10 and
                    // false for 3. A marked row is listed but its subtree is skipped.
                    if (bSubExternalProduction)
                    {
                        if (oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent)
                        {
                            if (oPos.get_Fields("ExternalProduction").lValue == 10)
                            {
                                bIgnorePosForCreatingList = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ExternalProduction10_ComponentHandlingFlag", true);
                            }
                            else if (oPos.get_Fields("ExternalProduction").lValue == 3)
                            {
                                bIgnorePosForCreatingList = GeneralProperties.gbGetGeneralProperty(oClientInfo, "External_ComponentHandlingFlag", false);
                            }

                        }
                    }

                    // The expression comes down to: printability is not checked, or the row is
                    // printable. A row that passes is listed when the type filter is 0 or equals
                    // its type, or when it is a fixed component kept whole because sub-bills are
                    // not dissolved and component-as-product is set. A row marked above is also
                    // listed.
                    bool bDoCreatingList = !bCheckPrintable || oPos.get_Fields("IsPrintable").bValue || !bCheckPrintable;
                    if (bDoCreatingList)
                        bDoCreatingList = ((lOnlyPosTypes == 0 || lOnlyPosTypes == (PublicEnums.wfEnumComponentPosTypes)oPos.get_Fields("ComponentPosTypeID").lValue)
                                                || (lIsFixed != 0 & !bDisolveSubComponents & !(bComponentAsProduct == false) & oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent)) || bIgnorePosForCreatingList;

                    if (bDoCreatingList)
                    {
                        oClassNew = new DynamicObject();

                        // Example: a Quantity of 2 under a parent quantity of 3, with
                        // cCalcQuantity 10, gives Quantity 6 and CalcQuantity 60.
                        oClassNew.set_Prop("Quantity", oPos.get_Fields("Quantity").cValue * cMyParentQuantity);
                        oClassNew.set_Prop("BaseQuantity", oPos.get_Fields("BaseQuantity").cValue * cMyBaseParentQuantity);
                        oClassNew.set_Prop("BaseUnit", oPos.get_Fields("BaseUnit").sValue);
                        oClassNew.set_Prop("CalcQuantity", oPos.get_Fields("Quantity").cValue * cMyParentQuantity * cCalcQuantity);
                        oClassNew.set_Prop("CalcBaseQuantity", oPos.get_Fields("BaseQuantity").cValue * cMyBaseParentQuantity * cCalcQuantity);
                        oClassNew.set_Prop("ComponentPosID", oPos.get_Fields("ComponentPosID").lValue);
                        oClassNew.set_Prop("ReferenceKeyID", oPos.get_Fields("ReferenceKeyID").lValue);
                        oClassNew.set_Prop("ReferenceKeyVersionID", oPos.get_Fields("ReferenceKeyVersionID").lValue);
                        int lReferenceKeyVariantID = oPos.get_Fields("ReferenceKeyVariantID").lValue;
                        // The variant is recomputed from the bill's own variant through
                        // glGetVariantID when all of these hold: variant matching is on, the
                        // position type has variants, and the referenced product has mandatory
                        // dimensions. Errors are logged and the stored variant is kept.
                        if (lReferenceKeyVariantID > 0)
                        {
                            if (bVariantMatching && DataMethods.gbDBExists(oClientInfo, "*", "tdComponentPosTypes", "HasVariants<>0 AND ComponentPosTypeID=" +
                                                                         oPos.get_Fields("ComponentPosTypeID").lValue.ToString()))
                            {
                                if (DataMethods.gbDBExists(oClientInfo, "*", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID",
                                                            "d.Mandetory=-1 AND pd.ProductID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString()))
                                {
                                    int lComponentVariantTmp = DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdComponents",
                                                                                                "ComponentID=" + lComponentID.ToString());
                                    if (lComponentVariantTmp > 0)
                                    {
                                        try
                                        {
                                            int lNewReferenceVariantID = glGetVariantID(oClientInfo, lComponentVariantTmp, oPos.get_Fields("ReferenceKeyID").lValue, lReferenceKeyVariantID);
                                            if (lNewReferenceVariantID > 0)
                                            {
                                                lReferenceKeyVariantID = lNewReferenceVariantID;
                                            }
                                        }
                                        catch (Exception exE)
                                        {
                                            oClientInfo.LogSysEvent(exE.ToString(), dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                                        }
                                    }
                                }
                            }
                        }
                        oClassNew.set_Prop("ReferenceKeyVariantID", lReferenceKeyVariantID);
                        oClassNew.set_Prop("ReferenceIsFixed", lIsFixed);
                        oClassNew.set_Prop("PosIndex", oPos.get_Fields("PosIndex").lValue);
                        oClassNew.set_Prop("ParentID", oPos.get_Fields("ParentID").lValue);
                        oClassNew.set_Prop("Entity", DataMethods.gsGetDBValueCache(oClientInfo, "EntityName", "tdComponentPosTypes",
                                                                            "ComponentPosTypeID=" + oPos.get_Fields("ComponentPosTypeID").lValue.ToString()));
                        // Type 4 rows use their description as reference number.
                        if (oPos.get_Fields("ComponentPosTypeID").lValue == 4)
                            oClassNew.set_Prop("ReferenceNumber", oPos.get_Fields("DescriptionText").sValue);
                        else
                            oClassNew.set_Prop("ReferenceNumber", gsGetTypeNumber(oClientInfo, oPos.get_Fields("ComponentPosTypeID").lValue, oPos.get_Fields("ReferenceKeyID").lValue));
                        oClassNew.set_Prop("DescriptionText", oPos.get_Fields("DescriptionText").sValue);
                        oClassNew.set_Prop("ComponentPosDecimals", oPos.get_Fields("ComponentPosDecimals").lValue);
                        oClassNew.set_Prop("ComponentPosTypeID", oPos.get_Fields("ComponentPosTypeID").lValue);
                        // &nbsp; is an HTML non-breaking space. Example: the second listed row at
                        // root level gets "1.2&nbsp;", and its children use the prefix "1.2.".
                        oClassNew.set_Prop("Level", sParentLevel + lPosCounter.ToString() + "&nbsp;");
                        oClassNew.set_Prop("ExternalProduction", oPos.get_Fields("ExternalProduction").lValue);
                        oClassNew.set_Prop("ComponentPosTypeID", oPos.get_Fields("ComponentPosTypeID").lValue);


                        if (oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent ||
                            oPos.get_Fields("ComponentPosTypeID").lValue == (int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial)
                        {
                            // Three stock figures are given per product: with the caller's proof
                            // type, with type 3, and with type 1.
                            oClassNew.set_Prop("StockProofQuantity", gcGetProductStock(oClientInfo,
                                                                            oPos.get_Fields("ReferenceKeyID").lValue, lReferenceKeyVariantID, dtStockProofDate, lStockProofType, 0, bStockAllDivisions));
                            oClassNew.set_Prop("StockQuantity", gcGetProductStock(oClientInfo, oPos.get_Fields("ReferenceKeyID").lValue, lReferenceKeyVariantID, dtStockProofDate, 3, 0, bStockAllDivisions));
                            oClassNew.set_Prop("DispoQuantity", gcGetProductStock(oClientInfo, oPos.get_Fields("ReferenceKeyID").lValue, lReferenceKeyVariantID, dtStockProofDate, 1, 0, bStockAllDivisions));
                            oClassNew.set_Prop("ComponentPosUnit", oPos.get_Fields("ComponentPosUnit").sValue);
                            oClassNew.set_Prop("Name1", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString()));
                            oClassNew.set_Prop("Name2", DataMethods.gsGetDBValue(oClientInfo, "Name2", "tdProducts", "ProductID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString()));
                            oClassNew.set_Prop("EANNumber", DataMethods.gsGetDBValue(oClientInfo, "EANNumber", "tdProducts", "ProductID=" + oPos.get_Fields("ReferenceKeyID").lValue.ToString()));

                            //Preis aus Produktstock zusätzlich mitliefern.
                            bool bDivisionDependency = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID="
                              + oPos.get_Item("ReferenceKeyID").lValue.ToString());
                            // Prices come from tdProductStockInfo of the client's division when
                            // the product has DivisionDependency, otherwise from division 0.
                            int lDivisionNr;
                            if (bDivisionDependency) lDivisionNr = oClientInfo.oClientProperties.lDivisionNr; else lDivisionNr = 0;
                            oClassNew.set_Prop("LastPurchasePrice", DataMethods.gcGetDBValue(oClientInfo, "LastPurchasePrice", "tdProductStockInfo", "ProductID=" +
                              oPos.get_Fields("ReferenceKeyID").lValue.ToString() + " AND DivisionNr=" + lDivisionNr.ToString()));

                            oClassNew.set_Prop("CalcPurchasePrice", DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=" +
                              oPos.get_Fields("ReferenceKeyID").lValue.ToString() + " AND DivisionNr=" + lDivisionNr.ToString()));
                            oClassNew.set_Prop("IsStock", DataMethods.gbGetDBValue(oClientInfo, "IsStock",
                              "tdProducts p INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID",
                              "p.ProductID=" + oPos.get_Item("ReferenceKeyID").lValue.ToString()));

                            // Sums BaseQuantity over rows of the same bill with the same type,
                            // product and variant. When the product occurs more than once the sum
                            // exceeds this row's value, and it is converted to the position unit
                            // for SumCalcQuantity.
                            decimal cSumBaseQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseQuantity)", "tdComponentPos",
                    "ComponentID=" + oPos.get_Item("ComponentID").cValue.ToString() +
                       " AND ComponentPosTypeID=" + oPos.get_Item("ComponentPosTypeID").lValue.ToString() +
                       " AND ReferenceKeyID=" + oPos.get_Item("ReferenceKeyID").lValue.ToString() +
                       " AND ReferenceKeyVariantID=" + lReferenceKeyVariantID.ToString());

                            if (cSumBaseQuantity > oPos.get_Item("BaseQuantity").cValue)
                            {
                                decimal cSumQuantity = default(decimal);
                                ProductUnit.gbConvertToTargetUnit(oClientInfo, cSumBaseQuantity, oPos.get_Item("ComponentPosUnit").sValue,
                                        oPos.get_Item("ReferenceKeyID").lValue, ref cSumQuantity);

                                oClassNew.set_Prop("SumCalcQuantity", cSumQuantity * cMyParentQuantity * cCalcQuantity);
                            }
                            else
                            {
                                oClassNew.set_Prop("SumCalcQuantity", oPos.get_Item("Quantity").cValue * cMyParentQuantity * cCalcQuantity);
                            }
                            oClassNew.set_Prop("SumCalcBaseQuantity", cSumBaseQuantity * cMyBaseParentQuantity * cCalcQuantity);
                        }
                        else
                        {
                            // Other types get empty stock and name fields and "mal" as unit, the
                            // same fallback unit bGetDefaults uses.
                            oClassNew.set_Prop("StockProofQuantity", 0);
                            oClassNew.set_Prop("StockQuantity", "");
                            oClassNew.set_Prop("DispoQuantity", "");
                            oClassNew.set_Prop("ComponentPosUnit", "mal");
                            oClassNew.set_Prop("Name1", "");
                            oClassNew.set_Prop("Name2", "");
                            oClassNew.set_Prop("EANNumber", "");
                        }
                        // TreeLevel is ComponentID-ComponentPosID. When bIsFixed is set, the
                        // parent position and mlTreeNodeCount are appended.
                        oClassNew.set_Prop("TreeLevel", oPos.get_Fields("ComponentID").sValue + "-" + oPos.get_Fields("ComponentPosID").sValue);
                        if (bIsFixed)
                            oClassNew.set_Prop("TreeLevel", oClassNew.get_sProp("TreeLevel", "") + "-"
                                                    + lParentPosID.ToString() + "-" + mlTreeNodeCount.ToString());


                        colMembers.Add(oClassNew);
                    }
                    if (!bIgnorePosForCreatingList)
                    {
                        if (oPos.get_Fields("ComponentPosTypeID").lValue == 1)
                        {
                            // A ReferenceIsFixed of 0 or more means the sub-structure is stored
                            // inline under this row. -1 means a reference to another bill, which
                            // is followed as a root only when sub-bills are dissolved.
                            if (lIsFixed >= 0)
                                bGetPlainComponentMembersPos(oClientInfo, oPos.get_Fields("ComponentPosID").lValue, colMembers, bDisolveSubComponents,
                                  bComponentAsProduct, lOnlyPosTypes, false, bIsFixed, lParentPosID,
                                  sParentLevel + DataTypeFunctions.gsCStr(lPosCounter) + ".",
                                  oPos.get_Fields("Quantity").cValue * cMyParentQuantity, oPos.get_Fields("BaseQuantity").cValue * cMyBaseParentQuantity, cCalcQuantity, bCheckPrintable, lStockProofType, dtStockProofDate, bSubExternalProduction, bStockAllDivisions);
                            else if (bDisolveSubComponents)
                            {
                                // The referenced bill is found by the product, variant and version
                                // of the reference.
                                int lComponentIDTmp = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" +
                                  oPos.get_Fields("ReferenceKeyID").lValue.ToString() + " AND VariantID=" + oPos.get_Fields("ReferenceKeyVariantID").lValue.ToString() + " AND VersionID=" + oPos.get_Fields("ReferenceKeyVersionID").lValue.ToString());
                                bGetPlainComponentMembersPos(oClientInfo, lComponentIDTmp, colMembers, bDisolveSubComponents,
                                  bComponentAsProduct, lOnlyPosTypes, true, bIsFixed, lParentPosID,
                                  sParentLevel + DataTypeFunctions.gsCStr(lPosCounter) + ".", oPos.get_Fields("Quantity").cValue * cMyParentQuantity,
                                  oPos.get_Fields("BaseQuantity").cValue * cMyBaseParentQuantity, cCalcQuantity, bCheckPrintable, lStockProofType, dtStockProofDate, bSubExternalProduction, bStockAllDivisions);
                            }
                        }
                        else
                            bGetPlainComponentMembersPos(oClientInfo, oPos.get_Fields("ComponentPosID").lValue, colMembers, bDisolveSubComponents,
                                  bComponentAsProduct, lOnlyPosTypes, false, bIsFixed, lParentPosID,
                                  sParentLevel + DataTypeFunctions.gsCStr(lPosCounter) + ".",
                                  oPos.get_Fields("Quantity").cValue * cMyParentQuantity, oPos.get_Fields("BaseQuantity").cValue * cMyBaseParentQuantity, cCalcQuantity, bCheckPrintable, lStockProofType, dtStockProofDate, bSubExternalProduction, bStockAllDivisions);
                    }
                    // The counter advances for every row that passes the printable test, including
                    // rows dropped by the type filter, so level numbers can skip values.
                    if (!bCheckPrintable || oPos.get_Fields("IsPrintable").bValue || !bCheckPrintable)
                        lPosCounter++;
                    oPos.MoveNext();
                }
            }
            return true;
        }

        public static string gsGetStatusDesc(ClientInfo oClientInfo, int lStatus)
        {
            // Returns a translated label for the status; an unknown status gives an empty string.
            switch (lStatus)
            {
                case (int)PublicEnums.wfEnumComponentStatus.wfComponentStatusDevelopment:
                    return Dictionary.gsTranslate(oClientInfo, "in Entwicklung");

                case (int)PublicEnums.wfEnumComponentStatus.wfComponentStatusRelease:
                    return Dictionary.gsTranslate(oClientInfo, "freigegeben");

                case (int)PublicEnums.wfEnumComponentStatus.wfComponentStatusObsolete:
                    return Dictionary.gsTranslate(oClientInfo, "ausgelaufen");

                case (int)PublicEnums.wfEnumComponentStatus.wfComponentStatusBlock:
                    return Dictionary.gsTranslate(oClientInfo, "gesperrt");

                case (int)PublicEnums.wfEnumComponentStatus.wfComponentStatusListOfParts:
                    return Dictionary.gsTranslate(oClientInfo, "Beistellliste");

                default:
                    return "";
            }
        }

        /// <summary>
        /// Unlike glGetReleasedComponent, this matches product and variant exactly and also accepts
        /// a released bill that has no positions.
        /// </summary>
        [Obsolete("glGetReleaseComponent is deprecated, please use glGetReleasedComponent instead.")]
        public static int glGetReleaseComponent(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            // Use glGetReleasedComponent instead.
            return DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents",
              "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() +
              " AND Status=" + ((int)PublicEnums.wfEnumComponentStatus.wfComponentStatusRelease).ToString());
        }


        /// <summary>
        /// Liefert die Produktive ComponentID  für das angegebene Produkt und optional einer VariantenID
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <returns>ComponentID</returns>
        /// <remarks></remarks>
        public static int glGetReleasedComponent(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            // Lookup order: first a released bill with at least one position for the product and
            // variant. If variant matching applies, then a released bill with positions for any
            // variant of the product. Finally any released bill of the product. Variant matching
            // applies when lVariantID is 0, when the product has PPSVariantMatching, or when
            // gbGetMainVariantInfo succeeds and reports no standard main variant.
            QueryParams oParam = new QueryParams("ProductID", lProductID);
            oParam.AddParamInt("VariantID", lVariantID);
            int lNewComponentID = DataMethods.glGetDBValuePQ(oClientInfo, "c.ComponentID",
                                                             "tdComponents c INNER JOIN tdComponentPos p ON p.ComponentID=c.ComponentID",
                                                             "c.Status=" + ((int)PublicEnums.wfEnumComponentStatus.wfComponentStatusRelease).ToString() +
                                                             " AND c.ProductID=@ProductID AND c.VariantID=@VariantID", oParam);
            if (lNewComponentID == 0)
            {

                bool bVariantMatching = lVariantID == 0 || DataMethods.gbGetDBValuePQ(oClientInfo, "PPSVariantMatching",
                                                                "tdProducts", "ProductID=@ProductID", oParam);
                if (!bVariantMatching)
                {
                    bool bMainStandardVariantID = false;
                    if (StockProductInfo.gbGetMainVariantInfo(oClientInfo, lProductID, ref bMainStandardVariantID))
                    {
                        bVariantMatching = !bMainStandardVariantID;
                    }
                }

                if (bVariantMatching)

                {
                    lNewComponentID = DataMethods.glGetDBValuePQ(oClientInfo, "c.ComponentID", "tdComponents c INNER JOIN tdComponentPos p ON p.ComponentID=c.ComponentID",
                                                        "c.Status=" + ((int)PublicEnums.wfEnumComponentStatus.wfComponentStatusRelease).ToString() +
                                                        " AND c.ProductID=@ProductID", oParam);
                    if (lNewComponentID == 0)
                    {
                        lNewComponentID = DataMethods.glGetDBValuePQ(oClientInfo, "ComponentID", "tdComponents",
                    "Status=" + ((int)PublicEnums.wfEnumComponentStatus.wfComponentStatusRelease).ToString() +
                    " AND ProductID=@ProductID", oParam);
                    }
                }
            }
            return lNewComponentID;
        }

        /// <summary>
        /// Cached lookup of IsExternalProduction for an external production type, converted to
        /// bool.
        /// </summary>
        public static bool gbIsExternalProduction(ClientInfo oClientInfo, int lExternalTypeID)
        {
            return DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oClientInfo, "IsExternalProduction",
                "tdComponentPosExternalProductionTypes", "ExternalProductionTypeID=" + lExternalTypeID.ToString()));
        }

        /// <summary>
        /// Replace aktuelle Version gegen die neuerstellte Version
        /// Wird benötigt für das Anlegen einer neuen Version für ein Produkt das als Komp verwendet wird (Artikelstamm)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <returns></returns>
        public static bool gbReplaceCurrentVersion(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            string sWhere;
            FastRecordset oRS;
            int lComponentID, lVersionID;
            // Points every fixed component reference to this product and variant at the version of
            // its released bill. Returns false when there is no released bill, after the
            // before-event has already been raised.
            DynamicObject oTestObject = new DynamicObject();
            oTestObject.set_Prop("ProductID", lProductID);
            oTestObject.set_Prop("VariantID", lVariantID);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Components", "ReplaceCurrentVersion", "", oTestObject);
            oRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "ComponentID,VersionID", "tdComponents",
                                                   "ProductID=" + lProductID.ToString() + " AND VariantID=" +
                                                   lVariantID.ToString() + " AND Status=" +
                                                   ((int)PublicEnums.wfEnumComponentStatus.
                                                         wfComponentStatusRelease).ToString());
            if (oRS.EOF) return false;
            lComponentID = oRS[0].lValue;
            lVersionID = oRS[1].lValue;
            sWhere = "ComponentPosTypeID=" +
                             ((int)PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent).ToString()
                             + " AND ReferenceIsFixed=-1 "
                             + " AND ReferenceKeyID=" + lProductID.ToString() +
                             " AND ReferenceKeyVariantID=" + lVariantID.ToString();
            // Every bill that references the product and variant as a fixed component is updated
            // in one statement.
            DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos",
                                    "ReferenceKeyVersionID=" + lVersionID.ToString(), sWhere);

            oTestObject.set_Prop("ComponentID", lComponentID);
            oTestObject.set_Prop("VersionID", lVersionID);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "Components", "ReplaceCurrentVersion", "", oTestObject);
            return true;
        }


        public static bool gbCreatePositionAttributeValues(ClientInfo oClientInfo, int lComponentPosID)
        {
            // Without a source position, the values come from the referenced product.
            return gbCreatePositionAttributeValues(oClientInfo, lComponentPosID, 0);
        }

        /// <summary>
        /// Copy anwenderspezifische Attribute von der Quelle zur Zielposition, wenn die Quelle eine Position ist
        /// und nur wenn es sich bei der Position um einen Lagerartikel handelt
        /// Bildet einen Aufruf, wenn die Quelle ein Artikel ist, zu gbCreatePositionAttributeValues(oClientInfo, lComponentPosID, lSourceComponentPosID)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentPosID">Zielposition</param>
        /// <param name="lSourceComponentPosID">Was angegeben wenn die Quelle eine Komponentenposition ist</param>
        /// <returns></returns>
        public static bool gbCreatePositionAttributeValues(ClientInfo oClientInfo, int lComponentPosID, int lSourceComponentPosID)
        {
            // Copies non-empty user attribute values into position lComponentPosID under entity
            // 2510. Without a source, only position types with StockCheck set are handled, and
            // only attributes targeted at both products (2000) and positions take values from the
            // referenced product. With a source, every position attribute is copied from it.
            // Returns true in every case.
            Recordset oRS;
            if (lSourceComponentPosID == 0)
            {
                if (!DataMethods.gbDBExists(oClientInfo, "*",
                    "tdComponentPosTypes cpt INNER JOIN tdComponentPos cp ON cpt.ComponentPosTypeID=cp.ComponentPosTypeID",
                    "cpt.StockCheck<>0 AND cp.ComponentPosID=" + lComponentPosID.ToString())) return true;
                int lProductID = DataMethods.glGetDBValue(oClientInfo, "ReferenceKeyID", "tdComponentPos",
                                        "ComponentPosID=" + lComponentPosID.ToString());
                if (lProductID == 0) return true;
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "AttributeName", "tdAttributes",
                    "AttributeName IN (SELECT at1.AttributeName FROM tdAttributeTargets at1 INNER JOIN tdAttributeTargets at2 " +
                    "ON at1.AttributeName=at2.AttributeName AND " +
                                   "at1.AttributeEntity=2000 AND " +
                                   "at2.AttributeEntity=2510)");
                while (!oRS.EOF)
                {
                    // Each attribute is a column Attr_<name> in tdAttributeValues, keyed by
                    // EntityID and RecordID.
                    string sValue = DataMethods.gsGetDBValue(oClientInfo, "Attr_" + oRS.get_Item("AttributeName").sValue, "tdAttributeValues",
                        "EntityID=2000 AND RecordID=" + lProductID.ToString());
                    if (!string.IsNullOrEmpty(sValue))
                    {
                        AttributeFields.gbSetAttributeValue(oClientInfo, 2510,
                                lComponentPosID, oRS.get_Item("AttributeName").sValue, sValue);
                    }
                    oRS.MoveNext();
                }
            }
            else
            {
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "a.AttributeName", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName",
                    "at.AttributeEntity=2510");
                while (!oRS.EOF)
                {
                    string sValue = DataMethods.gsGetDBValue(oClientInfo, "Attr_" + oRS.get_Item("AttributeName").sValue, "tdAttributeValues",
                        "EntityID=2510 AND RecordID=" + lSourceComponentPosID.ToString());
                    if (!string.IsNullOrEmpty(sValue))
                    {
                        AttributeFields.gbSetAttributeValue(oClientInfo, 2510,
                                lComponentPosID, oRS.get_Item("AttributeName").sValue, sValue);
                    }
                    oRS.MoveNext();
                }
            }
            return true;
        }

        public static bool gbCreateComponentAttributeValues(ClientInfo oClientInfo, int lComponentID)
        {
            return gbCreateComponentAttributeValues(oClientInfo, lComponentID, 0);
        }

        public static bool gbCreateComponentAttributeValues(ClientInfo oClientInfo, int lComponentID, int lSrcComponentID)
        {
            Recordset oRS;
            // Follows the same pattern for bill headers under entity 2500: values come from the
            // bill's product when lSrcComponentID is 0, otherwise from the source bill. Returns
            // true in every case.
            int lProductID = 0;
            if (lSrcComponentID == 0)
            {
                lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdComponents",
                                        "ComponentID=" + lComponentID.ToString());
                if (lProductID == 0) return true;
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "AttributeName", "tdAttributes",
                    "AttributeName IN (SELECT at1.AttributeName FROM tdAttributeTargets at1 INNER JOIN tdAttributeTargets at2 " +
                    "ON at1.AttributeName=at2.AttributeName AND " +
                                   "at1.AttributeEntity=2000 AND " +
                                   "at2.AttributeEntity=2500)");
            }
            else
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "a.AttributeName", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName",
                    "at.AttributeEntity=2500");
            while (!oRS.EOF)
            {
                string sValue;
                if (lSrcComponentID == 0)
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "Attr_" + oRS.get_Item("AttributeName").sValue, "tdAttributeValues",
                        "EntityID=2000 AND RecordID=" + lProductID.ToString());
                else
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "Attr_" + oRS.get_Item("AttributeName").sValue, "tdAttributeValues",
                        "EntityID=2500 AND RecordID=" + lSrcComponentID.ToString());
                if (!string.IsNullOrEmpty(sValue))
                {
                    // The first copied attribute inserts the tdAttributeValues row for this bill,
                    // and later attributes find that row and update their own column.
                    if (DataMethods.gbDBExists(oClientInfo, "*", "tdAttributeValues",
                        "EntityID=2500 AND RecordID=" + lComponentID.ToString()))
                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", "Attr_" + oRS.get_Item("AttributeName").sValue + "=" +
                            DataTools.gsStr2Sql(sValue), "EntityID=2500" +
                            " AND RecordID=" + lComponentID.ToString());
                    else
                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAttributeValues(EntityID,RecordID,Attr_" +
                            oRS.get_Item("AttributeName").sValue + ")VALUES(2500" +
                            "," + lComponentID.ToString() + "," + DataTools.gsStr2Sql(sValue) + ")");
                }
                oRS.MoveNext();
            }
            return true;
        }

        private static int lGetVersionDimensionID(ClientInfo oClientInfo)
        {
            // Finds or creates the dimension type 'Version' with IsVersion -1 and its dimension
            // 'Version', and returns the DimensionID. A failed insert gives -1 and an exception
            // gives 0, each with an entry in oErrors.
            try
            {
                string sSql;

                Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionTypeID", "tdDimensionTypes",
                                                                    "IsVersion=-1"
                                                                    + " AND DimensionTypeName='Version'");

                int lDimensionTypeID;
                if (oRS.EOF)
                {
                    // A new type ID is one above the current maximum, while the new dimension
                    // below takes its ID from RecordID.
                    lDimensionTypeID = DataMethods.glGetDBValue(oClientInfo, "MAX(DimensionTypeID)", "tdDimensionTypes", "") + 1;
                    sSql = @"INSERT INTO tdDimensionTypes(DimensionTypeID,DimensionTypeName,IsSerialNumber,IsCharge,IsVersion,Edition) " +
                            "VALUES(" + lDimensionTypeID.ToString() + ",'Version',0,0,-1,'PPS')";
                    if (DataMethods2.glDBExecute(oClientInfo, sSql) == 0)
                    {
                        oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionID:Creating new DimensionType", "",
                                        dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return -1;
                    }
                }
                else
                    lDimensionTypeID = oRS.get_Fields("DimensionTypeID").lValue;
                oRS.Close();

                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", "tdDimensions", "DimensionType="
                                                        + lDimensionTypeID.ToString() + " AND DimensionName='Version'");
                int lDimensionID;
                if (oRS.EOF)
                {
                    lDimensionID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdDimensions");
                    sSql = @"INSERT INTO tdDimensions(DimensionID,DimensionName,DimensionType,Mandetory,IsExpired,DimensionDesc) " +
                            "VALUES(" + lDimensionID.ToString() + ",'Version'," + lDimensionTypeID.ToString() + ",0,0,'Version-PPS')";
                    if (DataMethods2.glDBExecute(oClientInfo, sSql) == 0)
                    {
                        oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionID:Creating new Dimension", "",
                                        dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return -1;
                    }
                }
                else
                    lDimensionID = oRS.get_Fields("DimensionID").lValue;
                return lDimensionID;
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionID:" + ex.Message, "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }
        }

        private static int lGetVersionDimensionValueID(ClientInfo oClientInfo, int lVersionValue)
        {
            // Returns the ValueID whose ValueDesc equals lVersionValue in the Version dimension.
            // Returns 0 when no such value exists and -1 when the dimension is missing.
            Recordset oRS;
            int lVersionDimensionTypeID = 0;
            int lVersionDimensionID;
            int lVersionDimensionValueID = 0;
            try
            {
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionTypeID", "tdDimensionTypes", "IsVersion=-1"
                                                    + " AND DimensionTypeName='Version'");

                if (oRS.EOF)
                {
                    oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionValueID:DimensionType 'Version' not found", "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    lVersionDimensionValueID = -1;
                }
                else
                {
                    lVersionDimensionTypeID = oRS.get_Fields("DimensionTypeID").lValue;
                }
                oRS.Close();

                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", "tdDimensions", "DimensionType=" + lVersionDimensionTypeID.ToString()
                                                    + " AND DimensionName='Version'");

                if (oRS.EOF)
                {
                    oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionValueID:Dimension 'Version not found", "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return -1;
                }
                else
                {
                    lVersionDimensionID = oRS.get_Fields("DimensionID").lValue;
                    lVersionDimensionValueID = DataMethods.glGetDBValue(oClientInfo, "ValueID", "tdDimensionValues", "DimensionID="
                                                        + lVersionDimensionID.ToString() + " AND ValueDesc=" + lVersionValue.ToString());
                }
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionValueID:" + ex.Message, "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
            }
            return lVersionDimensionValueID;
        }

        private static int lGetNewVersionDimensionValueID(ClientInfo oClientInfo, int lVersionValue)
        {
            // Inserts value lVersionValue into the Version dimension with an ID from RecordID and
            // returns that ID. Returns -1 when the dimension is missing or the insert affects no
            // row.
            Recordset oRS;
            string sSql;
            int lVersionDimensionTypeID = 0;
            int lVersionDimensionID, lNewVersionID;
            int lVersionDimensionValueID = 0;
            try
            {
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionTypeID", "tdDimensionTypes", "IsVersion=-1"
                                                    + " AND DimensionTypeName='Version'");

                if (oRS.EOF)
                {
                    oClientInfo.oErrors.bAdd(0, "Error in lGetNewVersionDimensionValueID:DimensionType 'Version' not found", "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    lVersionDimensionValueID = -1;
                }
                else
                {
                    lVersionDimensionTypeID = oRS.get_Fields("DimensionTypeID").lValue;
                }
                oRS.Close();

                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", "tdDimensions", "DimensionType=" + lVersionDimensionTypeID.ToString()
                                                    + " AND DimensionName='Version'");

                if (oRS.EOF)
                {
                    oClientInfo.oErrors.bAdd(0, "Error in lGetNewVersionDimensionValueID:Dimension 'Version not found", "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    lVersionDimensionValueID = -1;
                    return lVersionDimensionValueID;
                }
                else
                {
                    lVersionDimensionID = oRS.get_Fields("DimensionID").lValue;
                    lNewVersionID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdDimensionValues");
                    sSql = "INSERT tdDimensionValues(ValueID,DimensionID,ValueDesc,IsExpired) VALUES(" + lNewVersionID.ToString()
                                                + "," + lVersionDimensionID.ToString() + "," + lVersionValue.ToString() + ",0)";
                    if (DataMethods2.glDBExecute(oClientInfo, sSql) == 0)
                    {
                        lVersionDimensionValueID = -1;
                        oClientInfo.oErrors.bAdd(0, "Error in lGetNewVersionDimensionValueID:Couldn't create DimensionValues:" + lNewVersionID.ToString() + ":Version:" +
                            lVersionValue.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return lVersionDimensionValueID;
                    }
                    else
                    {
                        lVersionDimensionValueID = lNewVersionID;
                    }

                }
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(0, "Error in lGetVersionDimensionValueID:" + ex.Message, "",
                                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
            }
            return lVersionDimensionValueID;

        }

        private static string msGetNewWorkprocessDesc(ClientInfo oClientInfo, int lDestComponentID, int lWorkProcessID)
        {
            //Arbeitsnummer zusammensetzen
            int lTemplateID = DataMethods.glGetDBValue(oClientInfo, "RefTemplateID", "tdWorkProcesses", "WorkprocessID=" +
                    lWorkProcessID.ToString());
            // A workprocess without RefTemplateID is its own template. Example: a template named
            // Welding and a bill described as Frame give "Welding - Frame", cut to 255 characters.
            if (lTemplateID == 0) lTemplateID = lWorkProcessID;
            string sName1 = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" + lTemplateID.ToString());
            string sDesc = DataMethods.gsGetDBValue(oClientInfo, "DescriptionText", "tdComponents",
                                                    "ComponentID=" + lDestComponentID.ToString());
            sName1 = (sName1 + " - " + sDesc).Left(255);
            return sName1;
        }

        /// <summary>
        /// Get the string representation of specified component (structure) either
        /// id or name and derived information.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lComponentID"></param>
        /// <returns></returns>
        public static string gsGetComponentDescription(ClientInfo oClientInfo, int lComponentID)
        {
            // The left joins keep the row when variant or version is missing, and empty parts are
            // left out. The result is a translated label with the bill number, then description,
            // variant, and a translated "Version" with its ValueDesc, joined by " - ". Empty when
            // the bill is not found.
            FastRecordset oFastRecordset = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "c.ComponentNumber,c.DescriptionText,v.VariantDesc,d.ValueDesc",
                "tdComponents c LEFT JOIN tdProductVariants v ON v.VariantID=c.VariantID LEFT JOIN tdDimensionValues d ON d.ValueID=c.VersionID",
                "c.ComponentID=" + lComponentID.ToString());
            string sRet = string.Empty;
            if (!oFastRecordset.EOF)
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Stückliste") + ": " + oFastRecordset[0].sValue;
                string sDescriptionText = oFastRecordset[1].sValue;
                if (!string.IsNullOrEmpty(sDescriptionText))
                {
                    sRet = sRet + " - " + sDescriptionText;
                }
                string sVariant = oFastRecordset[2].sValue;
                if (!string.IsNullOrEmpty(sVariant))
                {
                    sRet = sRet + " - " + sVariant;
                }
                string sVersion = oFastRecordset[3].sValue;
                if (!string.IsNullOrEmpty(sVersion))
                {
                    sRet = sRet + " - " + Dictionary.gsTranslate(oClientInfo, "Version") + " " + sVersion;
                }
            }
            return sRet;
        }

        public static int glGetVariantID(ClientInfo oClientInfo, int lComponentVariantID, int lProductID, int lStandardVariantID)
        {
            Recordset rsComponentVariantDimensions;
            Recordset rsProductDimensions;
            Recordset rsStandardVariantDimensions;
            // Builds a variant of lProductID. For each mandatory dimension of the product, the
            // value comes from the bill's variant combination, or else from the standard variant;
            // if neither has it, a wfSysException is thrown. Pairs DimensionID-DimensionValueID
            // are joined by _, for example 4-12_7-30, in the order the product dimensions are
            // returned, and passed to glSetVariantID, whose result is returned.
            string sVariantCriteria = string.Empty;
            rsComponentVariantDimensions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionCombinations", string.Concat("VariantID=", lComponentVariantID.ToString()));
            rsProductDimensions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID",
                                                    "d.Mandetory=-1 AND pd.ProductID=" + lProductID.ToString());
            rsStandardVariantDimensions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionCombinations", string.Concat("VariantID=", lStandardVariantID.ToString()));
            while (!rsProductDimensions.EOF)
            {
                // Both combination recordsets are rewound for each product dimension, because each
                // dimension scans them from the start.
                rsComponentVariantDimensions.MoveFirst();
                string sVariantDim = null;
                while (!rsComponentVariantDimensions.EOF)
                {
                    if (rsComponentVariantDimensions.get_Item("DimensionID").lValue == rsProductDimensions.get_Item("DimensionID").lValue)
                    {
                        sVariantDim = string.Concat(rsComponentVariantDimensions.get_Item("DimensionID").lValue.ToString(), "-", rsComponentVariantDimensions.get_Item("DimensionValueID").lValue.ToString());
                        break;
                    }
                    else
                    {
                        rsComponentVariantDimensions.MoveNext();
                    }
                }
                if (string.IsNullOrEmpty(sVariantDim))
                {
                    rsStandardVariantDimensions.MoveFirst();
                    while (!rsStandardVariantDimensions.EOF)
                    {
                        if (rsStandardVariantDimensions.get_Item("DimensionID").lValue == rsProductDimensions.get_Item("DimensionID").lValue)
                        {
                            sVariantDim = string.Concat(rsStandardVariantDimensions.get_Item("DimensionID").lValue.ToString(), "-", rsStandardVariantDimensions.get_Item("DimensionValueID").lValue.ToString());
                            break;
                        }
                        else
                        {
                            rsStandardVariantDimensions.MoveNext();
                        }
                    }
                }
                if (string.IsNullOrEmpty(sVariantDim)) throw new wfSysException(Dictionary.gsTranslate(oClientInfo, "Es konnte keine Korrekte Dimensionswertzuordnung bestimmt werden."));

                if (string.IsNullOrEmpty(sVariantCriteria)) sVariantCriteria = sVariantDim; else sVariantCriteria = sVariantCriteria + "_" + sVariantDim;
                rsProductDimensions.MoveNext();
            }
            return dorrador.BusinessTasks.Stock.StockVariants.StockVariant.glSetVariantID(oClientInfo, lProductID, sVariantCriteria);
        }
    }
}
