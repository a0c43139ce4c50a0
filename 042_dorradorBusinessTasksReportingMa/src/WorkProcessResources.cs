using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
    class WorkProcessResources : IRptInterface
    {
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // Rückgabewert: Klasse mit Spalteninformationen für Char-Report

            clsRptHeader cls = new clsRptHeader();

            // Pflichtfeld: Der Reportheader wird mit jeder Reportseite angezeigt. Die Überschriften bleiben also auf1
            // der ganzen Seite stehen.
            // gAddItem fügt einen Eintrag mit allen Eigenschaften zu einer Spalte hinzu.

            // Hinweis: Bei Charreports muss gbTranslateDescriptions() auch auf Spaltennamen angewendet werden.

            cls.gAddItem("100", "Arbeitsgang", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("300", "Arbeitsgang Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("100", "Stücklistennummer", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            cls.gAddItem("300", "Stückliste Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);

            cls.gbTranslateDescriptions(oClientInfo);

            return cls;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Rückgabewert: Das ausgefilterte Datenset. Das Loop muss hier gemacht werden, und der Report nur die Daten anzeigen.
            // Das Datenset muss hinsichtlich der Felder zu den Spalten im RepHeader (gAddHeaderItem()) übereinstimmen!

            int lPageSize = Settings.glGetPageSize(oClientInfo);

            var sFields = "r.ResourceID as RptGroupResource,wpr.WorkProcessID as EntityWorkProcesses,wp.WorkProcessNumber,wp.Name1,c.ComponentID AS EntityComponents,c.ComponentNumber,c.DescriptionText";
            var sTables = "tdWorkProcessResources wpr " +
                "INNER JOIN tdWorkProcesses wp ON wpr.WorkProcessID=wp.WorkProcessID " +
                "INNER JOIN tdResources r ON r.ResourceID=wpr.ResourceID " +
                "LEFT JOIN tdComponentPos cp " +
                "INNER JOIN tdComponents c ON c.ComponentID=cp.ComponentID " +
                "ON cp.ComponentPosTypeID=3 " +
                "AND cp.ReferenceKeyID=wpr.WorkProcessID";
            var sClause = this.msGetClause(oClientInfo, sParams);
            var sSort = "r.ResourceDesc,c.DescriptionText,wp.WorkProcessNumber";

            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, string.Empty, sSort);
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Wenn alle Daten am Ende einer Reportdatei noch gescrollt werden sollen, muss hier die Anzahl
            // der Seiten zurückgegeben werden!
            // Argumente:
            // --Wert-- ClientInfo-Objekt mit den Benutzer-Zugriffsrechten
            // --Wert-- String, der die Parameter übergibt
            // --Referenz (Beschreibung voranstellen, um es nicht zu vergessen!)-- Informationstext, der sich auf die Daten bezieht (z. B. Anzahl:)
            // Rückgabewert: Anzahl der Seiten des Reports

            string sTables = "tdWorkProcessResources wpr " +
                "INNER JOIN tdWorkProcesses wp ON wpr.WorkProcessID=wp.WorkProcessID " +
                "INNER JOIN tdResources r ON r.ResourceID = wpr.ResourceID " +
                "LEFT JOIN tdComponentPos cp " +
                "INNER JOIN tdComponents c ON c.ComponentID=cp.ComponentID " +
                "ON cp.ComponentPosTypeID=3 " +
                "AND cp.ReferenceKeyID=wpr.WorkProcessID";
            var recordCount = DataMethods.glGetDBCount(oClientInfo, sTables, this.msGetClause(oClientInfo, sParams));
            if (recordCount > 0)
            {
                // Die Anzahl der Seiten zurückgeben
                return ((recordCount - 1) / Settings.glGetPageSize(oClientInfo)) + 1;
            }
            else
                return 0;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // Rückgabewert: Titel des Reports oder Dokuments im Browser oder Preview
            return Dictionary.gsTranslate(oClientInfo, "Ressourcen in Arbeitsgängen");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Rückgabewert: InfoText am Ende des Reports. Wird nicht angezeigt, wenn leerer String zurückgegeben wird.

            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfInfoGroupHeader)
            {
                // Infotext für GroupHeader
                var lRsG = XmlFunctions.glGetXMLTextValue(sParams, "RptGroupValue", 0);
                return "$EntityResources$" + Entities.gsGetEntityDesc(oClientInfo, Entities.gsGetEntityName(oClientInfo, 9500), lRsG);
            }
            else
                return string.Empty;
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

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Rückgabewert: String mit dem filternden Clause

            string filter = XmlFunctions.gsGetXMLText(sParams, "txtResourceID", "");
            if (string.IsNullOrEmpty(filter)) return string.Empty;
            else
                return "wpr.ResourceID=" + DataTypeFunctions.glCInt(filter).ToString();


        }
    }
}
