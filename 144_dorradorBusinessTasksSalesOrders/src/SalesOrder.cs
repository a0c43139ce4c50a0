/*
 * Holds one sales order in memory as a property bag of header fields plus lazily created
 * collections of positions, taxes and payments. The order is filled in one of three ways: from the
 * database by gbLoad, from an XML snapshot by gbInitFromXML or gbLoadVersion, or as a blank order
 * by gbNew. The sXmlOrder property writes it back to XML. Every loader starts with mbClear, so
 * each load replaces earlier state instead of merging into it. gbInitOrderType and gbInitTexts
 * copy defaults from the order type and text tables into the same bag. The position-number helpers
 * scan the positions and hand a base number to SalesOrderTools to get the next number.
 */
using System;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Verkaufsauftrag.
    /// Im oMember können Daten abgelegt werden die nicht im Datensatz gespeichert werden sollen
    /// </summary>
    public class SalesOrder
    {
        /// <summary>
        /// Backing field for oMember, created on first access. mbClear empties it in place and
        /// never replaces it.
        /// </summary>
        private DynamicObject moDynamic;
        /// <summary>
        /// Backing fields for the three collections. mbClear sets them to null, and the next
        /// property access creates an empty collection.
        /// </summary>
        private SalesOrderPositions moPositions;
        private SalesOrderTaxes moTaxes;
        private SalesOrderPayments moPayments;

        /// <summary>The order type a POS receipt falls back to (a row of tdSalesOrderTypes).</summary>
        public enum OrderTypes { OrderType_SalesPOS = 20 }

        /// <summary>
        /// Property bag for all header fields of the order. It is created on demand, so callers
        /// never see null. Its keys become element names in sXmlOrder and are the names read by
        /// lOrderID, gbInitTexts and the numbering code.
        /// </summary>
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic is null)
                    moDynamic = new DynamicObject();
                return moDynamic;
            }
        }

        /// <summary>
        /// XML des kompletten Angebotes als String
        /// </summary>
        public string sXmlOrder
        {
            get
            {
                // Builds the whole order as text. Each element is followed by vbCrLf, so the
                // output is one element per line.
                FastString sbXml = new FastString();
                sbXml.bAppend("<tdSalesOrder>" + vbCrLf());

                // Each bag property becomes one child element of the root, named after the
                // property, in the bag's enumeration order.
                foreach (DynamicObjectProperty oProp in oMember)
                {
                    string sName = oProp.sName;
                    // Spaces in a property name are replaced by underscores because XML element
                    // names cannot contain spaces; for example "Order Note" is written as
                    // <Order_Note>.
                    sName = Replace(sName, " ", "_", true);
                    // Header and footer texts are wrapped in CDATA so any markup-like characters
                    // in them pass through as text. All other values are formatted by
                    // SalesOrderTools.gsFormatVariantValue.
                    if (sName == "FooterText" | sName == "HeaderText")
                        sbXml.bAppend("<" + sName + "><![CDATA[" + gsCStr(oProp.vntValue) + "]]></" + sName + ">" + vbCrLf());
                    else
                        sbXml.bAppend("<" + sName + ">" + SalesOrderTools.gsFormatVariantValue(oProp.vntValue) + "</" + sName + ">" + vbCrLf());
                }

                // After the header fields come the positions, then the taxes, then the payments,
                // each written by its own sXml. Reading the properties here creates empty
                // collections if none exist, which adds nothing to the output.
                foreach (SalesOrderPos oPos in Positions)
                    sbXml.bAppend(oPos.sXml() + vbCrLf());

                foreach (SalesOrderTax oTax in Taxes)
                    sbXml.bAppend(oTax.sXml() + vbCrLf());

                foreach (SalesOrderPayment oPayment in Payments)
                    sbXml.bAppend(oPayment.sXml() + vbCrLf());

                sbXml.bAppend("</tdSalesOrder>" + vbCrLf());

                return sbXml.sString;
            }
        }


        public int lOrderID
        {
            get
            {
                // Returns 0 when no OrderID is in the bag, for example after gbNew or after a
                // gbLoad with bOnlyInfos, which resets OrderID to 0.
                return oMember.get_lProp("OrderID", 0);
            }
        }

        /// <summary>
        /// Die einzelnen Positionen
        /// </summary>
        public SalesOrderPositions Positions
        {
            get
            {
                // Lazy creation, so Positions is never null, even right after mbClear.
                if (moPositions == null)
                    moPositions = new SalesOrderPositions();
                return moPositions;
            }
        }

        /// <summary>
        /// Die Steuern
        /// </summary>
        public SalesOrderTaxes Taxes
        {
            get
            {
                // Same lazy creation as Positions; mbClear resets it to null.
                if (moTaxes == null)
                    moTaxes = new SalesOrderTaxes();
                return moTaxes;
            }
        }

        /// <summary>
        /// Die Zahlungsarten
        /// </summary>
        public SalesOrderPayments Payments
        {
            get
            {
                // Same lazy creation as Positions; mbClear resets it to null.
                if (moPayments == null)
                    moPayments = new SalesOrderPayments();
                return moPayments;
            }
        }

        /// <summary>
        /// Initialisiert das Angebot aus einem XML-String. Inhalte werden nicht geprüft
        /// </summary>
        /// <param name="oClientInfo">
        /// Info des aufrufenden Clients
        /// </param>
        /// <param name="sXmlOrder">
        /// XML mit den Angebotsinformationen
        /// </param>
        /// <param name="bOnlyInfos"> 
        /// Hinweis, dass nur Informationen geladen werden (für die Vorschau) und nicht alle Angebotspositionen
        /// (mit Attributen und Varianten, etc.)
        /// </param>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlOrder, bool bOnlyInfos = false)
        {
            // Passes bNoPositions as false, so positions are loaded unless the caller picks an
            // overload that says otherwise.
            return gbInitFromXML(oClientInfo, sXmlOrder, bOnlyInfos, false);
        }

        /// <summary>
        /// Initialisiert das Angebot aus einem XML-String. Inhalte werden nicht geprüft
        /// </summary>
        /// <param name="oClientInfo">
        /// Info des aufrufenden Clients
        /// </param>
        /// <param name="sXmlOrder">
        /// XML mit den Angebotsinformationen
        /// </param>
        /// <param name="bOnlyInfos"> 
        /// Hinweis, dass nur Informationen geladen werden (für die Vorschau) und nicht alle Angebotspositionen
        /// (mit Attributen und Varianten, etc.)
        /// </param>
        /// <param name="bNoPositions"> 
        /// Status, ob die einzelnen Angebotspositionen geladen werden sollen
        /// </param>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlOrder, bool bOnlyInfos, bool bNoPositions)
        {
            // Passes null load options; the full overload replaces null with a default
            // SalesOrderLoadOptions.
            return gbInitFromXML(oClientInfo, sXmlOrder, bOnlyInfos, bNoPositions, null);
        }

        /// <summary>
        /// Initialisiert das Angebot aus einem XML-String. Inhalte werden nicht geprüft
        /// </summary>
        /// <param name="oClientInfo">
        /// Info des aufrufenden Clients
        /// </param>
        /// <param name="sXmlOrder">
        /// XML mit den Angebotsinformationen
        /// </param>
        /// <param name="bOnlyInfos"> 
        /// Hinweis, dass nur Informationen geladen werden (für die Vorschau) und nicht alle Angebotspositionen
        /// (mit Attributen und Varianten, etc.)
        /// </param>
        /// <param name="bNoPositions"> 
        /// Status, ob die einzelnen Angebotspositionen geladen werden sollen
        /// </param>
        /// <param name="oLoadOptions">
        /// Angaben, welche Daten in welcher Form geladen werden sollen. Im Normalfall wird die Voreinstellung verwendet,
        /// d.h. kompletter Auftrag wird geladen
        /// </param>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlOrder, bool bOnlyInfos, bool bNoPositions, SalesOrderLoadOptions oLoadOptions)
        {
            // Clears before parsing, so a parse error leaves an empty order. A failure later in
            // the method leaves whatever was read up to that point.
            mbClear();

            XmlDocument oXML_Doc = new XmlDocument();

            // A parse failure does not throw. The parser's reason is written to the system log and
            // false is returned.
            if (!oXML_Doc.loadXML(sXmlOrder))
            {
                oClientInfo.LogSysEvent(vbCrLf() + "SalesOrder::gbInitFromXml " + oXML_Doc.parseError.reason + vbCrLf());
                return false;
            }

            // Replaces null options with a default instance so the later checks on bOnlyOnePos,
            // bNoTaxes and bNoPayments need no null test.
            if (oLoadOptions is null)
                oLoadOptions = new SalesOrderLoadOptions();

            XmlNode oRoot = oXML_Doc.documentElement;

            string sNodeName;
            // Every child of the root element becomes a header property holding its text, except
            // the three collection element names, which are handled below. The root element's own
            // name is not checked.
            foreach (XmlNode oNode in oRoot.childNodes())
            {
                sNodeName = oNode.nodeName;
                
                //Nur die Node-Namen zulassen, die als Felder vorhanden sind
                if (sNodeName != "tdSalesOrderPos" && sNodeName != "tdSalesOrderTaxes" && sNodeName != "tdSalesOrderPayments")
                    oMember.set_Prop(sNodeName, oNode.text);
            }

            // With bNoPositions the header, taxes and payments are still read; only the position
            // elements are skipped.
            if (!bNoPositions)
            {
                /************************************************************************************************
                 * Positionen
                 ***********************************************************************************************/
                foreach (XmlNode oNodePos in oRoot.selectNodes("tdSalesOrderPos"))
                {
                    SalesOrderPos oPos = new SalesOrderPos();

                    // Marks a position that the bOnlyOnePos filter rejects, so it is neither
                    // sub-initialized nor added.
                    bool bSkipPos = false;

                    foreach (XmlNode oNodePosData in oNodePos.childNodes())
                    {
                        sNodeName = oNodePosData.nodeName;
                        // The element name is compared in lower case, so OrderPosID matches in any
                        // casing. A position with no OrderPosID element is never skipped by this
                        // filter. Properties read before the ID element are already in oPos, but
                        // they are thrown away together with the position.
                        if (oLoadOptions.bOnlyOnePos && LCase(sNodeName) == "orderposid")
                        {
                            if (glCInt(oNodePosData.text) != oLoadOptions.lOrderPosID)
                            {
                                //Wenn nur eine bestimmte Position geladen werden soll, prüfen, ob die Position die richtige ist...
                                bSkipPos = true;
                                break;
                            }
                        }
                        //Nur die Node-Namen zulassen, die als Felder vorhanden sind
                        if (sNodeName != "tdSalesOrderPosCombinations" && sNodeName != "tdSalesOrderPosVariants" && sNodeName != "tdSalesOrderPosCommissions")
                            oPos.oMember.set_Prop(sNodeName, oNodePosData.text);
                    }

                    if (bSkipPos)
                        continue;

                    // One failing position aborts the whole load with false. Positions added
                    // before it stay in the collection.
                    if (!oPos.gbInitSubFromXML(oClientInfo, oNodePos, bOnlyInfos, oLoadOptions))
                        return false;

                    // Positions are added in document order; gbInitFromXML does not renumber them.
                    Positions.bAdd(oPos);
                }
            }

            // Taxes are read by four fixed child names instead of copying every child. A missing
            // child leaves that tax field at the SalesOrderTax default, and other children are
            // ignored.
            if (!oLoadOptions.bNoTaxes)
            {
                /************************************************************************************************
                 * Steuern
                 ***********************************************************************************************/
                foreach (XmlNode oNodeTax in oRoot.selectNodes("tdSalesOrderTaxes"))
                {
                    SalesOrderTax oTax = new SalesOrderTax();
                    // Example:
                    // <tdSalesOrderTaxes><TaxKey>1</TaxKey><TaxRate>19</TaxRate></tdSalesOrderTaxes>
                    // gives lTaxKey 1 and cTaxRate 19, while cTaxBase and cTaxValue are not
                    // assigned.
                    XmlNode oTemp = oNodeTax.selectSingleNode("TaxKey");
                    if (oTemp != null)
                        oTax.lTaxKey = glCInt(oTemp.text);

                    oTemp = oNodeTax.selectSingleNode("TaxRate");
                    if (oTemp != null)
                        oTax.cTaxRate = gcCCur(oTemp.text);

                    oTemp = oNodeTax.selectSingleNode("TaxBase");
                    if (oTemp != null)
                        oTax.cTaxBase = gcCCur(oTemp.text);

                    oTemp = oNodeTax.selectSingleNode("TaxValue");
                    if (oTemp != null)
                        oTax.cTaxValue = gcCCur(oTemp.text);

                    Taxes.bAdd(oTax);
                }
            }

            // Unlike taxes, every child element of a payment is copied into the payment's bag
            // under its own name.
            if (!oLoadOptions.bNoPayments)
            {
                /************************************************************************************************
                 * Zahlungen
                 ***********************************************************************************************/
                foreach (XmlNode oNodePayment in oRoot.selectNodes("tdSalesOrderPayments"))
                {
                    SalesOrderPayment oPayment = new SalesOrderPayment();
                    foreach (XmlNode oNodePayData in oNodePayment.childNodes())
                        oPayment.oMember.set_Prop(oNodePayData.nodeName, oNodePayData.text);

                    Payments.bAdd(oPayment);
                }
            }

            // Returns true once every enabled section has been read.
            return true;
        }

        /// <summary>
        /// Starts a blank order. OrderDate and BookingDate both take the client's booking date, and
        /// BookingPeriod and Language come from the client properties. No order type is set;
        /// gbInitOrderType does that separately.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo)
        {
            mbClear();
            
            oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
            oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
            oMember.set_Prop("BookingPeriod", oClientInfo.oClientProperties.lCurrentPeriod);
            oMember.set_Prop("Language", oClientInfo.oClientProperties.sCurrentLanguage);
            
            return true;
        }

        ///<summary>
        ///Lädt den Verkaufsauftrag
        ///</summary>
        /// <param name="oClientInfo">
        /// Info des aufrufenden Clients
        /// </param>
        /// <param name="lOrderID">
        /// Schlüssel des Verkaufsauftrages
        /// </param>
        /// <param name="bOnlyInfos"> 
        /// Hinweis, dass nur Informationen geladen werden (für die Vorschau) und nicht alle Angebotspositionen
        /// (mit Attributen und Varianten, etc.)
        /// </param>
        public bool gbLoad(ClientInfo oClientInfo, int lOrderID, bool bOnlyInfos = false)
        {
            // Passes bNoPositions as false, so a full load including positions is the default.
            return gbLoad(oClientInfo, lOrderID, bOnlyInfos, false);
        }

        /// <summary>
        /// Lädt den Verkaufsauftrag
        /// </summary>
        /// <param name="oClientInfo">
        /// Info des aufrufenden Clients
        /// </param>
        /// <param name="lOrderID">
        /// Schlüssel des Verkaufsauftrages
        /// </param>
        /// <param name="bOnlyInfos"> 
        /// Hinweis, dass nur Informationen geladen werden (für die Vorschau) und nicht alle Angebotspositionen
        /// (mit Attributen und Varianten, etc.)
        /// </param>
        /// <param name="bNoPositions"> 
        /// Status, ob die einzelnen Angebotspositionen geladen werden sollen
        /// </param>
        public bool gbLoad(ClientInfo oClientInfo, int lOrderID, bool bOnlyInfos, bool bNoPositions)
        {
            // Passes null load options; the full overload uses defaults for everything except the
            // LoadOptionsObject entry, which it stores only for non-null options.
            return gbLoad(oClientInfo, lOrderID, bOnlyInfos, bNoPositions, null);
        }

        public bool gbLoad(ClientInfo oClientInfo, int lOrderID, bool bOnlyInfos, bool bNoPositions, SalesOrderLoadOptions oLoadOptions)
        {
            // Receives a message from the event handlers through the ref parameter. It is added to
            // oClientInfo.oErrors when a before or after handler vetoes the load.
            string sError = "";

            try
            {
                mbClear();

                string sFilterExpression = "";
                string sField = "";

                // The before-load event can veto the load. Its message goes into the client's
                // error list and false is returned before anything is read.
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Load", gsCStr(lOrderID), this, ref sError))
                {
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }


                // Reads the header row of tdSalesOrders for this OrderID.
                Recordset oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrders", "OrderID=" + lOrderID.ToString(),
                                                               "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // No such order returns false without an error entry, leaving the order cleared.
                if (oRec.EOF)
                    return false;

                // The caller's options are stored in the bag under LoadOptionsObject; nothing is
                // stored when none were given.
                if (oLoadOptions != null)
                    oMember.set_Prop("LoadOptionsObject", oLoadOptions);

                // A non-null TmpXmlOrder column means the whole order comes from that XML. In that
                // case none of the addresses, attribute, position, tax or payment tables are read.
                if (!IsDBNull(oRec.get_Fields("TmpXmlOrder").Value))
                {
                    //Der Angebotsinhalt wird aus dem XML-String geladen
                    if (!gbInitFromXML(oClientInfo, oRec.get_Fields("TmpXmlOrder").sValue, bOnlyInfos, bNoPositions, oLoadOptions))
                        return false;
                }
                else
                {
                    //Der Angebotsinhalt wird aus der Datenbank geladen 
                    if (!DynamicObjectTools.gbInit(oMember, oRec))
                        return false;

                    // Default options for the database path, so the section checks below need no
                    // null test.
                    if (oLoadOptions is null)
                        oLoadOptions = new SalesOrderLoadOptions();

                    // Additional addresses share the order's bag. Only the current, first row of
                    // the result is read, because there is no MoveNext. OrderID and null fields
                    // are not copied.
                    if (!oLoadOptions.bNoAdditionalAddresses)
                    {
                        /************************************************************************************************
                         * Weitere Adressen
                         ***********************************************************************************************/
                        oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderAddresses", "OrderID=" + lOrderID.ToString(),
                                                             "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (!oRec.EOF)
                        {
                            foreach (Field oField in oRec.Fields)
                            {
                                if (oField.Name != "OrderID" && !IsDBNull(oField.Value))
                                    oMember.set_Prop(oField.Name, oField.Value);
                            }
                        }
                    }

                    // Attribute values are stored in one row per record in tdAttributeValues,
                    // selected by an entity filter and this OrderID.
                    if (!oLoadOptions.bNoAttributes)
                    {
                        /***********************************************************************************************
                        * Attribute
                        ***********************************************************************************************/
                        oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", "EntityID=3000 AND RecordID=" + lOrderID.ToString(),
                                                             "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (!oRec.EOF)
                        {
                            foreach (Field oField in oRec.Fields)
                            {
                                sField = LCase(oField.Name);
                                // Only columns whose lower-cased name starts with attr_ are taken,
                                // renamed to Attribute_ plus the rest of the name in lower case.
                                // Example: "Attr_Color" becomes "attr_color", Mid from position 6
                                // gives "color", and the property is "Attribute_color". Unlike
                                // addresses, null values are stored too.
                                if (Left(sField, 5) == "attr_")
                                {
                                    sField = Mid(sField, 6);
                                    oMember.set_Prop("Attribute_" + sField, oField.Value);
                                }
                            }
                        }
                    }                    

                    if (!bNoPositions)
                    {
                        /************************************************************************************************
                         * Positionen
                         ***********************************************************************************************/
                        sFilterExpression = "OrderID=" + lOrderID.ToString();
                        // With bOnlyOnePos the filter is narrowed to that OrderPosID as well. Rows
                        // are sorted by PosIndex, so positions are added in their stored order.
                        if (oLoadOptions.bOnlyOnePos)
                            sFilterExpression = sFilterExpression.gsClauseAnd("OrderPosID=" + oLoadOptions.lOrderPosID.ToString());

                        oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPos", sFilterExpression,
                                                        "", "PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);


                        while (!oRec.EOF) 
                        {
                            SalesOrderPos oPos = new SalesOrderPos();

                            // Each record fills a new position's bag, then gbLoadSub loads its
                            // sub-data. Either failure aborts the load with false, and positions
                            // added so far are kept.
                            if (!DynamicObjectTools.gbInit(oPos.oMember, oRec))
                                return false;

                            if (!oPos.gbLoadSub(oClientInfo, bOnlyInfos, oLoadOptions))
                                return false;

                            // Keeps the InternalTurnover as loaded, or 0, under
                            // PrevInternalTurnover, so later code can compare it with a changed
                            // value.
                            oPos.oMember.set_Prop("PrevInternalTurnover", oPos.oMember.get_cProp("InternalTurnover", 0));

                            Positions.bAdd(oPos);

                            // Advances the recordset; without this call the loop would not end.
                            oRec.MoveNext();
                        }

                    }

                    if (!oLoadOptions.bNoTaxes)
                    {
                        /************************************************************************************************
                         * Steuern
                         ***********************************************************************************************/
                        oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderTaxes", "OrderID=" + lOrderID.ToString(),
                                                             "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


                        while (!oRec.EOF)
                        {
                            SalesOrderTax oTax = new SalesOrderTax();
                            // Taxes are copied field by field into typed members, not into a bag.
                            oTax.lTaxKey = oRec.get_Fields("TaxKey").lValue;
                            oTax.cTaxBase = oRec.get_Fields("TaxBase").cValue;
                            oTax.cTaxRate = oRec.get_Fields("TaxRate").cValue;
                            oTax.cTaxValue = oRec.get_Fields("TaxValue").cValue;

                            Taxes.bAdd(oTax);
                            oRec.MoveNext();
                        }

                    }

                    if (!oLoadOptions.bNoPayments)
                    {
                        /************************************************************************************************
                         * Zahlungen
                         ***********************************************************************************************/
                        oRec = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPayments", "OrderID=" + lOrderID.ToString(),
                                                             "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                        while (!oRec.EOF)
                        {
                            SalesOrderPayment oPayment = new SalesOrderPayment();
                            // Each payment record fills the payment's bag; a failure aborts with
                            // false.
                            if (!DynamicObjectTools.gbInit(oPayment.oMember, oRec))
                                return false;

                            Payments.bAdd(oPayment);

                            oRec.MoveNext();
                        }

                    }
                }


                // Renumbers PosIndex as 0 to n-1 in collection order, for both the XML and
                // database paths. Three positions get 0, 1 and 2 whatever was stored. With no
                // positions the upper bound is -1 and the loop does not run.
                int lCount = Positions.lCount() - 1;
                for (int i = 0; i <= lCount; i++)
                    Positions[i].oMember.set_Prop("PosIndex", i);
                
                // Keeps the division as loaded under TmpOld_DivisionNr; the bOnlyInfos branch
                // below may then reset DivisionNr to 0.
                oMember.set_Prop("TmpOld_DivisionNr", oMember.get_lProp("DivisionNr", 0));
                
                //Angebotsnummer löschen, wenn eine Kopie des Angebotes erstellt wäre. Dann ist bOnlyInfos nämlich auf true gesetzt
                if (bOnlyInfos)
                {
                    // Resets the order's identifiers, number, states and stock and journal links
                    // to 0 or empty, so the loaded content no longer refers to the stored order.
                    oMember.set_Prop("DivisionNr", 0);
                    oMember.set_Prop("OrderID", 0);
                    oMember.set_Prop("OrderNumber", "");
                    oMember.set_Prop("OrderState", 0);
                    oMember.set_Prop("Completed", 0);
                    oMember.set_Prop("SalesOrderERPID", "");
                    oMember.set_Prop("StockSessionID", 0);
                    oMember.set_Prop("InvoiceJournal", 0);

                    //Die Positionen bekommen ebenfalls keine Schlüssel mehr
                    foreach (SalesOrderPos oPos in Positions)
                    {
                        // ReferencePosID must be set from OrderPosID before OrderPosID is zeroed.
                        // Reversing the two lines would store 0 and lose the link to the source
                        // position.
                        oPos.oMember.set_Prop("OrderID", 0);
                        oPos.oMember.set_Prop("ReferencePosID", oPos.oMember.get_lProp("OrderPosID", 0));
                        oPos.oMember.set_Prop("OrderPosID", 0);
                        oPos.oMember.set_Prop("MainPosQuantity", 0);
                        oPos.oMember.set_Prop("StockPosID", 0);

                    }
                }

                // The after-load event can still veto. The data stays loaded, but the message is
                // added to the error list and false is returned.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Load", gsCStr(lOrderID), this, ref sError))
                {
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }

                return true;
            }
            catch (Exception oEx)
            {
                // Exceptions are logged and rethrown, so callers still receive them. Vetoes and
                // missing rows return false without passing through here.
                oClientInfo.LogSysEvent("Error in SalesOrder.gbLoad: " + oEx.Message);

                throw;
            }
        }

        /// <summary>
        /// A VersionID of 0 means the current order and goes through gbLoad. Any other value loads
        /// the XML stored for that version.
        /// </summary>
        public bool gbLoadVersion(ClientInfo oClientInfo, int lOrderID, int lVersionID, bool bOnlyInfos)
        {
            if (lVersionID == 0)
                return gbLoad(oClientInfo, lOrderID, bOnlyInfos);

            // Clears first, so an empty version result leaves an empty order.
            mbClear();

            string sXmlOrder = DataMethods.gsGetDBValue(oClientInfo, "OrderXML", "tdSalesOrderVersions", "VersionID=" + lVersionID.ToString(),
                                            "", PublicEnums.wfEnumDataSources.wfDataSourceData);


            // A missing or empty OrderXML returns false without a log or error entry.
            if (Extensions.bIsNullOrEmpty(sXmlOrder))
            return false;

            // This path raises no load events and uses no load options. The ID reset that gbLoad
            // applies for bOnlyInfos is not done here; bOnlyInfos is only passed on to
            // gbInitFromXML.
            return gbInitFromXML(oClientInfo, sXmlOrder, bOnlyInfos);

        }

        public bool gbInitOrderType(ClientInfo oClientInfo, int lOrderType)
        {
            // Passes bInitTexts as true, so header and footer texts are filled from the order type
            // by default.
            return gbInitOrderType(oClientInfo, lOrderType, true);
        }

        public bool gbInitOrderType(ClientInfo oClientInfo, int lOrderType, bool bInitTexts)
        {
            string sText = "";
            /*************************************************************************************************
             * Anhand des Auftragstyp werden verschiedene Eigenschaften gesetzt und
             * ggfls. überschrieben
             ************************************************************************************************/
            Recordset oRec = DataMethods.grsGetDBRecordset(oClientInfo, "TypeInitials,TypeDesc,TypePrintDesc,ShowDeliveryDate," +
                                                                                        "IsOffer,PaymentConditions,StateOutput," +
                                                                                        "OrderPriceList,OrderDiscountList",
                                                                        "tdSalesOrderTypes", "OrderType=" + lOrderType.ToString(),
                                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // If no type row exists nothing changes and the method still returns true, as it does
            // in every case.
            if (!oRec.EOF)
            {
                // The print description is used when it is not null; otherwise the plain
                // description is used. An empty but non-null print description is still taken.
                if (IsDBNull(oRec.get_Fields("TypePrintDesc").Value))
                    sText = oRec.get_Fields("TypeDesc").sValue;
                else
                    sText = oRec.get_Fields("TypePrintDesc").sValue;

                oMember.set_Prop("OrderType", lOrderType);
                oMember.set_Prop("OrderTypeInitials", oRec.get_Fields("TypeInitials").Value);
                oMember.set_Prop("OrderTypeDesc", sText);
                oMember.set_Prop("ShowDeliveryDate", oRec.get_Fields("ShowDeliveryDate").bValue);

                // A payment condition is applied only when it is positive.
                if (oRec.get_Item("PaymentConditions").lValue > 0)
                    SalesOrderMethods.gbSetPayment(oClientInfo, this, oRec.get_Item("PaymentConditions").lValue);

                // Price and discount lists are overwritten only by nonzero values, so a type with
                // 0 keeps the order's current lists.
                if (oRec.get_Item("OrderPriceList").lValue != 0)
                    oMember.set_Prop("PriceList", oRec.get_Item("OrderPriceList").lValue);                    

                if (oRec.get_Item("OrderDiscountList").lValue != 0)
                    oMember.set_Prop("DiscountList", oRec.get_Item("OrderDiscountList").lValue);

                // Runs after OrderType is set because gbInitTexts reads OrderType from the bag to
                // find the texts.
                if (bInitTexts)
                    gbInitTexts(oClientInfo);

                if (oRec.get_Item("IsOffer").bValue)                    
                {
                    //Gültigkeitsdauer des Angebotes aus den generellen Eigenschaften holen
                    int lValidDays = GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_OfferValidDuration");
                    // ValidTo is the client's booking date plus the configured days; with 30 days
                    // it is 30 days after the booking date. With 0 or less, ValidTo is left
                    // unchanged.
                    if (lValidDays > 0)
                        oMember.set_Prop("ValidTo", oClientInfo.oClientProperties.dtBookingDate.AddDays(lValidDays));
                }


                // The calendar-week flag is only ever set to true here, never reset, so a value
                // from an earlier type stays.
                if (oRec.get_Item("IsOffer").bValue || oRec.get_Item("StateOutput").lValue == 1)
                {
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrdersShowCalendarWeek", false))
                        oMember.set_Prop("ShowDeliveryWeek", true);
                }

                // FinalInvoiceAllPos is likewise only set to true, and only for types with
                // StateOutput 1 when the general property is on.
                if (oRec.get_Item("StateOutput").lValue == 1)
                {
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_FinalInvoiceAllPos", false))
                        oMember.set_Prop("FinalInvoiceAllPos", true);
                }
            }

            // Closes the type recordset.
            oRec.Close();
            oRec = null;

            return true;
        }

        public bool gbInitTexts(ClientInfo oClientInfo)
        {

            // Passes bKeepEmpty as false, so placeholder texts are blanked at the end.
            return gbInitTexts(oClientInfo, false);
        }

        /// <summary>
        /// Fills HeaderText and FooterText from the first level that has a text. The levels are
        /// customer-specific texts, then defaults for the order's division, then defaults for
        /// division 0. At each default level a text ID is looked up, then the text in the order's
        /// language, else the base text.
        /// </summary>
        public bool gbInitTexts(ClientInfo oClientInfo, bool bKeepEmpty)
        {
            string sWhere;
            int lTextID;
            string sText = "";
            string sLanguage;

            bool bHasHeaderText = false;
            bool bHasFooterText = false;

            // Customer texts are looked up only when the order has a customer. Both properties are
            // written even when empty, and the lower levels may later replace them.
            if (oMember.get_lProp("CustomerID", 0) != 0)
            {
                sWhere = "OrderType=" + oMember.get_lProp("OrderType", 0).ToString() + " AND " +
                                "CustomerID=" + oMember.get_lProp("CustomerID", 0).ToString();

                //Erstmal kundenspezifische Texte prüfen
                sText = DataMethods.gsGetDBValue(oClientInfo, "HeaderText", "tdCustomerOrderTexts", sWhere,
                                                "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                oMember.set_Prop("HeaderText", sText);


                if (sText.bIsNotNullOrEmpty())
                    bHasHeaderText = true;


                sText = DataMethods.gsGetDBValue(oClientInfo, "FooterText", "tdCustomerOrderTexts", sWhere,
                                "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                oMember.set_Prop("FooterText", sText);

                if (sText.bIsNotNullOrEmpty())
                    bHasFooterText = true;

                sText = "";
            }

            // An order without a division uses the client's current division for the
            // division-specific defaults.
            int lDivisionNr = oMember.get_lProp("DivisionNr", 0);
            if (lDivisionNr == 0)
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

            sLanguage = oMember.get_sProp("Language", "");

            sWhere = "OrderType=" + oMember.get_lProp("OrderType", 0).ToString() + " AND IsSales=-1 AND DivisionNr=" + lDivisionNr.ToString();
            // Finding a text ID counts as a hit even if both text lookups return empty. When no ID
            // is found, HeaderText is still written as an empty string, replacing the earlier
            // value.
            if (!bHasHeaderText)
            {
                lTextID = DataMethods.glGetDBValue(oClientInfo, "HeaderText", "tdOrderTextDefaults", sWhere, 0,
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lTextID != 0)
                {
                    //Falls vorhanden, den Text in der gewünschten Sprache holen
                    sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTextLanguages", "TextID=" + lTextID.ToString() + 
                                                    " AND Language=" + sLanguage.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // Falls back to the base text when the language has no entry or it is empty.
                    if (sText.bIsNullOrEmpty())
                        sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTexts", "TextID=" + lTextID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    bHasHeaderText = true;
                }

                oMember.set_Prop("HeaderText", sText);
                sText = "";
            }

            // Division 0 defaults serve as the last fallback when neither the customer nor the
            // division level gave a header.
            sWhere = "OrderType=" + oMember.get_lProp("OrderType", 0).ToString() + " AND IsSales=-1 AND DivisionNr=0";
            if (!bHasHeaderText)
            {
                lTextID = DataMethods.glGetDBValue(oClientInfo, "HeaderText", "tdOrderTextDefaults", sWhere, 0,
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTextID != 0)
                {
                    //Falls vorhanden, den Text in der gewünschten Sprache holen
                    sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTextLanguages", "TextID=" + lTextID.ToString() + 
                                                    " AND Language=" + sLanguage.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (sText.bIsNullOrEmpty())
                        sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTexts", "TextID=" + lTextID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    bHasHeaderText = true;
                }

                oMember.set_Prop("HeaderText", sText);
                sText = "";
            }


            sWhere = "OrderType=" + oMember.get_lProp("OrderType", 0).ToString() + " AND IsSales=-1 AND DivisionNr=" + lDivisionNr.ToString();
            // Footer lookup follows the same order as the header: the division level first, then
            // division 0.
            if (!bHasFooterText)
            {
                lTextID = DataMethods.glGetDBValue(oClientInfo, "FooterText", "tdOrderTextDefaults", sWhere, 0,
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lTextID != 0)
                {
                    //Falls vorhanden, den Text in der gewünschten Sprache holen
                    sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTextLanguages", "TextID=" + lTextID.ToString() + 
                                                    " AND Language=" + sLanguage.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (sText.bIsNullOrEmpty())
                        sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTexts", "TextID=" + lTextID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    bHasFooterText = true;
                }

                oMember.set_Prop("FooterText", sText);
            }

            sWhere = "OrderType=" + oMember.get_lProp("OrderType", 0).ToString() + " AND IsSales=-1 AND DivisionNr=0";
            // Last footer fallback. As with the header, an empty result still overwrites
            // FooterText.
            if (!bHasFooterText)
            {
                lTextID = DataMethods.glGetDBValue(oClientInfo, "FooterText", "tdOrderTextDefaults", sWhere, 0,
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTextID != 0)
                {
                    //Falls vorhanden, den Text in der gewünschten Sprache holen
                    sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTextLanguages", "TextID=" + lTextID.ToString() + 
                                                    " AND Language=" + sLanguage.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (sText.bIsNullOrEmpty())
                        sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTexts", "TextID=" + lTextID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    bHasHeaderText = true;
                }

                oMember.set_Prop("FooterText", sText);
            }

            // Handlers of the after event get the order wrapped in a DynamicObject under the key
            // SalesOrder. The event's return value is not checked.
            DynamicObject oObject = new DynamicObject();
            oObject.set_Prop("SalesOrder", this);

            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "InitTexts", "", oObject);

            // Blanks a text equal to "[Leer]" or "[Empty]". Such a placeholder is non-empty, so it
            // counts as found and stops the fallback to lower levels, then ends up empty. Example:
            // a customer header "[Empty]" skips the division defaults and is printed as nothing.
            if (!bKeepEmpty)
            {
                if (oMember.get_sProp("HeaderText", "") == "[Leer]" || oMember.get_sProp("HeaderText", "") == "[Empty]")
                    oMember.set_Prop("HeaderText", "");

                if (oMember.get_sProp("FooterText", "") == "[Leer]" || oMember.get_sProp("FooterText", "") == "[Empty]")
                    oMember.set_Prop("FooterText", "");
            }

            return true;
        }

        public string gsGetNextPositionNumber()
        {
            // Without client info the alternative-position setting is not read, so
            // calculated-price positions never qualify.
            return gsGetNextPositionNumber(null);
        }

        public string gsGetNextPositionNumber(ClientInfo oClientInfo)
        {
            /*************************************************************************************************
             * Ermittelt die letzte verwendete Positionsnummer zur Bestimmung
             * des Folgewertes
             *************************************************************************************************/
            int lPosType;
            string sPosNumber;
            string sInitialPosNumber = "";
            bool bNumberAlternativePos = false;

            // The general property that lets calculated-price positions count is read only when
            // client info is given.
            if (oClientInfo is object)
                bNumberAlternativePos = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_NumberAlternativePos", false);
            
            //Man nimmt die letzte Position mit einer vernünftigen Positionsnummer.
            //Eine vernünftige Positionsnummer ist eine, die im Feld "PosNumber" steht und nicht zu "Text-Positionen" oder "Dummy-Positionen" gehört
            foreach (SalesOrderPos oPos in Positions)
            {
                // Deleted, additional and internal positions are skipped. Among the rest, the last
                // one in collection order with a qualifying type and a non-empty number wins,
                // because the loop keeps overwriting sInitialPosNumber.
                if ((oPos.oMember.get_lProp("PosDeleted", 0) == 0) && 
                    (oPos.oMember.get_lProp("IsAdditional", 0) == 0) &&
                    (!oPos.oMember.get_bProp("IsInternalPos", false)))
                {
                    lPosType = oPos.oMember.get_lProp("PosType", 0);
                    sPosNumber = oPos.oMember.get_sProp("PosNumber", "");
                    if ((lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Article || lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Subtotal ||
                        lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Special || (lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_CalculatedPrice & bNumberAlternativePos)) && 
                        sPosNumber.bIsNotNullOrEmpty())
                    {
                        sInitialPosNumber = sPosNumber;
                    }
                }
            }

            // When no position qualifies, an empty string is passed, and SalesOrderTools decides
            // the first number.
            return SalesOrderTools.gsGetNextPositionNumber(oClientInfo, sInitialPosNumber);
        }

        public string gsGetNextPositionNumberPos(SalesOrderPos oInitialPos)
        {
            // Without client info, calculated-price positions do not qualify as a numbering base.
            return gsGetNextPositionNumberPos(null, oInitialPos);
        }
        
        public string gsGetNextPositionNumberPos(ClientInfo oClientInfo, SalesOrderPos oInitialPos)
        {
            /*************************************************************************************************
             * Ermittelt die Positionsnummer zur Übergebenen Position als Basis für die Berechnung
             * einer Folgenummer, die der jeweiligen Hierarchiestufe entspricht
             *************************************************************************************************/
            SalesOrderPos oPos;
            int lPosType;
            string sPosNumber;
            int lDiscountLevel = 0;
            int lCount;
            int i;
            bool bNumberAlternativePos = false;

            if (oClientInfo is object)
                bNumberAlternativePos = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_NumberAlternativePos", false);

            // Without a reference position the result is the same as gsGetNextPositionNumber.
            if (oInitialPos is null)
            {
                return gsGetNextPositionNumber(oClientInfo);
            }
            else
            {
                lCount = Positions.lCount();
                // Searches backwards for the reference position by OrderPosID and keeps its index
                // in lCount, so the scans below look only at positions before it. When no match is
                // found, lCount stays the position count and all positions are scanned.
                for (i = lCount - 1; i >= 0; i += -1)
                {
                    oPos = Positions[i];
                    if (oPos.oMember.get_lProp("OrderPosID", 0) == oInitialPos.oMember.get_lProp("OrderPosID", 0))
                    {
                        lCount = i;
                        break;
                    }
                }

                //Möglicher Nachfolger eines Rabattes?
                if (oInitialPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Special && oInitialPos.oMember.get_lProp("DiscountType", 0) == (int)PublicEnums.wfEnumSalesDiscountTypes.clngDiscountType_Standard)
                {
                    for (i = lCount - 1; i >= 0; i += -1)
                    {
                        oPos = Positions[i];
                        if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                        {
                            // Trace: [Text "2", Article, initial discount] reaches Text at level 0
                            // and returns "2". Trace: [Text "1", Article, Discount A, initial
                            // discount] gives level -1 at A, then the text raises it to 0 without
                            // returning, and the fallback loop runs.
                            if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Special && oPos.oMember.get_lProp("DiscountType", 0) == (int)PublicEnums.wfEnumSalesDiscountTypes.clngDiscountType_Standard)
                            {
                                //Andere Rabatte verringern den später zurückgelieferten Level um 1
                                lDiscountLevel--;
                            }
                            else if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Text)
                            {
                                //Die erste Textposition ohne offene Rabatte stoppt die Suche und liefert ihre Nummer zurück
                                if (lDiscountLevel == 0)
                                {
                                    return oPos.oMember.get_sProp("PosNumber", "");
                                }
                                else
                                {
                                    lDiscountLevel++;
                                }
                            }
                        }
                    }
                }

                //Sonst letzte vernünftige Positionsnummer füllt retour, unter den bisher geprüften Positionen (Dummypositionen, Textpositionen, etc. werden ignoriert).
                for (i = lCount - 1; i >= 0; i += -1)
                {
                    oPos = Positions[i];
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0 
                        && (!oPos.oMember.get_bProp("IsInternalPos", false)))
                    {
                        lPosType = oPos.oMember.get_lProp("PosType", 0);
                        sPosNumber = oPos.oMember.get_sProp("PosNumber", "");
                        if ((lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Article || lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Subtotal ||
                            lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Special || (lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_CalculatedPrice & bNumberAlternativePos)) &&
                            sPosNumber.bIsNotNullOrEmpty())
                        {
                            // A qualifying numbered position yields the number following its own.
                            return SalesOrderTools.gsGetNextPositionNumber(oClientInfo, sPosNumber);
                        }
                        else if (lPosType == (int)PublicEnums.wfEnumSalesPosTypes.clngPosType_Text)
                        {
                            //Subpositionen von Textpositionen (sind Rabatte oder Aufschlag) sollten auf jeden Fall
                            //gesondert numeriert werden
                            return SalesOrderTools.gsGetNextPositionNumber(oClientInfo, sPosNumber + ".0");
                        }

                    }
                }

                //Falls bisher völlig ohne Ergebnis, die Position in der Wurzelebene einordnen
                return SalesOrderTools.gsGetNextPositionNumber(oClientInfo, "");
            }
        }

        /// <summary>
        /// Resets the order before a load or new order. The collections become null and are
        /// recreated empty on the next access. The bag is cleared in place, so a reference to
        /// oMember taken earlier still points to the live bag.
        /// </summary>
        private bool mbClear()
        {
            /*************************************
            ' Intialisiert das Angebotsobjekt
            '************************************/
            moPositions = null;
            moTaxes = null;
            moPayments = null;

            // gbClear removes all header properties, including LoadOptionsObject and any Tmp
            // entries set by an earlier load.
            oMember.gbClear();

            return true;
        }
    }
}
