/*
 * Builds the address list for a marketing target group by narrowing a base selection with extra
 * filters that are stored as XML per target group and dynamic group name. Each class gets the base
 * WHERE clause and tables from TargetsAssignments.gGetBaseTargetClause and wraps them in an IN
 * subquery on a.AddressID. It then reads the Params XML from tdMarketingTargetGroupsDynamic, turns
 * its child nodes into further conditions, and queries matching address IDs. gbUpdate writes that
 * XML back to the same row, and gsGetConfig reads it, giving a default when the row has none.
 * SalesContacts can also rebuild tdMarketingTargetGroupContacts for the group while it computes
 * the list.
 */
namespace dorrador.BusinessTasks.CRM.Marketing
{
    #region using

    using System;
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;

    using dorrador.BusinessTasks.CRM.Sales;

    #endregion using

    #region class SalesCharges

    /// <summary>
    /// calculates the dynamic part of the target group
    /// </summary>
    public class SalesCharges : IDynamicTargetGroups
    {
        #region gsGetDynamicTargetGroup

        /// <summary>
        /// calculates the dynamic part of the target group
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            // The string form yields nothing here; the address list comes only from
            // grsGetDynamicTargetGroup below.
            return("");
        }

        /// <summary>
        /// calculates the dynamic part of the target group
        /// </summary>
        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset	oRecordset;
            string		sColumns;
            string		sTables = "";
            string		sWhere = "";
            string		sWhereSub = "";
            string		sWhereDynamic = "";
            XmlDocument	oXMLDoc = new XmlDocument();
            XmlNode		oXMLNodeValue;
            string		sXmlConfig;

