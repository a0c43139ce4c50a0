/*
 * Builds a paged report of address records that have no sales contact matching the chosen contact
 * filters. The caption, column header, row pages and page count are each served through the
 * IRptInterface members. The body query and the count query both append the WHERE text built by
 * msGetClause from the XML parameter string, so the page count covers the same rows the body pages
 * through. Both read the page size from the reporting page-size setting. Footers are null and info
 * strings are empty.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;




namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class NoContactsList : IRptInterface
    {

        #region Report-Eigenschafts-Methoden

       

        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // Hinweis: Aufbau der Params-Parameter: Siehe Anbindung IRptProperties

            string szRptCaption;
            // The fixed caption text is translated for the client before it is returned.
            szRptCaption = Dictionary.gsTranslate(oClientInfo, "Adressen ohne Kontakte");

            return szRptCaption;
        }


        /// <summary>
        /// Returns an empty string for every info string kind, whatever the parameters.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Hinweis: Aufbau der Params-Parameter: Siehe Anbindung IRptProperties

           
            return "";
        }



        #endregion Report-Eigenschafts-Methoden


        #region Report-File-Methoden


        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;
           

            oRptHeader = new clsRptHeader();

            // The nine columns follow the same order as the nine SELECT columns after
            // EntityAddresses in grsGetRptBody.
            oRptHeader.gAddItem("100", "Nummer");
            oRptHeader.gAddItem("*", "Kurzbezeichnung");
            oRptHeader.gAddItem("120", "Name");
            oRptHeader.gAddItem("120", "Zusatz");
            oRptHeader.gAddItem("50", "Land");
            oRptHeader.gAddItem("50", "PLZ");
            oRptHeader.gAddItem("100", "Ort");
            oRptHeader.gAddItem("100", "Straße");
            oRptHeader.gAddItem("100", "Telefon");

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            
            return oRptHeader;
        }


        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRecordset;
            string sSQL;
            string szTemp;

            // The reporting page size is turned into a string here and converted back to an
            // integer when the page is fetched.
            szTemp = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            sSQL = "SELECT tdAddresses.AddressID AS EntityAddresses, tdAddresses.AddressNumber, tdAddresses.Matchcode, tdAddresses.Name1, tdAddresses.Name2, tdAddresses.Country, tdAddresses.PostalCode, tdAddresses.City, tdAddresses.Street, tdAddresses.PhoneNr ";
            sSQL += "FROM tdAddresses ";

            string szOrderClause;
            szOrderClause = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // The sort text is kept only if it holds nothing but word characters, dots,
            // whitespace, commas and square brackets, so "tdAddresses.Name1, tdAddresses.City"
            // passes, while text with a quote or semicolon is dropped and the query gets no ORDER
            // BY. A null value is tested as an empty string.
            if (!System.Text.RegularExpressions.Regex.IsMatch(szOrderClause ?? "", @"^[\w\.\s,\[\]]*$")) szOrderClause = "";

            string szClause;
            szClause = msGetClause(oClientInfo, sParams);
            // The WHERE keyword is added only when the built clause is not empty.
            if (szClause.bIsNotNullOrEmpty()) sSQL += " WHERE " + msGetClause(oClientInfo, sParams);

            if (szOrderClause.bIsNotNullOrEmpty()) sSQL += " ORDER BY " + szOrderClause;
            // Fetches only the rows of page lPage, using the page size read above.
            rsRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(szTemp), sSQL);

            return rsRecordset;
        }

      


        /// <summary>
        /// This report has no footer, so null is returned.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }


        /// <summary>
        /// No group footers either, so null is returned for every group value.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }


        #endregion REPORT-File-Methoden



        #region Paging-Methoden

        
        /// <summary>
        /// Counts the filtered addresses and turns that count into a number of pages; sInfoText is
        /// left unchanged.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount,lPageSize;
            
            string sSQL;
            Recordset rsRecordset;
            
            sSQL = "";

            // Uses the same table and filter as the body query but has no ORDER BY, because only
            // the count is read.
            sSQL = "SELECT Count(tdAddresses.AddressID) AS lCount FROM tdAddresses ";
           

            string szClause;
            szClause = msGetClause(oClientInfo, sParams);
            if (szClause.bIsNotNullOrEmpty()) sSQL += " WHERE " + msGetClause(oClientInfo, sParams);
           
            rsRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            lCount = rsRecordset.get_Fields("lCount").lValue;
            // With zero matching rows the result is 0 pages and the page size is not read.
            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                // Rounds up: 45 rows with a page size of 20 give (44 / 20) + 1 = 3 pages, and 40
                // rows give (39 / 20) + 1 = 2.
                return ((lCount - 1) / lPageSize) + 1;
            }
            else return 0;
        }




        #endregion Paging-Methoden


        #region Hilfsmethoden (private)

        /// <summary>
        /// Joins every address filter and the contact exclusion into one AND-combined condition,
        /// used by both the body query and the page count.
        /// </summary>
        string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string szClause = "";
            string szXMLFields;

            // Each entry pairs an XML field name with a condition in which $1 takes that field's
            // value, and the entries are separated by semicolons.
            szXMLFields = "txtMatchcodeFrom:tdAddresses.Matchcode>='$1';txtMatchcodeTo:tdAddresses.Matchcode<='$1'";
            szClause = szClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(szXMLFields, sParams));

            szXMLFields = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
            szClause = szClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(szXMLFields, sParams));

            szXMLFields = "txtRepresentative:tdAddresses.AddrRepresentativeID=$1";
            szClause = szClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(szXMLFields, sParams));

            //Branche muss zuerst einzeln geholt werden (Alt-Code 2.6x, nicht löschen, ist so in XML gespeichert)
            Int16 nTemp;
            String sIndustry = XmlFunctions.gsGetXMLText(sParams, "txtIndustry");
            // The industry value goes through glCInt, so only an integer reaches the EXISTS
            // condition on tdAddressSectors.
            if (sIndustry.bIsNotNullOrEmpty())
                szClause = szClause.gsClauseAnd("EXISTS (SELECT i.AddressID FROM tdAddressSectors i WHERE i.AddressID=tdAddresses.AddressID AND i.IndustrySectorID = " + sIndustry.glCInt().ToString() + ")");

            // Adresskategorie nur als Nummer vom DropDown holen
            nTemp = (short)DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboUse"));
            // A value of 1, or any value other than 2 to 5, adds no category condition, so all
            // addresses stay in.
            switch (nTemp)
            {
                case 1: // Alle Adressen
                    break;
                case 2: // Kunden
                    szClause = szClause.gsClauseAnd("tdAddresses.AddressID IN (SELECT AddressID FROM tdCustomers)");
                    break;

                case 3: // Lieferanten
                    szClause = szClause.gsClauseAnd("tdAddresses.AddressID IN (SELECT AddressID FROM tdSuppliers)");
                    break;

                case 4: // Interessenten
                    szClause = szClause.gsClauseAnd("tdAddresses.AddressID IN (SELECT AddressID FROM tdProspects)");
                    break;

                case 5: // Mitarbeiter
                    szClause = szClause.gsClauseAnd("tdAddresses.AddressID IN (SELECT AddressID FROM tdRepresentatives)");
                    break;
            }
            // Adressen-XML-Filterclause
            szClause = szClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams, "FilterClause"));

            // Recordlevel Security
            szClause = szClause.gsClauseAnd(EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"Addresses", ""));
           
            // The conditions above apply to the address itself, while szClauseSub gathers
            // conditions on the contacts subquery. It starts with the link between each contact
            // and the outer address row.
            string szTxtFrom;
            string szTxtTo;
            string szClauseSub = "tdAddresses.AddressID=tdSalesContacts.AddressID";
            szTxtFrom = XmlFunctions.gsGetXMLText(sParams, "txtContactDateFrom");
            szTxtTo = XmlFunctions.gsGetXMLText(sParams, "txtContactDateTo");
            // Each date limit is applied only when the parameter text is a valid date, and
            // gsDate2Sql converts it first.
            if (szTxtFrom.IsDate()) szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.ContactDate >=" + szTxtFrom.gsDate2Sql());
            if (szTxtTo.IsDate()) szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.ContactDate <=" + szTxtTo.gsDate2Sql());


            //Kontaktart muss zuerst einzeln geholt werden (Alt-Code 2.6x, nicht löschen, ist so in XML gespeichert)
            sIndustry = XmlFunctions.gsGetXMLText(sParams, "cboContactType");
            // sIndustry is reused for each contact field. Numeric fields pass through glCInt, and
            // the user name goes through gsStr2Sql.
            if (sIndustry.bIsNotNullOrEmpty())
                szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.ContactType = " + sIndustry.glCInt().ToString());

            sIndustry = XmlFunctions.gsGetXMLText(sParams, "cboContactTopic");
            if (sIndustry.bIsNotNullOrEmpty())
                szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.ContactTopic = " + sIndustry.glCInt().ToString());


            sIndustry = XmlFunctions.gsGetXMLText(sParams, "cboContactResult");
            if (sIndustry.bIsNotNullOrEmpty())
                szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.ContactResult = " + sIndustry.glCInt().ToString());

            sIndustry = XmlFunctions.gsGetXMLText(sParams, "txtSalesProject");
            if (sIndustry.bIsNotNullOrEmpty())
                szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.SalesProject = " + sIndustry.glCInt().ToString());

            sIndustry = XmlFunctions.gsGetXMLText(sParams, "cboUserName");
            if (sIndustry.bIsNotNullOrEmpty())
                szClauseSub = szClauseSub.gsClauseAnd("tdSalesContacts.UserName = " + sIndustry.gsStr2Sql());


            // An address is listed only when no contact row meets all the sub-conditions. For
            // example, with a date range of one month, an address whose only contacts fall outside
            // that month still appears.
            szClause = szClause.gsClauseAnd(" NOT EXISTS(SELECT * FROM tdSalesContacts WHERE " + szClauseSub + ") ");
            return szClause;
        }



        #endregion Hilfsmethoden (private)

    }
}
