/*
 * Builds an address list report for the reporting framework through the IRptInterface members: a
 * translated caption, a column header, a page count and the paged body recordset. Every member
 * reads its options from the XML parameter string, so the header and the body must get the same
 * sParams to agree on their columns. The body queries one page of addresses using the WHERE clause
 * from msGetClause, which also drives the page count. When memos or contacts are requested, the
 * body copies each address into a new recordset and adds one row per contact and, where needed, a
 * memo row. There are two layouts: a compact one with HTML-formatted address, contact and phone
 * blocks, and a column layout with one field per address or contact attribute.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
/// <summary>
/// Has no fields, so each interface call recomputes everything from its own ClientInfo and
/// parameter XML.
/// </summary>
public class AddressesList : IRptInterface
{
    string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
        // The German caption is the lookup key passed to the dictionary, which returns the
        // translation for the client.
        string sCaption = Dictionary.gsTranslate(oClientInfo, "Adressenliste");

        return sCaption;
    }

    string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
        // No info strings of any kind are provided; callers always get an empty string.
        return "";
    }

    clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
        clsRptHeader oRptHeader = new clsRptHeader();
        short nUse;
        bool bColumnLayout;

        // A checkbox option counts as set whenever its XML element holds any text; a missing
        // element reads as the empty default and means off.
        bool bShowContacts = XmlFunctions.gsGetXMLText(sParams, "chkShowContacts", "").bIsNotNullOrEmpty();
        bool bShowMemos = XmlFunctions.gsGetXMLText(sParams, "chkShowMemos", "").bIsNotNullOrEmpty();
        bColumnLayout = XmlFunctions.gsGetXMLText(sParams, "chkColumnLayout", "").bIsNotNullOrEmpty();
        // cboUse must hold a number, because Convert.ToInt16 throws FormatException on the empty
        // default.
        nUse = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboUse", ""));

        // Value 1 (customers only) puts the customer number first, matching the CustomerNumber
        // column that the body selects ahead of the address columns.
        if (nUse == 1) oRptHeader.gAddItem("25", "KundenNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "");
        // Compact layout: address, optional contact and communication blocks, in the same order
        // the body fills fldColumnAddress, fldColumnContact and fldColumnPhone.
        if (!bColumnLayout)
        {
            oRptHeader.gAddItem("100", "Adresse", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "");
            if (bShowContacts) oRptHeader.gAddItem("100", "Ansprechpartner", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "");
            oRptHeader.gAddItem("100", "Kommunikation", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "");
            // In this branch the German captions are added first and translated in place
            // afterwards; the column branch translates its arrays before adding them.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
        }
        else
        {
            // Index 0 (Memo) and index 1 (Ansprechpartner) are not address columns; the remaining
            // 27 captions follow the order of the 27 address columns in the column-layout SQL,
            // from Matchcode to the representative matchcode.
            string[] vntFld = StringFunctions.Split("Memo,Ansprechpartner,Kurzbezeichnung,Adressnummer,Name,Name (Zusatz),Straße,Straße (Zusatz),PLZ,Ort,Land (Post),Land,Postfach,PF-PLZ,PF-Ort,E-Mail,Homepage,Telefon,Telefon 2,Telefon (privat),Mobiltelefon,Autotelefon,Telefax,Kommunikation 1,Kommunikation 2,Kommunikation 3,Kommunikation 4,Briefanrede,Vertriebspartner", ",");
            Dictionary.gbTranslateArray(oClientInfo, ref vntFld);
            // Starting at 2 skips Memo and Ansprechpartner, so the 29 entries yield indices 2 to
            // 28, which is 27 headers.
            for (int nFld = 2; nFld <= vntFld.Length - 1; nFld++)
            {
                oRptHeader.gAddItem("100", vntFld[nFld], wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "", 2);
            }
            // Portal and Inaktiv match the two CASE columns appended to the column-layout SQL,
            // which hold 'x' or an empty string.
            oRptHeader.gAddItem("50", "Portal", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlCenter, "", 512);
            oRptHeader.gAddItem("50", "Inaktiv", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlCenter, "", 512);

            // The memo header comes after Portal and Inaktiv and before the contact headers, the
            // same order in which the body appends Memotext and the 15 contact fields.
            if (bShowMemos) oRptHeader.gAddItem("100", vntFld[0], wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "");
            if (bShowContacts)
            {
                // 15 captions, one per column of the column-layout contact query, from form of
                // address to company city.
                vntFld = StringFunctions.Split("Anspr. Anrede,Anspr. Titel,Anspr. Vorname,Anspr. Nachname,Anspr. Briefanrede,Anspr. Tel,Anspr. Fax,Anspr. Mobil,Anspr. EMail,Anspr. Gruppe,Anspr. Position,Anspr. Abteilung,Anspr. Straße,Anspr. PLZ, Anspr. Ort", ",");
                Dictionary.gbTranslateArray(oClientInfo, ref vntFld);
                for (int nFld = 0; nFld <= vntFld.Length - 1; nFld++)
                {
                    oRptHeader.gAddItem("100", vntFld[nFld], wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "", 2);
                }
            }
        }

        return oRptHeader;
    }

    /// <summary>
    /// Returns one page of report rows. Without memos and contacts it returns the address query
    /// result as is. Otherwise it builds a new recordset, which can hold more rows than the page
    /// size because each address may expand into several contact and memo rows.
    /// </summary>
    Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
        Recordset rsAdresses, rsContacts, rsData;
        string sClause, sSQL, sOrder, sPhoneNr;
        bool bColumnLayout, bNewContact;
        bool bUseCustomer, bShowMemos, bShowContacts;
        int lPageSize;
        Field oFld;
        short nUse;
        string sClausePerm = "";
        // chkShowInactive only affects contacts, where it drops the tdContacts.InActive=0
        // condition; inactive addresses are handled by msGetClause.
        bool bShowInactive = XmlFunctions.gsGetXMLText(sParams, "chkShowInactive", "").bIsNotNullOrEmpty();
        bColumnLayout = XmlFunctions.gsGetXMLText(sParams, "chkColumnLayout", "").bIsNotNullOrEmpty();
        nUse = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboUse", ""));

        // Only cboUse value 1 turns on the customer number column and the join to tdCustomers.
        if (nUse == 1) bUseCustomer = true; else bUseCustomer = false;
        bShowMemos = XmlFunctions.gsGetXMLText(sParams, "chkShowMemos", "").bIsNotNullOrEmpty();
        bShowContacts = XmlFunctions.gsGetXMLText(sParams, "chkShowContacts", "").bIsNotNullOrEmpty();


        //die Datensätze holen
        //******************************************

        //PageSize holen
        lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

        // Eleven labels: indices 0 to 9 prefix the phone and communication lines, and index 10
        // labels the birth date in the contact query. They are translated before being embedded as
        // SQL literals through gs2Sql.
        string[] vntTxtTel = StringFunctions.Split("Telefon,Telefon 2,Telefon (privat),Mobiltelefon,Autotelefon,Telefax,Kommunikation 1,Kommunikation 2,Kommunikation 3,Kommunikation 4,Geburtsdatum", ",");
        Dictionary.gbTranslateArray(oClientInfo, ref vntTxtTel);

        //SQL für Adresse
        //******************************************
        if (bColumnLayout)
        {
            // Column layout: 29 columns with each NULL replaced by '' and with Matchcode and
            // AddressNumber wrapped in bold tags; $1 marks where the optional customer number
            // column is inserted below.
            sSQL = @"SELECT $1'<B>' + ISNULL(Matchcode,'') + '</B>',  '<B>' + ISNULL(AddressNumber,'') + '</B>',  ISNULL( Name1,''), ISNULL(Name2,''), ISNULL(Street,''), ISNULL(Street2,''),  ISNULL( PostalCode,''), ISNULL(City,''), ISNULL(tdCountries.CountryPostal,''), ISNULL(tdCountries.CountryDesc,''), ISNULL( POBox,''), ISNULL(POPostalCode,''), ISNULL(POCity,''), ISNULL(EMail,''),  ISNULL( Homepage + '<BR>',''), ISNULL(PhoneNr,''), ISNULL(PhoneNr2,''),  ISNULL( PhoneNrPrivate + '<BR>',''), ISNULL(MobilePhone,''),  ISNULL( CarPhone,''), ISNULL( FaxNr,''), ISNULL( Communication1,''),  ISNULL( Communication2,''), ISNULL( Communication3,''), ISNULL( Communication4,''), ISNULL( FormOfAddress,'')  , ISNULL((SELECT ar.Matchcode FROM tdAddresses ar INNER JOIN tdRepresentatives r ON r.AddressID=ar.AddressID WHERE r.RepresentativeID=tdAddresses.AddrRepresentativeID),'') AS RepMatchcode";
            sSQL += ", CASE WHEN tdAddresses.CMSEntry=-1 THEN 'x' ELSE '' END AS Portal";
            sSQL += ", CASE WHEN tdAddresses.InActive=-1 THEN 'x' ELSE '' END AS AddrInactive";
        }
        else
        {
            // Compact layout: two columns, an HTML address block and a phone block aliased
            // AdressLabel. Each line is written as ISNULL(label + value + '<BR>', '');
            // concatenating a NULL yields NULL, so a missing value drops its whole line. A PhoneNr
            // of '0123' gives the translated phone label followed by ': 0123<BR>', while a NULL
            // PhoneNr gives ''.
            sSQL = @"SELECT $1'<B>' + ISNULL(Matchcode,'') + ISNULL('  (' + AddressNumber + ')','') + '</B><BR>' 
				 + ISNULL(Name1 + '<BR>','') + ISNULL(Name2 + '<BR>','') + ISNULL(Street + '<BR>','') 
				 + ISNULL(Street2 + '<BR>','') + ISNULL(PostalCode,'') + CASE WHEN PostalCode IS NULL THEN '' ELSE ' ' END 
				 + ISNULL(City,'') + CASE WHEN PostalCode IS NULL AND City IS NULL THEN '' ELSE '<BR>' END 
				 + ISNULL(tdCountries.CountryPostal + '<BR>','') 
				 + ISNULL(POBox,'') + CASE WHEN POBox IS NULL THEN '' ELSE ' / ' END + ISNULL(POPostalCode + ' ','') + CASE WHEN POBox IS NULL AND POPostalCode IS NULL THEN '' ELSE ISNULL(POCity,'') + '<BR>' END 
				 + ISNULL(EMail + '<BR>','') + ISNULL(Homepage + '<BR>',''), ISNULL(" + (vntTxtTel[0] + ": ").gs2Sql() + @" + PhoneNr + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[1] + ": ").gs2Sql() + @" + PhoneNr2 + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[2] + ": ").gs2Sql() + @" + PhoneNrPrivate + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[3] + ": ").gs2Sql() + @" + MobilePhone + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[4] + ": ").gs2Sql() + @" + CarPhone + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[5] + ": ").gs2Sql() + @" + FaxNr + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[6] + ": ").gs2Sql() + @" + Communication1 + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[7] + ": ").gs2Sql() + @" + Communication2 + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[8] + ": ").gs2Sql() + @" + Communication3 + '<BR>','') 
				 + ISNULL(" + (vntTxtTel[9] + ": ").gs2Sql() + @" + Communication4 + '<BR>','') 
				AS AdressLabel";
        }
        // Memotext is appended after the display columns; the body reads it by name, and the
        // column-layout copy loops find it right after the address fields.
        if (bShowMemos) sSQL += ",Memotext";
        if (bShowContacts)
        {
            // The address ID is selected as text so it can be spliced into the per-address contact
            // query.
            sSQL += ",CONVERT(varchar, tdAddresses.AddressID) as AddressID";
            // The contact filter combines contact permissions with the active-only condition. It
            // is prefixed with ' AND ' so it can follow the 'WHERE AddressID = n' of each contact
            // query, and it stays empty when there is nothing to filter.
            sClausePerm = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Contacts", "");
            if (!bShowInactive)
                sClausePerm = sClausePerm.gsClauseAnd("tdContacts.InActive=0");
            if (sClausePerm.bIsNotNullOrEmpty()) sClausePerm = " AND " + sClausePerm;
        }

        // Replacing $1 with 'CustomerNumber,' makes the customer number the first column;
        // otherwise the placeholder is removed.
        if (bUseCustomer) sSQL = StringFunctions.Replace(sSQL, "$1", "CustomerNumber,", true); else sSQL = StringFunctions.Replace(sSQL, "$1", "", true);
        // The LEFT JOIN keeps addresses without a country. The inner join to tdCustomers supplies
        // CustomerNumber and keeps only addresses that have a customer record.
        sSQL += " FROM tdAddresses LEFT JOIN tdCountries ON (tdCountries.CountryID=tdAddresses.Country)";
        if (bUseCustomer)
            sSQL += " INNER JOIN tdCustomers ON tdCustomers.AddressID = tdAddresses.AddressID";

        // glGetRptPageCount builds the same clause, so the page count and the paged rows rest on
        // one address filter.
        sClause = msGetClause(oClientInfo, sParams);
        if (sClause.bIsNotNullOrEmpty())
            sSQL += " WHERE " + sClause;

        // The sort order comes from the parameters and is pasted into the SQL, so it is accepted
        // only if it consists of word characters, dots, whitespace and commas. Anything else,
        // including an empty or null value, falls back to Matchcode.
        sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
        if (sOrder == null || !Regex.IsMatch(sOrder, @"^[\w\.\s,]+$"))
            sOrder = "Matchcode";
        sSQL += " ORDER BY " + sOrder;
        // Matchcode becomes a secondary sort key, so 'City' turns into 'ORDER BY City, Matchcode'.
        if ((sOrder != "Matchcode"))
            sSQL += ", Matchcode";

        // Paging counts addresses only; the contact and memo rows added below are not counted
        // against the page size.
        rsAdresses = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sSQL);

        if (bShowMemos || bShowContacts)
        {
            // An empty page is returned unchanged, without building the expanded recordset.
            if (!rsAdresses.EOF)
            {
                // The expanded recordset gets string fields of length 1024, created in report
                // column order.
                rsData = new Recordset();

                //Felder hinzufügen
                if (bUseCustomer)
                {
                    // In both layouts the client number field comes first.
                    oFld = new Field(rsData, -1, "fldColumnClientNumber", 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                    rsData.AddField(oFld);
                }
                if (bColumnLayout)
                {
                    if (bUseCustomer)
                    {
                        oFld = new Field(rsData, -1, "fldClientNumber", 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                        rsData.AddField(oFld);
                    }
                    // 29 address fields, one per column of the column-layout address query.
                    for (int i = 0; i <= 28; i++)
                    {
                        oFld = new Field(rsData, -1, "fldAddress" + i.ToString(), 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                        rsData.AddField(oFld);
                    }
                    if (bShowMemos)
                    {
                        oFld = new Field(rsData, -1, "fldMemo", 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                        rsData.AddField(oFld);
                    }
                    if (bShowContacts)
                    {
                        // 15 contact fields, matching the 15 columns of the column-layout contact
                        // query.
                        for (int i = 0; i <= 14; i++)
                        {
                            oFld = new Field(rsData, -1, "fldContact" + i.ToString(), 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                            rsData.AddField(oFld);
                        }
                    }
                }
                else
                {
                    // Compact layout: address block, optional contact block, then phone block,
                    // mirroring the header.
                    oFld = new Field(rsData, -1, "fldColumnAddress", 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                    rsData.AddField(oFld);

                    if (bShowContacts)
                    {
                        oFld = new Field(rsData, -1, "fldColumnContact", 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                        rsData.AddField(oFld);
                    }

                    oFld = new Field(rsData, -1, "fldColumnPhone", 1024, DataTypeFunctions.wfEnumDataTypes.wfTypeString);
                    rsData.AddField(oFld);
                }

                // In the compact layout each address gives its own row, then one row per contact,
                // then an italic memo row if it has a memo. In the column layout it gives one row
                // per contact with the address repeated, or a single address row when it has no
                // contacts or only memos are shown.
                while (!rsAdresses.EOF)
                {
                    //Datensatz anlegen
                    if (!bColumnLayout)
                    {
                        // On the address row, field 0 takes the customer number when present, and
                        // nFldFix then shifts the address and phone columns one field to the
                        // right.
                        rsData.AddNew();
                        int nFldFix;
                        if (bUseCustomer)
                        {
                            rsData.get_Fields(0).Value = rsAdresses.get_Fields(0).sValue;
                            nFldFix = 1;
                        }
                        else nFldFix = 0;

                        rsData.get_Fields(nFldFix).Value = rsAdresses.get_Fields(nFldFix).sValue;
                        // Source column 1 + nFldFix is the phone block aliased AdressLabel.
                        sPhoneNr = rsAdresses.get_Fields(1 + nFldFix).sValue;

                        // With contacts, the phone block moves one field to the right and
                        // fldColumnContact stays empty on the address row. For example, with
                        // customer numbers and contacts the address goes to field 1, the phone
                        // block to field 3, and field 2 stays empty.
                        if (bShowContacts)
                            nFldFix += 1;
                        rsData.get_Fields(1 + nFldFix).Value = sPhoneNr;
                    }

                    // bNewContact records whether the column layout has already written a row for
                    // this address, so that the memo step does not add a second one.
                    bNewContact = false;
                    if (bShowContacts)
                    {
                        if (!bColumnLayout)
                        {
                            //Mit dorrador Rechte (Task DSGVO_Birthday) soll das Geburtsdatum angezeigt werden
                            if (!Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
                            {
                                // Compact contact query without the birth date, used when the
                                // DSGVO_Birthday task permission check returns false. It returns a
                                // contact block and a phone block, built the same way as the
                                // address label.
                                sSQL = @"SELECT '<B>' + ISNULL(Matchcode,'') + ISNULL('  (' + ContactNumber + ')','') + '</B><BR>' 
                                        + ISNULL(LastName,'') + CASE WHEN LastName IS NULL THEN '' ELSE ', ' END 
                                        + ISNULL(FirstName + ' ','') + CASE WHEN LastName IS NULL AND FirstName IS NULL THEN '' ELSE '<BR>' END 
                                        + ISNULL(ContactGroup + '<BR>','') 
                                        + ISNULL('    ' + Department + '<BR>','') 
                                        + ISNULL(CompanyStreet + '<BR>','') 
                                        + ISNULL(CompanyPostalCode + ' ' + CompanyCity +'<BR>','') 
                                        + ISNULL(EMail + '<BR>','') + ISNULL(Homepage + '<BR>',''), ISNULL(" + (vntTxtTel[0] + ": ").gs2Sql() + @" + PhoneNr + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[1] + ": ").gs2Sql() + @" + PhoneNr2 + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[2] + ": ").gs2Sql() + @" + PhoneNrPrivate + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[3] + ": ").gs2Sql() + @" + MobilePhone + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[4] + ": ").gs2Sql() + @" + CarPhone + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[5] + ": ").gs2Sql() + @" + FaxNr + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[6] + ": ").gs2Sql() + @" + Communication1 + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[7] + ": ").gs2Sql() + @" + Communication2 + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[8] + ": ").gs2Sql() + @" + Communication3 + '<BR>','') 
                                        + ISNULL(" + (vntTxtTel[9] + ": ").gs2Sql() + @" + Communication4 + '<BR>','') 
                                        FROM tdContacts 
                                        WHERE AddressID = " + rsAdresses.get_Fields("AddressID").sValue + sClausePerm;
                            }
                            else
                            {
                                // With the DSGVO_Birthday task permission, the contact block also
                                // holds the birth date, labelled with vntTxtTel[10] and formatted
                                // by CONVERT style 104 as dd.mm.yyyy; a NULL birth date drops the
                                // line.
                                sSQL = @"SELECT '<B>' + ISNULL(Matchcode,'') + ISNULL('  (' + ContactNumber + ')','') + '</B><BR>' 
                                       + ISNULL(LastName,'') + CASE WHEN LastName IS NULL THEN '' ELSE ', ' END 
                                       + ISNULL(FirstName + ' ','') 
                                       + CASE WHEN LastName IS NULL AND FirstName IS NULL THEN '' ELSE '<BR>' END 
                                       + ISNULL(ContactGroup + '<BR>','') 
                                       + ISNULL('    ' + Department + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[10] + ": ").gs2Sql() + @" + CONVERT(VARCHAR,BirthDate,104) + '<BR>','') 
                                       + ISNULL(CompanyStreet + '<BR>','')  
                                       + ISNULL(CompanyPostalCode + ' ' + CompanyCity +'<BR>','') 
                                       + ISNULL(EMail + '<BR>','') + ISNULL(Homepage + '<BR>',''), ISNULL(" + (vntTxtTel[0] + ": ").gs2Sql() + @" + PhoneNr + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[1] + ": ").gs2Sql() + @" + PhoneNr2 + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[2] + ": ").gs2Sql() + @" + PhoneNrPrivate + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[3] + ": ").gs2Sql() + @" + MobilePhone + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[4] + ": ").gs2Sql() + @" + CarPhone + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[5] + ": ").gs2Sql() + @" + FaxNr + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[6] + ": ").gs2Sql() + @" + Communication1 + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[7] + ": ").gs2Sql() + @" + Communication2 + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[8] + ": ").gs2Sql() + @" + Communication3 + '<BR>','') 
                                       + ISNULL(" + (vntTxtTel[9] + ": ").gs2Sql() + @" + Communication4 + '<BR>','') 
                                       FROM tdContacts 
                                       WHERE AddressID = " + rsAdresses.get_Fields("AddressID").sValue + sClausePerm;
                            }
                        }
                        else sSQL = @"SELECT ISNULL(tdContacts.AddrTitle, ''), ISNULL(tdContactTitles.ContactTitleDesc, ''), 
                                             ISNULL(tdContacts.FirstName, ''), ISNULL(tdContacts.LastName, ''), ISNULL(tdContacts.FormOfAddress, ''), 
                                             ISNULL(tdContacts.PhoneNr, ''), ISNULL(tdContacts.FaxNr, ''), ISNULL(tdContacts.MobilePhone, ''), 
                                             ISNULL(tdContacts.EMail, ''), ISNULL(tdContactGroups.ContactGroupDesc, ''), ISNULL(tdContactPositions.ContactPositionDesc, ''), 
                                             ISNULL(tdContactDepartments.ContactDepartmentDesc, ''), tdContacts.CompanyStreet, 
                                             tdContacts.CompanyPostalCode ,tdContacts.CompanyCity 
                                      FROM tdContacts LEFT OUTER JOIN
                                           tdContactDepartments ON tdContacts.Department = tdContactDepartments.ContactDepartmentName LEFT OUTER JOIN
                                           tdContactTitles ON tdContacts.ContactTitle = tdContactTitles.ContactTitleName LEFT OUTER JOIN
                                           tdContactPositions ON tdContacts.Position = tdContactPositions.ContactPositionName LEFT OUTER JOIN
                                           tdContactGroups ON tdContacts.ContactGroup = tdContactGroups.ContactGroupName 
                                      WHERE AddressID = " + rsAdresses.get_Fields("AddressID").sValue + sClausePerm;
                        // The ID is already in the contact SQL. Blanking it here makes the copy
                        // loops below, which take every address field by position, carry an empty
                        // string instead of the ID.
                        rsAdresses.get_Fields("AddressID").Value = "";
                        // Contacts are read without paging, so every matching contact of each
                        // address on the page is included.
                        rsContacts = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

                        if (!rsContacts.EOF)
                        {
                            while (!rsContacts.EOF)
                            {
                                // Each contact gets a row of its own.
                                rsData.AddNew();
                                int nFldFix;

                                // Compact layout: the contact row fills only the contact and phone
                                // block fields, leaving the address column empty so that the
                                // contact appears under its address row.
                                if (!bColumnLayout)
                                {
                                    // The offset is 1 with customer numbers, so the contact goes
                                    // to field 2 and its phones to field 3; without customer
                                    // numbers they go to fields 1 and 2.
                                    if (bUseCustomer) nFldFix = 1; else nFldFix = 0;
                                    rsData.get_Fields(1 + nFldFix).Value = rsContacts.get_Fields(0).sValue;
                                    rsData.get_Fields(2 + nFldFix).Value = rsContacts.get_Fields(1).sValue;
                                }
                                else
                                {
                                    if (bUseCustomer)
                                    {
                                        // Column layout: the address columns are copied position
                                        // by position into the start of the row, so each contact
                                        // row repeats its address.
                                        for (nFldFix = 0; nFldFix <= 28; nFldFix++)
                                        {
                                            rsData.get_Fields(nFldFix).Value = rsAdresses.get_Fields(nFldFix).sValue;
                                        }
                                    }
                                    else
                                    {
                                        for (nFldFix = 0; nFldFix <= 27; nFldFix++)
                                        {
                                            rsData.get_Fields(nFldFix).Value = rsAdresses.get_Fields(nFldFix).sValue;
                                        }
                                    }
                                    rsData.get_Fields(nFldFix).Value = rsAdresses.get_Fields(nFldFix).sValue;
                                    // When selected, the memo goes into the field after the
                                    // address fields, ahead of the contact fields.
                                    if (bShowMemos)
                                    {
                                        nFldFix += 1;
                                        rsData.get_Fields(nFldFix).Value = rsAdresses.get_Fields("Memotext").sValue;
                                    }
                                    // The 15 contact columns fill the next 15 fields in query
                                    // order.
                                    for (int i = 0; i <= 14; i++)
                                    {
                                        nFldFix += 1;
                                        rsData.get_Fields(nFldFix).Value = rsContacts.get_Fields(i).sValue;
                                    }
                                    // Marks that this address already has a row, which suppresses
                                    // the extra memo row.
                                    bNewContact = true;
                                }
                                rsContacts.MoveNext();
                            }
                            rsContacts.Close();
                        }
                        else
                        {
                            // In the column layout, an address without contacts still appears
                            // once, with every address field copied by position; the compact
                            // layout has already added its address row.
                            if (bColumnLayout)
                            {
                                rsData.AddNew();
                                int nFldFix = rsAdresses.Fields.Count() - 1;
                                for (int j = 0; j <= nFldFix; j++)
                                {
                                    rsData.get_Fields(j).Value = rsAdresses.get_Fields(j).sValue;
                                }
                                bNewContact = true;
                            }
                        }
                    }
                    // In the column layout the memo already sits in the address or contact row, so
                    // a row is added only when no row was created for this address.
                    if (bShowMemos)
                    {
                        if (bColumnLayout)
                        {
                            if (!bNewContact)
                            {
                                rsData.AddNew();
                                int nFldFix = rsAdresses.Fields.Count() - 1;
                                for (int j = 0; j <= nFldFix; j++)
                                {
                                    rsData.get_Fields(j).Value = rsAdresses.get_Fields(j).sValue;
                                }
                            }
                        }
                        else
                        {
                            // Compact layout: a non-empty memo gets its own row in the address
                            // column, wrapped in italic tags; an empty memo adds nothing.
                            if (!rsAdresses.get_Fields("Memotext").sValue.bIsNullOrEmpty())
                            {
                                int nFldFix;        
                                if (bUseCustomer) nFldFix = 1; else nFldFix = 0;
                                rsData.AddNew();
                                rsData.get_Fields(nFldFix).Value = "<I>" + rsAdresses.get_Fields("Memotext").sValue + "</I>";
                            }
                        }
                    }

                    // The loop moves to the next address only after this address's contact and
                    // memo rows are written.
                    rsAdresses.MoveNext();
                }
                return rsData;
            }
            else
            {
                // A page without addresses is returned as the empty query result.
                return rsAdresses;
            }
        }
        else
        {
            // Without memos or contacts the query columns already match the header, so the query
            // result is the body.
            return rsAdresses;
        }
    }

    clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
        // This report has no footer.
        return null;
    }

    clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
        // This report has no group footers.
        return null;
    }

    /// <summary>
    /// Counts the addresses matching msGetClause and divides by the reporting page size, rounding
    /// up. For example, 45 addresses with a page size of 20 give 44 / 20 + 1 = 3 pages, and 40 give
    /// 39 / 20 + 1 = 2.
    /// </summary>
    int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
        int lCount = DataMethods.glGetDBCount(oClientInfo, "tdAddresses", msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        if (lCount > 0)
        {
            int lSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            return (lCount - 1) / lSize + 1;
        }
        // Without this branch a count of 0 would give (0 - 1) / lSize + 1 = 1, because integer
        // division truncates toward zero.
        return 0;
    }

    /// <summary>
    /// Builds the address WHERE clause shared by the body and the page count. cboUse is a bit mask
    /// (1 customers, 2 suppliers, 4 prospects), and 7 combines all three. Every further filter is
    /// ANDed on, and the address permissions come last.
    /// </summary>
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
        string sClause = "";
        string sClauseX;
        string sDescX;
        short nUse;
        short nShowInactive;

        // cboShowInactiveAdress is used only when nUse is 7, but it is parsed on every call, so it
        // must hold a number.
        nShowInactive = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboShowInactiveAdress", ""));
        nUse = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboUse", ""));
        // Representative range for the customer, supplier or prospect record; each entry names a
        // parameter and its condition, with $1 for the entered value.
        sDescX = "txtRepresentativeFromExt:RepresentativeNumber>='$1';txtRepresentativeToExt:RepresentativeNumber<='$1'";

        // sClause is still empty here, so sClauseX is just the representative condition, or empty
        // when no range was entered.
        sClauseX = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sDescX, sParams));
        // A type restriction is built when specific types are chosen; for 7 it is built only when
        // a representative range needs the joins, so 7 without a range leaves all addresses in.
        if (nUse < 7 || (nUse == 7 && sClauseX.bIsNotNullOrEmpty()))
        {
            // Without a representative range the subquery reads the type table directly; with one
            // it joins tdRepresentatives on that table's Representative column. For example, nUse
            // 1 with no range and cboShowInactiveCusSupPros 0 gives tdAddresses.AddressID IN
            // (SELECT AddressID FROM tdCustomers where tdCustomers.InActive=0).
            if ((nUse & 1) != 0)
            {
                if (sClauseX.bIsNullOrEmpty())
                    sClause += "tdAddresses.AddressID IN (SELECT AddressID FROM tdCustomers" + msGetClauseSubInactive(oClientInfo, sParams, nUse, sClauseX) + ")";
                else
                    sClause += "tdAddresses.AddressID IN (" + @"SELECT tdCustomers.AddressID FROM tdCustomers 
                              INNER JOIN tdRepresentatives 
                              ON (tdRepresentatives.RepresentativeID=tdCustomers.Representative)" +
                              " WHERE " + sClauseX + msGetClauseSubInactive(oClientInfo, sParams, nUse, sClauseX) + ")";
            }
            // Each further selected type is ORed in, so an address qualifies if it belongs to any
            // chosen type.
            if ((nUse & 2) != 0)
            {
                if (sClause.bIsNotNullOrEmpty())
                    sClause += " OR ";

                if (sClauseX.bIsNullOrEmpty())
                    sClause += "AddressID IN (SELECT AddressID FROM tdSuppliers" + msGetClauseSubInactive(oClientInfo, sParams, nUse, sClauseX) + ")";
                else
                    sClause += "AddressID IN (" + @"SELECT tdSuppliers.AddressID FROM tdSuppliers 
                              INNER JOIN tdRepresentatives 
                              ON (tdRepresentatives.RepresentativeID=tdSuppliers.Representative)" +
                              " WHERE " + sClauseX + msGetClauseSubInactive(oClientInfo, sParams, nUse, sClauseX) + ")";
            }
            if ((nUse & 4) != 0)
            {
                if (sClause.bIsNotNullOrEmpty())
                    sClause += " OR ";

                if (sClauseX.bIsNullOrEmpty())
                    sClause += "AddressID IN (SELECT AddressID FROM tdProspects" + msGetClauseSubInactive(oClientInfo, sParams, nUse, sClauseX) + ")";
                else
                    sClause += "AddressID IN (" + @"SELECT tdProspects.AddressID FROM tdProspects 
                              INNER JOIN tdRepresentatives 
                              ON (tdRepresentatives.RepresentativeID=tdProspects.Representative)" +
                              " WHERE " + sClauseX + msGetClauseSubInactive(oClientInfo, sParams, nUse, sClauseX) + ")";
            }
            // The parentheses keep the OR terms together when later conditions are ANDed on.
            sClause = "(" + sClause + ")";
        }

        // Address number range, then the FilterClause and AttributeClause fragments taken as given
        // from the parameters, each ANDed onto the clause.
        sDescX = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
        sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sDescX, sParams));
        sClause = sClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));

        sClause = sClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

        // The country is added as a quoted literal via gsStr2Sql; an empty value adds nothing.
        string sCountry = XmlFunctions.gsGetXMLText(sParams, "txtCountry", "");
        if (sCountry != string.Empty)
            sClause = sClause.gsClauseAnd("tdAddresses.Country=" + DataTools.gsStr2Sql(sCountry));

        // Matchcode range, postal code range and address group, in the same descriptor format as
        // above.
        sDescX = "txtMatchcodeFrom:Matchcode>='$1';txtMatchcodeTo:Matchcode<='$1';txtPostalCodeFrom:PostalCode>='$1';txtPostalCodeTo:PostalCode<='$1';cboAddressGroups:AddressGroup='$1'";
        sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sDescX, sParams));
        // The address-level inactive filter applies only for nUse 7; for single types the inactive
        // choice is applied to the type table in msGetClauseSubInactive. Values other than 0, 1 or
        // 2 add no condition.
        if (nUse == 7)
        {
            switch (nShowInactive)
            {
                case 0:
                    sClause = sClause.gsClauseAnd("tdAddresses.InActive=0");
                    break;
                case 1:
                    sClause = sClause.gsClauseAnd("tdAddresses.InActive=-1");
                    break;
                case 2:
                    sClause = sClause.gsClauseAnd("tdAddresses.InActive in (-1,0)");
                    break;
            }
        }

        // Addressvertreter
        string sAddrRepFrom = XmlFunctions.gsGetXMLText(sParams, "txtAddrRepFromExt", "");
        // Each bound of the address representative range compares the number of the address's own
        // representative, passed as a literal via gs2Sql, and adds its own IN subquery with
        // distinct aliases.
        if (sAddrRepFrom.bIsNotNullOrEmpty())
            sClause = sClause.gsClauseAnd("tdAddresses.AddressID IN (SELECT a11.AddressID FROM tdAddresses a11 INNER JOIN tdRepresentatives r11 ON a11.AddrRepresentativeID=r11.RepresentativeID WHERE r11.RepresentativeNumber>=" + sAddrRepFrom.gs2Sql() + ")");

        string sAddrRepTo = XmlFunctions.gsGetXMLText(sParams, "txtAddrRepToExt", "");
        if (sAddrRepTo.bIsNotNullOrEmpty())
            sClause = sClause.gsClauseAnd("tdAddresses.AddressID IN (SELECT a12.AddressID FROM tdAddresses a12 INNER JOIN tdRepresentatives r12 ON a12.AddrRepresentativeID=r12.RepresentativeID WHERE r12.RepresentativeNumber<=" + sAddrRepTo.gs2Sql() + ")");

        //Adressen Rechteprüfung
        sClauseX = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
        // The address permission clause is ANDed last, so it applies on top of every other filter.
        if (sClauseX.bIsNotNullOrEmpty()) sClause = sClause.gsClauseAnd(sClauseX);
        return sClause;
    }

    /// <summary>
    /// Returns the inactive filter for the type table in msGetClause's subqueries. It starts with '
    /// where ' when the subquery has no WHERE yet (sSub empty) and with ' and ' when it follows the
    /// representative condition. For example, nUse 4 with a range and cboShowInactiveCusSupPros 1
    /// gives ' and tdProspects.InActive=-1'.
    /// </summary>
    private string msGetClauseSubInactive(ClientInfo oClientInfo, string sParams, short nUse, string sSub)
    {
        string sClause = "";
        string sTable = "";
        string sState = "";
        //Kunden, Lieferanten, Interessenten  ggf. nicht aktive Sätze anzeigen oder nicht

        short nShowInactive = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboShowInactiveCusSupPros", ""));
        // For nUse 7 the method returns an empty string, so the subqueries carry no inactive
        // filter and only the address-level filter applies.
        if (nUse != 7)
        {
            switch (nUse)
            {
                case 1:
                    sTable = "tdCustomers";
                    break;
                case 2:
                    sTable = "tdSuppliers";
                    break;
                case 4:
                    sTable = "tdProspects";
                    break;
                case 7:
                    sTable = "";
                    break;
            }

            // 0 keeps active records, 1 keeps inactive ones and 2 keeps both; the code treats
            // InActive as 0 for active and -1 for inactive.
            switch (nShowInactive)
            {
                case 0:
                    sState = ".InActive=0";
                    break;
                case 1:
                    sState = ".InActive=-1";
                    break;
                case 2:
                    sState = ".InActive in(-1,0)";
                    break;
            }

            if (sSub.bIsNullOrEmpty())
            {
                sClause = " where " + sTable + sState;
            }
            else
            {
                sClause = " and " + sTable + sState;
            }
        }

        return sClause;
    }

}
}