            //read separate where parts of base query;
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);

            //create sub query for exists clause
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables
                + " WHERE " + (sWhere.bIsNotNullOrEmpty() ? sWhere : "1=2") + ")";


            //read the additional filter configuration
            sXmlConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic"
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql("SalesCharges"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            //add additional filter for the sales charges
            if (sXmlConfig.bIsNotNullOrEmpty())
            {
                // The root element holds one child per filter, each read by node name, with an
                // empty text when the node is missing.
                oXMLDoc.loadXML(sXmlConfig);
                oXMLNodeValue = oXMLDoc.documentElement;

                //ProductID
                int lProductID = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ProductID", "").glCInt();
                // A product ID of 0 adds no product condition, so the default config from
                // gsGetConfig leaves products open.
                if (lProductID != 0)
                    sWhereSub = sWhereSub.gsClauseAnd("p.ProductID=" + lProductID.ToString());

	            //Charges
	            string sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "Charges", "");
                // Semicolons become commas so both work as separators, for example "3;7,9" becomes
                // "3,7,9" before the split.
                sTmp = StringFunctions.Replace(sTmp, ";", ",", true);
	            if (sTmp.bIsNotNullOrEmpty())
	            {
		            string sChargeIDs = "";
		            // Each item goes through glCInt and back to text, so the IN list holds only
		            // the integer form of each part; "3;7" ends as "s.ChargeID IN(3,7)".
		            foreach (string sChargeID in sTmp.Split(','))
			            sChargeIDs += (sChargeIDs.Length > 0 ? "," : "") + sChargeID.glCInt().ToString();
		            sWhereSub = sWhereSub.gsClauseAnd("s.ChargeID IN(" + sChargeIDs +")");
	            }

                // The join chain links a charge to its product, its variants, the dimension
                // combination of that charge, stock journal postings for those variants, and
                // positions whose reference is a sales order, and from there to the customer's
                // address a2. The order ID is cast to text because ReferenceInfo is compared as
                // text.
                string sTablesSub = "tdCharges s INNER JOIN tdProducts p ON s.ProductID=p.ProductID "
                    + "INNER JOIN tdProductVariants pv ON p.ProductID=pv.ProductID "
                    + " INNER JOIN tdDimensionCombinations dc ON dc.VariantID=pv.VariantID AND dc.DimensionID=s.DimensionID AND dc.DimensionValueID=s.ChargeID "
                    + "INNER JOIN tdStockJournalWarehouse sjw ON sjw.VariantID=pv.VariantID "
                    + "INNER JOIN tdStockJournalMain sjm ON sjw.JournalMainID=sjm.JournalMainID AND s.ProductID=sjm.ProductID "
                    + "INNER JOIN tdStockSessionPos ssp ON sjm.PosID=ssp.PosID "
                    + "AND ssp.ReferenceEntity='SalesOrders' " 
                    + "INNER JOIN tdSalesOrders so ON ssp.ReferenceInfo=cast(so.OrderID as nvarchar(max)) "
                    + "INNER JOIN tdCustomers c ON c.CustomerID=so.CustomerID "
                    + "INNER JOIN tdAddresses a2 ON a2.AddressID=c.AddressID "
                    + "INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType";
                // The EXISTS is correlated on a.AddressID=a2.AddressID, so an address qualifies
                // when one of its customers' sales orders posted stock of a matching charge. This
                // block runs whenever a config exists, even when no product or charge filter was
                // set.
                sWhereDynamic = "EXISTS (SELECT ContactID FROM " + sTablesSub 
                    + " WHERE a.AddressID=a2.AddressID ";

                if (sWhereSub.bIsNotNullOrEmpty())
                    sWhereDynamic += " AND " + sWhereSub;

                // The closing bracket is added only after the optional filters, so they sit inside
                // the subquery.
                sWhereDynamic += ")";

                // The EXISTS is ANDed onto the base IN clause, so an address must be in the base
                // group and satisfy the charge condition.
                sWhere = sWhere.gsClauseAnd(sWhereDynamic);
            }


            // The base tables now sit inside the IN subquery, so the outer query reads only
            // tdAddresses under alias a, which both the IN and the EXISTS refer to.
            sColumns = "a.AddressID";
            sTables = "tdAddresses a";

            // The recordset holds one column, a.AddressID, for every address that passed all
            // conditions.
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, sWhere, "", ""
                , PublicEnums.wfEnumDataSources.wfDataSourceData);

            return oRecordset;
        }

        #endregion // gsGetDynamicTargetGroup

        #region gbUpdate
        /// <summary>
        /// saves the configuration of the target group
        /// </summary>
        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            // Overwrites the Params memo of the row selected by target group ID and dynamic group
            // name; the name is quoted by gsStr2Sql.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql(sDynamicGroupName));

            // The result is true in every case.
            return true;
        }
        #endregion // gbUpdate

        #region gsGetConfig

        /// <summary>
        /// returns the config for the target group
        /// </summary>
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sXmlConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic"
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // When the row has no Params, a default is returned but not stored.
            if (sXmlConfig.bIsNullOrEmpty())
            {
                // ProductID 0 and empty Charges mean no product and no charge filter when
                // grsGetDynamicTargetGroup reads this.
                sXmlConfig = "<Values><ProductID>0</ProductID><Charges></Charges></Values>";
            }


            return sXmlConfig;
        }
        #endregion // gsGetConfig
    }
    #endregion // class SalesCharges

    #region class SalesContacts

    /// <summary>
    /// calculates the dynamic part of the target group
    /// </summary>
    public class SalesContacts : IDynamicTargetGroups
    {
        #region gsGetDynamicTargetGroup

        /// <summary>
        /// calculates the dynamic part of the target group
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            // The string form yields nothing here; the address list comes only from
            // grsGetDynamicTargetGroup below.
            return("");
        }

        /// <summary>
        /// calculates the dynamic part of the target group
        /// </summary>
        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset	oRecordset;
            string		sColumns;
            string		sTables = "";
            string		sWhere = "";
            string		sWhereSub = "";
            string		sWhereDynamic = "";
            XmlDocument	oXMLDoc = new XmlDocument();
            XmlNode		oXMLNodeValue;
            string		sXmlConfig;

            //read separate where parts of base query;
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);

            //create sub query for exists clause
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables
                + " WHERE " + (sWhere.bIsNotNullOrEmpty() ? sWhere : "1=2") + ")";


            //read the additional filter configuration
            sXmlConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic"
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql("SalesContacts"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            //add additional filter for the sales contacts record
            if (sXmlConfig.bIsNotNullOrEmpty())
            {
                // The root element holds one child per filter; positive filters come first, then
                // filters with the suffix No for exclusion.
                oXMLDoc.loadXML(sXmlConfig);
                oXMLNodeValue = oXMLDoc.documentElement;

                //ContactDateFrom
                string sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactDateFrom", "");
                // A date bound is added only when the text passes IsDate, so an empty or
                // unreadable value leaves that end of the range open.
                if (DataTypeFunctions.IsDate(sTmp))
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.ContactDate >=" 
                        + DataTools.gsDate2Sql(sTmp));

                //ContactDateTo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactDateTo", "");
                if (DataTypeFunctions.IsDate(sTmp))
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.ContactDate <=" 
                        + DataTools.gsDate2Sql(sTmp));

                //ContactType
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactType", "");
                // Numeric codes pass through glCInt, so only an integer is written into the SQL
                // text.
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.ContactType = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //ContactTopic
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactTopic", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.ContactTopic = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //ContactResult
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactResult", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.ContactResult = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //SalesProject
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "SalesProject", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.SalesProject = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //ContactDesc
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactDesc", "");
				// An asterisk acts as a wildcard and a percent sign is appended, so "call*back"
				// becomes ContactDesc Like 'call%back%', a match from the start of the text.
				sTmp = StringFunctions.Replace(sTmp,"*","%", true);
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.ContactDesc Like " 
                        + DataTools.gsStr2Sql(sTmp + "%"));

                //CRMEvent
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "CRMEvent", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereSub = sWhereSub.gsClauseAnd("tdSalesContacts.CRMEvent = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

	            //MarkContacts
	            //Hier kein Exists machen, da ja doppelte Contacts, wenn mehrere Contacts gefunden werden, von der sernde Personen vorhanden sind
	            bool bMarkContacts = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "MarkContacts", ""));
	            // With MarkContacts set, the stored contacts of this target group are deleted
	            // first. This happens even when no positive filter exists, in which case nothing
	            // is inserted afterwards.
	            if (bMarkContacts)
                    DataMethods2.glDBDelete(oClientInfo, "tdMarketingTargetGroupContacts", "TargetGroupID=" + lTargetGroupID.ToString()); 

                // All positive conditions must hold for the same sales contact, since they are
                // ANDed inside one EXISTS tied to the address.
                if (sWhereSub.bIsNotNullOrEmpty())
                {
                    sWhereDynamic = "EXISTS (SELECT ContactID FROM tdSalesContacts "
                        + " WHERE a.AddressID=tdSalesContacts.AddressID ";
                    sWhereDynamic += " AND " + sWhereSub;
                    sWhereDynamic += ")";

                    sWhere = sWhere.gsClauseAnd(sWhereDynamic);
		            // Contact partners are collected only when positive filters exist, because the
		            // insert reuses their conditions.
		            if (bMarkContacts)
		            {
			            //Am Ende alle Kontaktpartner mit in die Ergebnisliste nehmen
			            sWhereSub = sWhereSub.gsClauseAnd("ContactPartner IS NOT NULL");

			            // Inserts each distinct non-null ContactPartner of sales contacts meeting
			            // the positive conditions; GROUP BY keeps one row per partner. The WHERE
			            // holds only those contact conditions and no address correlation or base
			            // clause.
			            string sSQL = "INSERT INTO tdMarketingTargetGroupContacts(TargetGroupID,ContactID) "
					            + "SELECT " + lTargetGroupID.ToString() + ", ContactPartner "
					            + " FROM tdSalesContacts "
					            + " WHERE " + sWhereSub + " GROUP BY ContactPartner";
			            // The insert runs at once, so computing the list also changes
			            // tdMarketingTargetGroupContacts.
			            DataMethods2.glDBExecute(oClientInfo, sSQL);
		            }
                }

                // sWhereDynamic is cleared so it can gather the exclusion conditions.
                sWhereDynamic = "";
                //ContactDateFromNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactDateFromNo", "");
                // The No filters use the same rules as the positive ones: a date only when IsDate
                // passes, codes through glCInt, descriptions as prefix LIKE.
                if (DataTypeFunctions.IsDate(sTmp))
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.ContactDate >=" 
                        + DataTools.gsDate2Sql(sTmp));

                //ContactDateToNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactDateToNo", "");
                if (DataTypeFunctions.IsDate(sTmp))
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.ContactDate <=" 
                        + DataTools.gsDate2Sql(sTmp));

                //ContactTypeNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactTypeNo", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.ContactType = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //ContactTopicNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactTopicNo", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.ContactTopic = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //ContactResultNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactResultNo", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.ContactResult = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //SalesProjectNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "SalesProjectNo", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.SalesProject = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                //ContactDescNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContactDescNo", "");
				sTmp = StringFunctions.Replace(sTmp,"*","%", true);
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.ContactDesc Like " 
                        + DataTools.gsStr2Sql(sTmp + "%"));

                //CRMEventNo
                sTmp = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "CRMEventNo", "");
                if (sTmp.bIsNotNullOrEmpty())
                    sWhereDynamic = sWhereDynamic.gsClauseAnd("tdSalesContacts.CRMEvent = " 
                        + DataTypeFunctions.glCInt(sTmp).ToString());

                // The NOT EXISTS drops an address that has any sales contact meeting all No
                // conditions together. With ContactTypeNo=2 and a ContactDateFromNo, a type 2
                // contact before that date does not exclude the address.
                if (sWhereDynamic.bIsNotNullOrEmpty())
                {
                    sWhereSub = "NOT EXISTS (SELECT ContactID FROM tdSalesContacts "
                        + " WHERE a.AddressID=tdSalesContacts.AddressID ";
                    sWhereSub = sWhereSub + " AND " + sWhereDynamic;
                    sWhereSub = sWhereSub + ")";

                    // Both the EXISTS and the NOT EXISTS are ANDed onto the base clause, so an
                    // address can be required to have one kind of contact and also lack another.
                    sWhere = sWhere.gsClauseAnd(sWhereSub);
                }
            }

            sColumns = "a.AddressID";
            sTables = "tdAddresses a";

            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, sWhere, "", ""
                , PublicEnums.wfEnumDataSources.wfDataSourceData);

            return oRecordset;
        }

        #endregion // gsGetDynamicTargetGroup

        #region gbUpdate
        /// <summary>
        /// saves the configuration of the target group
        /// </summary>
        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql(sDynamicGroupName));

            return true;
        }
        #endregion // gbUpdate

        #region gsGetConfig

        /// <summary>
        /// returns the config for the target group
        /// </summary>
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sXmlConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic"
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (sXmlConfig.bIsNullOrEmpty())
            {
                // An empty Values root means every node reads as empty: no filters, MarkContacts
                // false, and only the base clause applies.
                sXmlConfig = "<Values></Values>";
            }

            return sXmlConfig;
        }
        #endregion // gsGetConfig

        #region InternalFunctions

		#region mlGetContactId
        /// <summary>
        /// returns the id of the sales contact for the given address, contact partner and reference
        /// </summary>
        internal static int mlGetContactId(ClientInfo oClientInfo, int lAddressID, int lContactPartnerID
            , int lReferenceID, string sReferenceType)
        {
            // Finds the ContactID for one address, contact partner and reference ID; the reference
            // type goes in as the query parameter @ReferenceType and is not concatenated into the
            // text.
            return DataMethods.glGetDBValuePQ(oClientInfo, "ContactID", "tdSalesContacts"
                , "AddressID=" + lAddressID.ToString() + " AND ContactPartner = " + lContactPartnerID.ToString() 
                + " AND ReferenceID = " + lReferenceID.ToString() + " AND ReferenceType=@ReferenceType"
                , new QueryParams("ReferenceType", sReferenceType));
        }
		#endregion // mlGetContactId

        #endregion // InternalFunctions
    }
    #endregion // class SalesContacts

    #region class SalesContracts

    /// <summary>
    /// calculates the dynamic part of the target group
    /// </summary>
    internal class SalesContracts : IDynamicTargetGroups
    {
        #region gsGetDynamicTargetGroup

        /// <summary>
        /// calculates the dynamic part of the target group
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            // The string form yields nothing here; the address list comes only from
            // grsGetDynamicTargetGroup below.
            return("");
        }

        /// <summary>
        /// calculates the dynamic part of the target group
        /// </summary>
        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset	oRecordset;
            string		sColumns;
            string		sTables = "";
            string		sWhere = "";
            string		sWhereSub = "";
            string		sJoinSub = "";
            XmlDocument	oXMLDoc = new XmlDocument();
            XmlNode		oXMLNodeValue;
            string		sXmlConfig;

            //read separate where parts of base query;
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);

            //create sub query for exists clause
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables
                + " WHERE " + (sWhere.bIsNotNullOrEmpty() ? sWhere : "1=2") + ")";


            //read the additional filter configuration
            sXmlConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic"
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql("SalesContracts"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Without a config only the base clause applies, so the result is the base group's
            // addresses that reach a contract through the joins below.
            if (sXmlConfig.bIsNotNullOrEmpty())
            {
                oXMLDoc.loadXML(sXmlConfig);
                oXMLNodeValue = oXMLDoc.documentElement;

                //ContractProduct
                int lContractProduct = XmlFunctions.gsGetXMLSubNodeText(oXMLNodeValue, "ContractProduct", "").glCInt();
                // The order and order position joins are needed only for the product filter;
                // msGetSubClause adds sop.ProductID under the same nonzero test on the same node,
                // so the alias sop exists exactly when it is used.
                if (lContractProduct != 0)
                {
                	sJoinSub = "INNER JOIN tdSalesOrders as so ON soc.OrderID = so.OrderID "
                		+ "INNER JOIN tdSalesOrderPos as sop ON sop.OrderID = so.OrderID "; 
                }

                // All contract conditions are built from the same root node and ANDed onto the
                // base clause.
                sWhereSub = msGetSubClause(oClientInfo, oXMLNodeValue);
                sWhere = sWhere.gsClauseAnd(sWhereSub);
            }


            // DISTINCT keeps one row per address, because the joins can return an address once per
            // contract, customer or order position.
            sColumns = "DISTINCT a.AddressID";
            sTables = "tdSalesOrderContracts as soc "
            	+ "INNER JOIN tdCustomers as c ON soc.CustomerID = c.CustomerID "
            	+ "INNER JOIN tdAddresses as a ON c.AddressID = a.AddressID ";
            // The optional join is appended after the address join so that sop is available to the
            // WHERE clause.
            sTables += sJoinSub; 

            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, sWhere, "", ""
                , PublicEnums.wfEnumDataSources.wfDataSourceData);

            return oRecordset;
        }
        #endregion // gsGetDynamicTargetGroup

        #region InternalFunctions

        #region msGetSubClause

        /// <summary>
        ///  creates the sub clause
        /// </summary>
        private string msGetSubClause(ClientInfo oClientInfo, XmlNode oNode)
        {
            // dtFrom and dtTo are reused for each date pair: start, end and order date.
            DateTime dtFrom;
            DateTime dtTo;

			//Vertragsart
			string sContractType		= XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractType", "");

			//Vertragsartikel
			int lContractProduct            = XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractProduct", "").glCInt();

			//Vertrag aktiv
			int lContractActive             = XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractActive", "").glCInt();

			//Vertrag von
            dtFrom                          = XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractStartFrom", "").gdtCDate();
            dtTo                            = XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractStartTo", "").gdtCDate();
            
            string	sReturn                 = "";

            // A bound is added only for a date later than DateTime.MinValue, so a converted value
            // equal to MinValue leaves that end open.
            if (dtFrom > DateTime.MinValue)
            {
            	sReturn	= sReturn.gsClauseAnd("soc.StartDate >=" + dtFrom.gs2Sql());
            }

            if (dtTo > DateTime.MinValue)
            {
            	sReturn	= sReturn.gsClauseAnd("soc.StartDate <=" + dtTo.gs2Sql());
            }

            //Vertrag bis
            dtFrom                          = XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractEndFrom", "").gdtCDate();
            dtTo                            = XmlFunctions.gsGetXMLSubNodeText(oNode, "ContractEndTo", "").gdtCDate();
            
            // Same rule for the contract end date: each side is added on its own, so a lone From
            // gives an open-ended range.
            if (dtFrom > DateTime.MinValue)
            {
            	sReturn	= sReturn.gsClauseAnd("soc.EndDate >=" + dtFrom.gs2Sql());
            }

            if (dtTo > DateTime.MinValue)
            {
            	sReturn	= sReturn.gsClauseAnd("soc.EndDate <=" + dtTo.gs2Sql());
            }

            //Auftragsdatum von
            dtFrom                          = XmlFunctions.gsGetXMLSubNodeText(oNode, "OrderDateFrom", "").gdtCDate();
            dtTo                            = XmlFunctions.gsGetXMLSubNodeText(oNode, "OrderDateTo", "").gdtCDate();
            
            // Same rule for the order date of the contract.
            if (dtFrom > DateTime.MinValue)
            {
            	sReturn	= sReturn.gsClauseAnd("soc.OrderDate >=" + dtFrom.gs2Sql());
            }

            if (dtTo > DateTime.MinValue)
            {
            	sReturn	= sReturn.gsClauseAnd("soc.OrderDate <=" + dtTo.gs2Sql());
            }

            
            if (sContractType.bIsNotNullOrEmpty())
            {
                // The contract type is compared as a whole string literal produced by gs2Sql.
                sReturn = sReturn.gsClauseAnd("soc.ContractTypeName =" + sContractType.gs2Sql());
            }
            
            // ContractActive 1 selects Active = -1 and 2 selects Active = 0; any other value, 0
            // included, adds no condition.
            if (lContractActive == 1)
            {
                sReturn = sReturn.gsClauseAnd("soc.Active = -1");
            }
            else if (lContractActive == 2)
            {
                sReturn = sReturn.gsClauseAnd("soc.Active = 0");
            }
            
            
            
            if (lContractProduct != 0)
            {
                // This condition uses sop, which exists only when grsGetDynamicTargetGroup added
                // its join for the same nonzero product.
                sReturn = sReturn.gsClauseAnd("sop.ProductID=" + lContractProduct.ToString());
            }
            
            // The result can be empty when no node holds a usable value.
            return sReturn;
        }
        #endregion // msGetSubClause
        #endregion // InternalFunctions

        #region gbUpdate
        /// <summary>
        /// saves the configuration of the target group
        /// </summary>
        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            // Overwrites the Params memo of the row selected by target group ID and dynamic group
            // name; the name is quoted by gsStr2Sql.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql(sDynamicGroupName));

            // The result is true in every case.
            return true;
        }
        #endregion // gbUpdate

        #region gsGetConfig

        /// <summary>
        /// returns the config for the target group
        /// </summary>
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sXmlConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic"
                , "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" 
                + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // When the row has no Params, an empty Values root is returned but not stored;
            // msGetSubClause then finds no filters.
            if (sXmlConfig.bIsNullOrEmpty())
            {
                sXmlConfig = "<Values></Values>";
            }

            return sXmlConfig;
        }
        #endregion // gsGetConfig
    }
    #endregion // class SalesContracts

}
