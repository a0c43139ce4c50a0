/*
 * Holds one sales order position as a property bag plus three lazily created child collections
 * (combinations, variant placeholders, commissions), and fills them either from database tables or
 * from an XML node. A caller first puts the position's own fields into oMember, then calls
 * gbLoadSub or gbInitSubFromXML. Those methods read OrderPosID, CombinationsMark, HasVariants and
 * HasSerialNumbers from oMember to decide which children to load. Combinations nest recursively
 * through SalesOrderPosComb, and each can carry its own sub-combinations and SalesOrderPosCombVar
 * placeholders with serial numbers. sXml writes the tree back as nested elements whose names match
 * those the XML loaders select for combinations and combination variants. With bOnlyInfos set, the
 * loaders zero the record keys and links of every child they create.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Auftragspositionsobjekt
    /// </summary>
    public class SalesOrderPos
    {
        //private objects
        private Collection mcolComb = null;
        /// <summary>
        /// The child collections start as null and are created on first access through their
        /// properties, so the properties never return null. The gClear methods and mbClear swap in
        /// new empty instances rather than emptying the existing ones.
        /// </summary>
        private Collection mcolVariants = null;
        private Collection mcolCommissions = null;
        private DynamicObject moDynamic = null;

        /// <summary>
        /// enthält alle Feldwerte als Dynamische Properties
        /// </summary>
        public DynamicObject oMember
        {
            // Created on first access; every loader and sXml reach the field values through this
            // property rather than moDynamic.
            get
            {
                if (moDynamic == null)
                    moDynamic = new DynamicObject();
                return moDynamic;
            }
        }
        /// <summary>
        /// Sammlungsobjekt der Unterobjekte SalesOrderPosComb für optionale Kombinationspositionen
        /// </summary>
        public Collection Combinations
        {
            get
            {
                if (mcolComb == null) mcolComb = new Collection();
                return mcolComb;
            }
        }

        /// <summary>
        /// Sammlungsobjekt der Unterobjekte SalesOrderPosVar für optionale Variant-Positionen
        /// </summary>
        public Collection Variants
        {
            get
            {
                if (mcolVariants == null) mcolVariants = new Collection();
                return mcolVariants;
            }
        }

        /// <summary>
        /// Sammlungsobjekt der Unterobjekte SalesOrderPosComm für optionale Provisionspositionen
        /// </summary>
        public Collection Commissions
        {
            get
            {
                if (mcolCommissions == null) mcolCommissions = new Collection();
                return mcolCommissions;
            }
        }

        /// <summary>
        /// löscht alle Kollektionsobjekte für Variantenplatzhalter
        /// </summary>
        public void gClearVariants()
        {
            // A new collection replaces the old one, so a reference a caller took earlier from
            // Variants keeps its items while this object starts empty.
            mcolVariants = new Collection();
        }

        /// <summary>
        /// löscht das Kollektionsobjekt für Provisionspositionen
        /// </summary>
        public void gClearCommissions()
        {
            mcolCommissions = new Collection();
        }

        /// <summary>
        /// löscht das Kollektionsobjekt für Kombinationspositionen
        /// </summary>
        public void gClearCombinations()
        {
            mcolComb = new Collection();
        }

        /// <summary>
        /// initialisiert das neue Positionsobjekt inkl. der Unterobjekte
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo, PublicEnums.wfEnumSalesPosTypes lPosType)
        {
            // Resets the property bag and replaces all three child collections, so nothing from an
            // earlier load survives in the new position.
            mbClear();//alles löschen

            // PosType is stored through glCInt instead of as the enum value itself.
            oMember.set_Prop("PosType", DataTypeFunctions.glCInt(lPosType));
            // Only alternative positions get AdditionalID, taken as the TypeID of the type row
            // that is active (Inactive=0) and marked as default (DefaultType=-1); other position
            // types leave it unset.
            if (lPosType == PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAlternative)
                oMember.set_Prop("AdditionalID",
                        DataMethods.glGetDBValue(oClientInfo, "TypeID", "tdSalesOrderPosAlternativeTypes",
                                                       "Inactive=0 AND DefaultType=-1", 0,
                                                       dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

            return true;
        }

        /// <summary>
        /// gibt die Datensätze als XML-String zurück
        /// </summary>
        public string sXml()
        {
            // Builds one tdSalesOrderPos element: first one child element per property, then the
            // XML of each combination, variant placeholder and commission, in that order, with
            // every line ended by vbCrLf.
            FastString sbXml = new FastString();
            sbXml.bAppend("<tdSalesOrderPos>" + StringFunctions.vbCrLf());
            //Feldnamen und Werte
            string strKey;
            foreach (DynamicObjectProperty oProp in oMember)
            {
                strKey = oProp.sName;
                // Spaces in a property name become underscores, so a property named "Net Price" is
                // written as <Net_Price>; the combination and combination-variant writers below
                // write names unchanged.
                strKey = StringFunctions.Replace(strKey, " ", "_", true);
                sbXml.bAppend("<" + strKey + ">" + SalesOrderTools.gsFormatVariantValue(oProp.vntValue) + "</" + strKey + ">" + StringFunctions.vbCrLf());
            }
           

            //Kombinationen
            foreach (SalesOrderPosComb oComb in this.Combinations)
            {
                // Each child writes its own complete element, which nests inside tdSalesOrderPos;
                // SalesOrderPosComb.sXml in turn recurses into its sub-combinations.
                sbXml.bAppend(oComb.sXml());
            }
            //Variantenplatzhalter
            foreach (SalesOrderPosVar oVar in Variants)
            {
                sbXml.bAppend(oVar.sXml());
            }
            //Provisionen
            foreach (SalesOrderPosComm oComm in Commissions)
            {
                sbXml.bAppend(oComm.sXml());
            }
            
            sbXml.bAppend("</tdSalesOrderPos>" + StringFunctions.vbCrLf());
            return sbXml.sString;
        }

        /// <summary>
        /// initialisiert das Positionsobjekt inkl. der Unterobjekte
        /// </summary>
        public bool gbLoadSub(ClientInfo oClientInfo, bool bOnlyInfos)
        {
            // Loads everything a default SalesOrderLoadOptions allows.
            return this.gbLoadSub(oClientInfo, bOnlyInfos, null);
        }

        /// <summary>
        /// initialisiert das Positionsobjekt inkl. der Unterobjekte
        /// </summary>
        public bool gbLoadSub(ClientInfo oClientInfo, bool bOnlyInfos, SalesOrderLoadOptions oLoadOptions)
        {
            // bResult starts true and is combined with &&, so once a loader returns false, every
            // later loader is skipped.
            bool bResult = true;
            //Variablen
            Recordset rst;
            string strKey;
            
            // A missing options object is replaced by a default one so the flags below can be read
            // without null checks.
            if (oLoadOptions == null)
                oLoadOptions = new SalesOrderLoadOptions();

            // Attribute values live in tdAttributeValues as columns whose names start with attr_,
            // filtered by an entity number and this position's OrderPosID. OrderPosID must
            // therefore already be in oMember; 0 is used when it is missing.
            if (!oLoadOptions.bNoPosAttributes)
            {
                //Attribute der Position laden
                rst = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", 
                    "EntityID=3100 AND RecordID=" + oMember.get_lProp("OrderPosID", 0).ToString(), "", "",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Only the first returned row is read; with no row, no attribute properties are
                // set.
                if (!rst.EOF)
                {
                    foreach (Field oField in rst.Fields)
                    {
                        // Column names are lowercased before the prefix test, and Mid from
                        // position 6 keeps what follows the five-character prefix, so a column
                        // ATTR_Color becomes the property Attribute_color. Columns without the
                        // prefix are ignored.
                        strKey = StringFunctions.LCase(oField.Name);
                        if (StringFunctions.Left(strKey, 5) == "attr_")
                        {
                            strKey = StringFunctions.Mid(strKey, 6);
                            oMember.set_Prop("Attribute_" + strKey, oField.Value);
                        }
                    }
                }
                // Closed in both the empty and the filled case.
                rst.Close();
            }

            if (!oLoadOptions.bNoCombinations)
            {
                // The combination collection is replaced even when CombinationsMark is not 1, so a
                // position without that mark ends with an empty collection rather than earlier
                // items.
                mcolComb = new Collection();
                // Top-level combinations are those with ParentID 0; mbLoadCombinations recurses
                // from there.
                if (oMember.get_lProp("CombinationsMark", 0) == 1)
                    //Combinations laden
                    bResult = bResult && mbLoadCombinations(oClientInfo, mcolComb, 0, bOnlyInfos);
            }

            if (!oLoadOptions.bNoVariants)
            {
                // Placeholders are loaded when the position has variants or serial numbers. They
                // are added to the existing Variants collection, which this method does not reset,
                // so a second call on the same object without gClearVariants adds the rows again.
                if (oMember.get_lProp("HasVariants", 0) != 0 || oMember.get_lProp("HasSerialNumbers", 0) != 0)
                     //Variantenplatzhalter laden
                    bResult = bResult && mbLoadVariants(oClientInfo, bOnlyInfos);
            }

            // Commissions depend only on the options flag, not on any field of the position; like
            // variants, they are appended to the existing collection.
            if (!oLoadOptions.bNoCommissions)
                bResult = bResult && mbLoadCommissions(oClientInfo, bOnlyInfos);
            return bResult;
        }

        /// <summary>
        /// initialisiert das Positionsobjekt inkl. der Unterobjekte aus einem XML-Knoten
        /// </summary>
        public bool gbInitSubFromXML(ClientInfo oClientInfo, XmlNode oNode, bool bOnlyInfos)
        {
            // Reads everything a default SalesOrderLoadOptions allows.
            return this.gbInitSubFromXML(oClientInfo, oNode, bOnlyInfos, null);
        }

        /// <summary>
        /// initialisiert das Positionsobjekt inkl. der Unterobjekte aus einem XML-Knoten
        /// </summary>
        public bool gbInitSubFromXML(ClientInfo oClientInfo, XmlNode oNode, bool bOnlyInfos, SalesOrderLoadOptions oLoadOptions)
        {
            // Results are joined with &=, which does not short-circuit, so every enabled reader
            // runs even after one has returned false.
            bool bResult = true;

            if (oLoadOptions == null)
                oLoadOptions = new SalesOrderLoadOptions();
 
            if (!oLoadOptions.bNoCombinations)
            {
                // As in gbLoadSub, the combination collection is replaced first; the combination
                // elements are searched under oNode.
                mcolComb = new Collection();
                if (oMember.get_lProp("CombinationsMark", 0) == 1)
                    //Combinations aus XML laden
                    bResult &= mbInitCombinationsFromXML(oClientInfo, mcolComb, oNode, bOnlyInfos);
            }

            if (!oLoadOptions.bNoVariants)
            {
                // The same field flags decide which children are read, so oMember must already
                // hold the position's fields before this call.
                if (oMember.get_lProp("HasVariants", 0) != 0 || oMember.get_lProp("HasSerialNumbers", 0) != 0)
                     //Variantenplatzhalter aus XML laden
                    bResult &= mbInitVariantsFromXML(oClientInfo, oNode, bOnlyInfos);
            }

            if (!oLoadOptions.bNoCommissions)
                bResult &= mbInitCommissionsFromXML(oClientInfo, oNode, bOnlyInfos);
            return true;
        }

        //private subroutines

        /// <summary>
        /// leert alle Properties des Objekts und der Unterordner
        /// </summary>
        private bool mbClear()
        {
            // moDynamic is cleared through gbClear rather than replaced, so the object returned
            // earlier by oMember stays the one in use.
            if (moDynamic != null)
                moDynamic.gbClear();

            mcolComb = new Collection();
            mcolVariants = new Collection();
            mcolCommissions = new Collection();

            return true;
        }

        /// <summary>
        /// Loads this position's combinations whose ParentID equals lParentCombID, ordered by
        /// PosIndex, into colComb. It recurses for each row with CombinationsMark 1, passing that
        /// row's OrderPosCombID as the new parent. For example, a combination 10 with children 11
        /// and 12 is found by the call with parent 0, and a nested call with parent 10 puts 11 and
        /// 12 into the Combinations of 10.
        /// </summary>
        private bool mbLoadCombinations(ClientInfo oClientInfo, Collection colComb, int lParentCombID, bool bOnlyInfos)
        {
            Recordset rstComb;
            SalesOrderPosComb newComb;
            bool bResult = true;

            rstComb = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPosCombinations",
                "OrderPosID=" + oMember.get_lProp("OrderPosID", 0).ToString() + " AND ParentID=" + lParentCombID.ToString(), "", "PosIndex",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rstComb.EOF)
            {
                //Kombinationsdaten übertragen
                newComb = new SalesOrderPosComb();
                // Copies the current row's fields into the new combination's property bag.
                DynamicObjectTools.gbInit(newComb.oMember, rstComb);
                //Subkombis
                if (newComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    // On a false result the loop ends before MoveNext and before this combination
                    // is added; the recordset is still closed after the loop.
                    bResult = mbLoadCombinations(oClientInfo, newComb.Combinations, newComb.oMember.get_lProp("OrderPosCombID", 0), bOnlyInfos);
                    if (!bResult)
                    {//Ende
                        break;
                    }
                }
                // The row pointer advances here. The variant load below uses its own recordset and
                // reads only newComb, so it does not depend on rstComb's position.
                rstComb.MoveNext();

                if (newComb.oMember.get_lProp("HasVariants", 0) != 0 || newComb.oMember.get_lProp("HasSerialNumbers", 0) != 0)
                {//Comb-Variants
                    bResult = mbLoadCombVariants(oClientInfo, newComb, bOnlyInfos);
                    if (!bResult)
                    {//Ende
                        break;
                    }
                }

                // Keys are zeroed only after the sub-combination and variant loads above, because
                // both read OrderPosCombID to find their rows. Moving this block earlier would
                // make them query with 0.
                if (bOnlyInfos)
                {
                    newComb.oMember.set_Prop("OrderPosCombID", 0);
                    newComb.oMember.set_Prop("OrderPosID", 0);
                    newComb.oMember.set_Prop("OrderID", 0);
                    newComb.oMember.set_Prop("ParentID", 0);
                    newComb.oMember.set_Prop("MainPosQuantity", 0);
                    newComb.oMember.set_Prop("StockPosID", 0);
                    newComb.oMember.set_Prop("ReservationPosID", 0);
                }
                // Each combination reaching this point is appended, so colComb keeps the PosIndex
                // order of the query.
                colComb.Add(newComb);
            }

            rstComb.Close();

            return bResult;
        }

        /// <summary>
        /// Reads each tdSalesOrderPosCombinations element under oParentNode into a
        /// SalesOrderPosComb. Every child element becomes a property set from its text, except
        /// nested combination and combination-variant elements, which the calls below read instead.
        /// </summary>
        private bool mbInitCombinationsFromXML(ClientInfo oClientInfo, Collection colComb, XmlNode oParentNode, bool bOnlyInfos)
        {
            SalesOrderPosComb newComb;
            bool bResult = true;
            string strKey;
            

            foreach (XmlNode oCombNode in oParentNode.selectNodes("tdSalesOrderPosCombinations"))
            {
                newComb = new SalesOrderPosComb();
                foreach (XmlNode oFieldNode in oCombNode.childNodes())
                {
                    strKey = oFieldNode.nodeName;
                    if (strKey != "tdSalesOrderPosCombinations" && strKey != "tdSalesOrderPosCombVariants")
                        newComb.oMember.set_Prop(strKey, oFieldNode.text);
                }
                //Subkombis
                if (newComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    // The current combination node is passed as the parent, so sub-combinations
                    // are searched under it.
                    bResult = mbInitCombinationsFromXML(oClientInfo, newComb.Combinations, oCombNode, bOnlyInfos);
                    if (!bResult)
                    {//Ende
                        break;
                    }
                }
                if (newComb.oMember.get_lProp("HasVariants", 0) != 0 || newComb.oMember.get_lProp("HasSerialNumbers", 0) != 0)
                {//Comb-Variants
                    bResult = mbInitCombVariantsFromXML(oClientInfo, newComb, oCombNode, bOnlyInfos);
                    if (!bResult)
                    {//Ende
                        break;
                    }
                }
                // As in the database path, keys are zeroed only after the nested reads, which use
                // OrderPosCombID.
                if (bOnlyInfos)
                {
                    newComb.oMember.set_Prop("OrderPosCombID", 0);
                    newComb.oMember.set_Prop("OrderPosID", 0);
                    newComb.oMember.set_Prop("OrderID", 0);
                    newComb.oMember.set_Prop("ParentID", 0);
                    newComb.oMember.set_Prop("MainPosQuantity", 0);
                    newComb.oMember.set_Prop("StockPosID", 0);
                    // The XML path also zeroes ReservationPosID, like the database path above.
                    newComb.oMember.set_Prop("ReservationPosID", 0);
                }
                colComb.Add(newComb);
            }

            return bResult;
        }

        /// <summary>
        /// Loads this position's variant placeholders, ordered by VariantID, into Variants. When
        /// the position has HasSerialNumbers, it also loads the IdentGroup values of each variant's
        /// serial numbers; for OrderPosID 57 and a row with VariantID 2, the serial filter is
        /// OrderPosID=57 AND VariantID=2.
        /// </summary>
        private bool mbLoadVariants(ClientInfo oClientInfo, bool bOnlyInfos)
        {
            Recordset rstVars, rstSer;
            SalesOrderPosVar newVar;
            bool bResult = true;

            rstVars = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPosVariants",
                "OrderPosID=" + oMember.get_lProp("OrderPosID", 0).ToString(), "", "VariantID",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rstVars.EOF)
            {
                //Variantenplatzhalterdaten übertragen
                newVar = new SalesOrderPosVar();
                DynamicObjectTools.gbInit(newVar.oMember, rstVars);
                rstVars.MoveNext();
                // Zeroing the placeholder's OrderPosID does not affect the serial query, which
                // takes OrderPosID from the position and VariantID from the placeholder.
                if (bOnlyInfos) newVar.oMember.set_Prop("OrderPosID", 0);
                //Seriennummern
                if (oMember.get_lProp("HasSerialNumbers", 0) != 0)
                {
                    // One query runs per variant row, and each IdentGroup value is added through
                    // glCInt.
                    rstSer = DataMethods.grsGetDBRecordset(oClientInfo, "IdentGroup", "tdSalesOrderPosSerialNumbers",
                        "OrderPosID=" + oMember.get_lProp("OrderPosID", 0).ToString() + " AND VariantID=" + newVar.oMember.get_lProp("VariantID", 0).ToString(), "", "",
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rstSer.EOF)
                    {
                        newVar.SerialNumbers.Add(DataTypeFunctions.glCInt(rstSer.get_Fields("IdentGroup").Value));
                        rstSer.MoveNext();
                    }
                    rstSer.Close();
                }
                Variants.Add(newVar);
            }

            rstVars.Close();

            return bResult;
        }

        /// <summary>
        /// Follows mbLoadVariants for one combination. Placeholders come from
        /// tdSalesOrderPosCombVariants by OrderPosCombID with no explicit sort, and serial numbers
        /// are loaded when the combination, not the position, has HasSerialNumbers.
        /// </summary>
        private bool mbLoadCombVariants(ClientInfo oClientInfo, SalesOrderPosComb oComb, bool bOnlyInfos)
        {
            Recordset rstVars, rstSer;
            SalesOrderPosCombVar newVar;
            bool bResult = true;

            rstVars = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPosCombVariants",
                "OrderPosCombID=" + oComb.oMember.get_lProp("OrderPosCombID", 0).ToString(), "", "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rstVars.EOF)
            {
                //Variantenplatzhalterdaten übertragen
                newVar = new SalesOrderPosCombVar();
                DynamicObjectTools.gbInit(newVar.oMember, rstVars);
                rstVars.MoveNext();
                // Only the placeholder's own OrderPosCombID is zeroed here. The serial query below
                // reads it from oComb, whose keys mbLoadCombinations zeroes only after this method
                // returns.
                if (bOnlyInfos)
                {
                    newVar.oMember.set_Prop("OrderPosID", 0);
                    newVar.oMember.set_Prop("OrderPosCombID", 0);
                }
                //Seriennummern
                if (oComb.oMember.get_lProp("HasSerialNumbers", 0) != 0)
                {
                    rstSer = DataMethods.grsGetDBRecordset(oClientInfo, "IdentGroup", "tdSalesOrderPosCombSerialNumbers",
                        "OrderPosCombID=" + oComb.oMember.get_lProp("OrderPosCombID", 0).ToString() + " AND VariantID=" + newVar.oMember.get_lProp("VariantID", 0).ToString(), "", "",
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rstSer.EOF)
                    {
                        newVar.SerialNumbers.Add(DataTypeFunctions.glCInt(rstSer.get_Fields("IdentGroup").Value));
                        rstSer.MoveNext();
                    }
                    rstSer.Close();
                }
                oComb.Variants.Add(newVar);
            }

            rstVars.Close();

            return bResult;
        }

        /// <summary>
        /// Builds a SalesOrderPosVar from each tdSalesOrderPosVariants element under oParentNode.
        /// Every child element becomes a property from its text, except
        /// tdSalesOrderPosSerialNumbers elements, which are read as serial numbers only when the
        /// position has HasSerialNumbers.
        /// </summary>
        private bool mbInitVariantsFromXML(ClientInfo oClientInfo, XmlNode oParentNode, bool bOnlyInfos)
        {
            SalesOrderPosVar newVar;
            bool bResult = true;
            string strKey;

            //var
            foreach (XmlNode oVarNode in oParentNode.selectNodes("tdSalesOrderPosVariants"))
            {
                newVar = new SalesOrderPosVar();
                foreach (XmlNode oFieldNode in oVarNode.childNodes())
                {
                    strKey = oFieldNode.nodeName;
                    if (strKey != "tdSalesOrderPosSerialNumbers")
                        newVar.oMember.set_Prop(strKey, oFieldNode.text);
                }
                //Seriennummern
                if (oMember.get_lProp("HasSerialNumbers", 0) != 0)
                {
                    foreach (XmlNode oSerNode in oVarNode.selectNodes("tdSalesOrderPosSerialNumbers"))
                    {
                        // Entries whose text glCInt turns into 0 are skipped.
                        if (DataTypeFunctions.glCInt(oSerNode.text) != 0) newVar.SerialNumbers.Add(DataTypeFunctions.glCInt(oSerNode.text));
                    }
                }
                if (bOnlyInfos) newVar.oMember.set_Prop("OrderPosID", 0);
                Variants.Add(newVar);
            }

            return bResult;
        }

        /// <summary>
        /// Reads one combination's placeholders from the tdSalesOrderPosCombVariants and
        /// tdSalesOrderPosCombSerialNumbers elements that SalesOrderPosCombVar.sXml writes. It
        /// checks HasSerialNumbers on the combination.
        /// </summary>
        private bool mbInitCombVariantsFromXML(ClientInfo oClientInfo, SalesOrderPosComb oComb, XmlNode oParentNode, bool bOnlyInfos)
        {
            SalesOrderPosCombVar newVar;
            bool bResult = true;
            string strKey;

            //Combs-Variants
            foreach (XmlNode oVarNode in oParentNode.selectNodes("tdSalesOrderPosCombVariants"))
            {
                newVar = new SalesOrderPosCombVar();
                foreach (XmlNode oFieldNode in oVarNode.childNodes())
                {
                    strKey = oFieldNode.nodeName;
                    if (strKey != "tdSalesOrderPosCombSerialNumbers")
                        newVar.oMember.set_Prop(strKey, oFieldNode.text);
                }
                //Seriennummern
                if (oComb.oMember.get_lProp("HasSerialNumbers", 0) != 0)
                {
                    foreach (XmlNode oSerNode in oVarNode.selectNodes("tdSalesOrderPosCombSerialNumbers"))
                    {   
                        // Every serial entry is added here, including those that glCInt turns into
                        // 0.
                        newVar.SerialNumbers.Add(DataTypeFunctions.glCInt(oSerNode.text));
                    }
                }
                if (bOnlyInfos)
                {
                    newVar.oMember.set_Prop("OrderPosID", 0);
                    newVar.oMember.set_Prop("OrderPosCombID", 0);
                }
                oComb.Variants.Add(newVar);
            }

            return bResult;
        }

        /// <summary>
        /// Loads this position's commission rows into Commissions in the order the query returns
        /// them.
        /// </summary>
        private bool mbLoadCommissions(ClientInfo oClientInfo, bool bOnlyInfos)
        {
            Recordset rstComm;
            SalesOrderPosComm newcomm;
            bool bResult = true;

            rstComm = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPosCommissions",
                "OrderPosID=" + oMember.get_lProp("OrderPosID", 0).ToString(), "", "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rstComm.EOF)
            {
                //Provisionsdaten übertragen
                newcomm = new SalesOrderPosComm();
                DynamicObjectTools.gbInit(newcomm.oMember, rstComm);
                rstComm.MoveNext();
                // With bOnlyInfos the commission loses its own key and position link, and its
                // payment state is reset: PaymentCompleted and PaymentSum become 0.
                if (bOnlyInfos)
                {
                    newcomm.oMember.set_Prop("CommissionID", 0);
                    newcomm.oMember.set_Prop("OrderPosID", 0);
                    newcomm.oMember.set_Prop("PaymentCompleted", 0);
                    newcomm.oMember.set_Prop("PaymentSum", 0);
                }
                    
                Commissions.Add(newcomm);
            }

            rstComm.Close();

            return bResult;
        }


        /// <summary>
        /// Every child element of a tdSalesOrderPosCommissions element becomes a property, with no
        /// names excluded; commissions have no nested collections here.
        /// </summary>
        private bool mbInitCommissionsFromXML(ClientInfo oClientInfo, XmlNode oParentNode, bool bOnlyInfos)
        {
            SalesOrderPosComm newComm;
            bool bResult = true;
            string strKey;

            foreach (XmlNode oCommsNode in oParentNode.selectNodes("tdSalesOrderPosCommissions"))
            {
                newComm = new SalesOrderPosComm();
                foreach (XmlNode oFieldNode in oCommsNode.childNodes())
                {
                    strKey = oFieldNode.nodeName;
                    newComm.oMember.set_Prop(strKey, oFieldNode.text);
                }
                if (bOnlyInfos)
                {
                    newComm.oMember.set_Prop("CommissionID", 0);
                    newComm.oMember.set_Prop("OrderPosID", 0);
                    newComm.oMember.set_Prop("PaymentCompleted", 0);
                    newComm.oMember.set_Prop("PaymentSum", 0);
                }
                Commissions.Add(newComm);
            }

            return bResult;
        }
    }

    /// <summary>
    /// Kombinationsobjekt für SalesOrderPos
    /// </summary>
    public class SalesOrderPosComb
    {
        //private objects
        private DynamicObject moDynamic = null;
        /// <summary>
        /// A combination keeps its fields in a lazily created property bag, plus two lazily created
        /// collections. Combinations holds nested SalesOrderPosComb objects, which forms the
        /// recursive tree the loaders build.
        /// </summary>
        private Collection mcolComb = null;
        private Collection mcolVariants = null;

        /// <summary>
        /// enthält alle Feldwerte als Dynamische Properties
        /// </summary>
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null)
                    moDynamic = new DynamicObject();
                return moDynamic;
            }
        }
        /// <summary>
        /// Sammlungsobjekt der Unterobjekte SalesOrderPosComb rekursiv für Auftragspositionskombis
        /// </summary>
        public Collection Combinations
        {
            get
            {
                if (mcolComb == null) mcolComb = new Collection();
                return mcolComb;
            }
        }

        /// <summary>
        /// Sammlungsobjekt der Unterobjekte SalesOrderPosCombVar für Kombivariantenplatzhalter
        /// </summary>
        public Collection Variants
        {
            get
            {
                if (mcolVariants == null) mcolVariants = new Collection();
                return mcolVariants;
            }
        }

        /// <summary>
        /// löscht alle Kollektionsobjekte für Variantenplatzhalter
        /// </summary>
        public void gClearVariants()
        {
            // Replaces the collection rather than emptying it, so earlier references keep their
            // items.
            mcolVariants = new Collection();
        }

        /// <summary>
        /// gibt die Datensätze als XML-String zurück
        /// </summary>
        public string sXml()
        {
            // Writes fields, then variant placeholders, then sub-combinations; property names
            // become element names unchanged.
            FastString sbXml = new FastString();
            sbXml.bAppend("<tdSalesOrderPosCombinations>" + StringFunctions.vbCrLf());
            //Feldnamen und Werte
            foreach (DynamicObjectProperty oProp in oMember)
                sbXml.bAppend("<" + oProp.sName + ">" + SalesOrderTools.gsFormatVariantValue(oProp.vntValue) + "</" + oProp.sName + ">" + StringFunctions.vbCrLf());
           
            //Kombivariantenplatzhalter
            foreach (SalesOrderPosCombVar oVar in Variants)
            {
                sbXml.bAppend(oVar.sXml());
            }
           //Subkombinationen
            foreach (SalesOrderPosComb oComb in this.Combinations)
            {
                // Each sub-combination writes itself the same way, so the output nests as deep as
                // the tree, which mbInitCombinationsFromXML reads back recursively.
                sbXml.bAppend(oComb.sXml());
            }            
            sbXml.bAppend("</tdSalesOrderPosCombinations>" + StringFunctions.vbCrLf());
            return sbXml.sString;
        }
    }

    /// <summary>
    /// Variantenplatzhalter f. SalesOrderPosComb
    /// </summary>
    public class SalesOrderPosCombVar
    {
        //private objects
        private DynamicObject moDynamic = null;
        /// <summary>
        /// Serial numbers are kept as a plain collection of values; the loaders add the integers
        /// produced from IdentGroup.
        /// </summary>
        private Collection mcolSerial = null;

        /// <summary>
        /// enthält alle Feldwerte als Dynamische Properties
        /// </summary>
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null)
                    moDynamic = new DynamicObject();
                return moDynamic;
            }
        }

        /// <summary>
        /// enthält pro Zeiteintrag ein Element, dient bisher nur zum Referenzieren der Seriennummern
        /// </summary>
        public Collection SerialNumbers
        {
            get
            {
                if (mcolSerial == null) mcolSerial=new Collection();
                return mcolSerial;
            }
        }
        
        /// <summary>
        /// gibt die Datensätze als XML-String zurück
        /// </summary>
        public string sXml()
        {
            // Writes fields, then one tdSalesOrderPosCombSerialNumbers element per stored value,
            // with the value's string form as text. mbInitCombVariantsFromXML reads these elements
            // back as serial numbers.
            FastString sbXml = new FastString();
            sbXml.bAppend("<tdSalesOrderPosCombVariants>" + StringFunctions.vbCrLf());
            //Feldnamen und Werte
            foreach (DynamicObjectProperty oProp in oMember)
                sbXml.bAppend("<" + oProp.sName + ">" + SalesOrderTools.gsFormatVariantValue(oProp.vntValue) + "</" + oProp.sName + ">" + StringFunctions.vbCrLf());
            //Seriennummern
            foreach(object oVal in this.SerialNumbers)
                sbXml.bAppend("<tdSalesOrderPosCombSerialNumbers>" + oVal + "</tdSalesOrderPosCombSerialNumbers>" + StringFunctions.vbCrLf());
                  
            sbXml.bAppend("</tdSalesOrderPosCombVariants>" + StringFunctions.vbCrLf());
            return sbXml.sString;
        }
    }
}
