using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;
using dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
    public class ProductionOrders : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string gsGetRptCaptionRet = default;

            // Rückgabewert: Titel des Reports oder Dokuments im Browser oder Preview
            gsGetRptCaptionRet = Dictionary.gsTranslate(oClientInfo, "Produktionsauftragsliste");

            return gsGetRptCaptionRet;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Rückgabewert: InfoText am Ende des Reports. Wird nicht angezeigt, wenn leerer String zurückgegeben wird.
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            // Rückgabewert: Klasse mit Spalteninformationen für Char-Report

            clsRptHeader cls = new clsRptHeader();

            // Pflichtfeld: Der Reportheader wird mit jeder Reportseite angezeigt. Die Überschriften bleiben also auf1
            // der ganzen Seite stehen.
            // gAddItem fügt einen Eintrag mit allen Eigenschaften zu einer Spalte hinzu.

            // Hinweis: Bei Charreports muss gbTranslateDescriptions() auch auf Spaltennamen angewendet werden.

            cls.gAddItem("90", "PA Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("90", "Stückliste", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);

            cls.gAddItem("60", "Start", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("60", "Ende", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("80", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.alRight);
            cls.gAddItem("80", "Fertig", wfIRptInterface.PublicEnums.wfEnumAligns.alRight);

            cls.gAddItem("30", "Einheit", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("70", "Referenz", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);

            cls.gbTranslateDescriptions(oClientInfo);

            return cls;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs = default;
            Recordset rsRet = default;
            string ssql = string.Empty;
            string sClause = string.Empty;
            string sOrder = string.Empty;
            int lPageSize = default;
            string sTarget = string.Empty;
            string sOrderView = string.Empty;
            int lNextState = default;
            int lFinalState = default;
            decimal cStarted = default;
            decimal cFinished = default;
            decimal CalcQuantity = default;
            XmlDocument xmlREPDATA;
            decimal hiddenDecUnitConv = default;

            // Argumente:
            // --Wert-- ClientInfo-Objekt mit den Benutzer-Zugriffsrechten
            // --Wert-- String, der die Parameter übergibt
            // --Wert-- Seitennummer die der Report geholt werden muss

            // Rückgabewert: Das ausgefilterte Datenset. Das Loop muss hier gemacht werden, und der Report nur die Daten anzeigen.
            // Das Datenset muss hinsichtlich der Felder zu den Spalten im RepHeader (gAddHeaderItem()) übereinstimmen!

            xmlREPDATA = new XmlDocument();
            if (xmlREPDATA.loadXML(sParams))
            {
                try
                {
                    CalcQuantity = DataTypeFunctions.gcCCur(xmlREPDATA.selectSingleNode("//txtOrderPrintQuantity").text);
                }
                catch (Exception)
                {
                    CalcQuantity = 0;
                }
            }

            lPageSize = Settings.glGetPageSize(oClientInfo);

            sTarget = Dictionary.gsTranslate(oClientInfo, "Netto");
            sOrderView = Dictionary.gsTranslate(oClientInfo, "Brutto");


            ssql = "SELECT po.ProductionOrderID as EntityProductionOrders, po.OrderNumber, c.DescriptionText, c.ComponentID as EntityComponents, c.ComponentNumber, po.StartDate, po.EndDate, 0 as Quantity, 0 as EndQuantity, c.ComponentUnit, c.BaseUnit as HIDDENBaseUnit, c.ProductID as HIDDENProductID,0 as Entity_hiddenEntityType, '' as RefNumber, '' as hiddenEntityType, 0 as CalcQuantity FROM tdProductionOrders po INNER JOIN tdComponents c ON po.ComponentID=c.ComponentID";

            sClause = msGetClause(oClientInfo, sParams);

            if (sClause.bIsNotNullOrEmpty())
                ssql += " WHERE " + sClause;


            // Anhand der Report-Params ordnen
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");

            // Den SQL-Befehl vervollständigen
            if (sOrder.bIsNotNullOrEmpty() && Regex.IsMatch(sOrder, @"^[\w\.\[\], ]+$"))
            {
                ssql += " ORDER BY " + sOrder;

                // ASC oder DESC aus ViewSetLists holen
                sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrderView", "");
                if (!Regex.IsMatch(sOrder ?? "", @"^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase))
                    sOrder = "";
                ssql += " " + sOrder;

            }

            // Den SQL-Befehl an die Datenbank schicken.
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, ssql);

            rsRet = DataTools.grsCopyRecordset(rs);

            while (!rsRet.EOF)
            {
                // Ist der Auftrag zu 100% fertig (final gemeldet)?
                lNextState = Functions.glGetProductionOrderNextStateID(oClientInfo, rsRet.get_Fields("EntityProductionOrders").lValue, 0, 0, false);
                lFinalState = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsOrderState=-1 AND IsFinal=-1");
                cStarted = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "ProductionOrderID=" + rsRet.get_Fields("EntityProductionOrders").lValue + " AND StateID=" + lNextState);
                cFinished = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "ProductionOrderID=" + rsRet.get_Fields("EntityProductionOrders").lValue + " AND StateID=" + lFinalState);
                rsRet.get_Fields("Quantity").Value = cStarted;
                rsRet.get_Fields("EndQuantity").Value = cFinished;

                rsRet.get_Fields("CalcQuantity").Value = CalcQuantity;

                string sRefNumber = "";
                int lRelatedOrderID = DataMethods.glGetDBValue(oClientInfo, "MainProductionOrderID", "tdProductionOrders", "ProductionOrderID=" + rsRet.get_Fields("EntityProductionOrders").lValue);
                if (lRelatedOrderID != 0)
                {
                    // Referenz auf einen Hauptauftrag ermittelt. Nummer anzeigen.
                    rsRet.get_Fields("Entity_hiddenEntityType").Value = lRelatedOrderID;
                    rsRet.get_Fields("hiddenEntityType").Value = "ProductionOrders";
                    sRefNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + lRelatedOrderID);
                }

                lRelatedOrderID = DataMethods.glGetDBValue(oClientInfo, "SalesOrderPosID", "tdProductionOrders", "ProductionOrderID=" + rsRet.get_Fields("EntityProductionOrders").lValue);
                if (lRelatedOrderID != 0)
                {
                    //Referenz auf einen Verkaufsauftrag ermittelt.
                    rsRet.get_Fields("Entity_hiddenEntityType").Value = lRelatedOrderID;
                    rsRet.get_Fields("hiddenEntityType").Value = "SalesOrders";
                    sRefNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders SO INNER JOIN tdSalesOrderPos SOP ON SOP.OrderID=SO.OrderID", "OrderPosID=" + lRelatedOrderID);
                }

                rsRet.get_Fields("RefNumber").Value = sRefNumber;

                if (rsRet.get_Fields("HIDDENBaseUnit").sValue != rsRet.get_Fields("ComponentUnit").sValue)
                {
                    // Auftragsmenge für Umrechnung in Einheit bringen
                    // ACHTUNG: Umgekehrte Varianten sind NICHT eindeutig! z.B. Stück -> Sets - welches Set ist gemeint??? Auf keinen Fall cInverse=True!
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, rsRet.get_Fields("Quantity").cValue, rsRet.get_Fields("ComponentUnit").sValue, rsRet.get_Fields("HIDDENProductID").lValue, ref hiddenDecUnitConv);
                    rsRet.get_Fields("Quantity").Value = hiddenDecUnitConv;
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, rsRet.get_Fields("EndQuantity").cValue, rsRet.get_Fields("ComponentUnit").sValue, rsRet.get_Fields("HIDDENProductID").lValue, ref hiddenDecUnitConv);
                    rsRet.get_Fields("EndQuantity").Value = hiddenDecUnitConv;
                }

                rsRet.MoveNext();
            }

            // Das Recordset zurückgeben
            return rsRet;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Rückgabewert: Klasse mit allen Einträgen für Footer von Chartreports

            // sRepeatParam: Enthält alle verwendeten Argumente des Reports, die für Grandtotal und Sub-Footer mit übergeben
            // werden sollen. Sollen die gleichen Parameter übergeben werden, einach leeren String zurückgeben.

            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Rückgabewert: Klasse mit allen Einträgen für Footer (Sub-Total) von Chartreports

            // Sub-Footer ist schon ab Version 4.60 nicht mehr vonnöten und kann auch im Template nicht mehr definiert werden. Die Funktion bleibt als Leerfunktion bestehen
            // um etwaige Kundenlösungen nicht umschreiben zu müssen. Kann bei Gelegenheit beliebig gelöscht werden.

            return null;
        }



        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {

            // Wenn alle Daten am Ende einer Reportdatei noch gescrollt werden sollen, muss hier die Anzahl
            // der Seiten zurückgegeben werden!

            // Rückgabewert: Anzahl der Seiten des Reports

            int lPageSize = default;
            int lSize = default;
            int lRecs = default;
            int lPages = default;
            string ssql = string.Empty;

            lPageSize = Settings.glGetPageSize(oClientInfo);

            // Es müssen alle benötigten Datenbankobjekte hier noch ein zusätzliches mal angegeben werden.

            lRecs = DataMethods.glGetDBCount(oClientInfo, "tdProductionOrders po INNER JOIN tdComponents c ON po.ComponentID=c.ComponentID", msGetClause(oClientInfo, sParams));
            if (lRecs > 0)
            {
                lSize = lPageSize;
                // Die Anzahl der Seiten zurückgeben
                lPages = (lRecs - 1) / lSize + 1;
                return lPages;
            }
            else
                return 0;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = string.Empty;
            string sBuild = string.Empty;
            var sVal1 = string.Empty;
            var sVal2 = string.Empty;

            var xmlREPDATA = new XmlDocument();
            xmlREPDATA = new XmlDocument();
            xmlREPDATA.loadXML(sParams);

            // Bisherige Filterung durch Masken holen
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            // und die Datenbankobjekte filtern
            sBuild = "txtOrderNumberFromExt" + ":OrderNumber>='$1';" + "txtOrderNumberToExt" + ":OrderNumber<='$1' ;" + "txtComponentNumberFromExt" + ":ComponentNumber>='$1';" +
                                                    "txtComponentNumberToExt" + ":ComponentNumber<='$1'";

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sBuild, sParams));

            // Checkbox beachten: Wird Checkbox gesetzt, erscheinen auch fertiggemeldete Aufträge.
            // Wird die Checkbox nicht gesetzt, werden fertiggemeldete Aufträge nicht beachtet, da irrelevant, nur die noch offenen Aufträge interessieren.
            XmlNode Node = xmlREPDATA.selectSingleNode("//chkShowFinalized");
            bool bShowFinalized = Node is object ? DataTypeFunctions.gbCBool(Node.text) : false;
            if (!bShowFinalized)
                sClause = DataTools.gsClauseAnd(sClause, "IsFinalized=0");

            return sClause;
        }
    }
}
