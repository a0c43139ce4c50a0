/*
 * Builds a list of component IDs from a wizard's start-page filters and then updates each
 * component in its own database transaction. The wizard input comes from XML client values stored
 * under four page keys. bGetItemList turns the product, group, order, project and version-status
 * filters into a semicolon-separated ID list. bProcessItem runs the ticked actions in a fixed
 * order, either on the component itself or on a new version copied from it, and commits only when
 * at least one action reported a change. Each item's result is appended to the client value
 * TempProcessComponentUpdate, which bOpenServerProcess clears; the private helpers change
 * component positions, descriptions and open PPS orders.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.PPS.PPSOrders;
using ComponentsFunctions = dorrador.BusinessTasks.Manufacturing.Components.Functions;

namespace dorrador.BusinessTasks.PPS.PPSOrderTools
{
    /// <summary>
    /// Holds no state between calls: every method rereads the wizard values from client values, so
    /// the class keeps nothing besides the page-key constants.
    /// </summary>
    public class ServerProcessComponentUpdate : IServerProcess
    {
        /// <summary>
        /// Client-value key of the first wizard page's XML, which holds the product range, product
        /// group, version-status checkboxes and the sales order and project filters; both
        /// bGetItemList and bProcessItem read it.
        /// </summary>
        private const string STARTPAGEVALUES = "Wizard_ComponentUpdateDatas_StartPage";
        /// <summary>
        /// Key of the action page XML, whose checkboxes select which of the five update actions
        /// bProcessItem runs; bGetItemList also reads it to decide whether the change-product
        /// filter applies.
        /// </summary>
        private const string ACTIONPAGEVALUES = "Wizard_ComponentUpdateDatas_ActionPage";
        /// <summary>
        /// Key of the change-product page XML, which carries the outgoing and incoming product and
        /// variant IDs and the chkChangeAsComponent option that mbChangeProduct uses.
        /// </summary>
        private const string CHANGEPRODUCTPAGEVALUES = "Wizard_ComponentUpdateDatas_ChangeProductPage";
        /// <summary>
        /// Key of the page XML holding chkCreateNewComponentVersion and
        /// chkSetComponentVersionReleased, which control versioning in bProcessItem.
        /// </summary>
        private const string REFRESHCOMPONENTPAGEVALUES = "Wizard_ComponentUpdateDatas_RefreshComponentsPage";

        #region IServerProcess Members

        /// <summary>
        /// No batch-level work is needed, so the batch always closes with success.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Nothing is released on close, whether or not the run was cancelled.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        /// <summary>
        /// Collects every component that matches the wizard filters into sItemList as IDs joined by
        /// ';', for example "12;15;20", ordered by ComponentNumber within each query. It always
        /// returns true, and an empty string means no component matched.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastString sbIDList = new FastString();
            string sProductFrom;
            string sProductTo;
            string sProductGroup;
            bool bWithSubGroups;
            bool bDevelopVersion;
            bool bReleasedVersion;
            bool bBlockedVersion;
            bool bRunoutVersion;
            int lSalesOrderID;
            int lProjectID;

            string sWhereItemList = "";
            string sWhereItemList2 = "";
            string sWhereStatus = "";
            bool bFirst = true;

            bool bChangeProductEnabled;
            bool bChangeRefreshComponent;
            bool bChangeUpdateDescriptionInBD;
            bool bChangeRefreshComponentInPPS;
            bool bChangeUpdateDescriptionInPPS;
            FastString sbItemList = new FastString();

            // Each filter falls back to an empty string or 0 when its node is missing, and an
            // empty or zero filter adds no condition.
            string sXMLStartValues = ClientValues.gsGetClientValue(oClientInfo, STARTPAGEVALUES, "");

            #region get start page params

            sProductFrom = XmlFunctions.gsGetXMLText(sXMLStartValues, "//txtProductIDFromExt", "");
            sProductTo = XmlFunctions.gsGetXMLText(sXMLStartValues, "//txtProductIDToExt", "");
            sProductGroup = XmlFunctions.gsGetXMLText(sXMLStartValues, "//txtProductGroup", "");
            // Checkbox values are stored as text, and only "-1" counts as checked.
            bWithSubGroups = XmlFunctions.gsGetXMLText(sXMLStartValues, "//chkWithProductSubGroups", "") == "-1";
            bDevelopVersion = XmlFunctions.gsGetXMLText(sXMLStartValues, "//chkDevelopVersion", "") == "-1";
            bReleasedVersion = XmlFunctions.gsGetXMLText(sXMLStartValues, "//chkReleasedVersion", "") == "-1";
            bBlockedVersion = XmlFunctions.gsGetXMLText(sXMLStartValues, "//chkBlockedVersion", "") == "-1";
            bRunoutVersion = XmlFunctions.gsGetXMLText(sXMLStartValues, "//chkRunoutVersion", "") == "-1";
            lSalesOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sXMLStartValues, "//txtSalesOrderID", ""));
            lProjectID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sXMLStartValues, "//txtProjectID", ""));

            #endregion

            #region build item list

            // Both range bounds are optional and compare ProductNumber in SQL, inclusive on each
            // side.
            if (!String.IsNullOrEmpty(sProductFrom))
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts WHERE ProductNumber>=" + sProductFrom.gs2Sql() + " AND ProductID=c.ProductID)");
            if (!String.IsNullOrEmpty(sProductTo))
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts WHERE ProductNumber<=" + sProductTo.gs2Sql() + " AND ProductID=c.ProductID)");
            if (!String.IsNullOrEmpty(sProductGroup))
            {
                // With subgroups, the group's ProductGroupTree is fetched, and products are kept
                // whose group tree starts with that value, by comparing a LEFT prefix of the same
                // length. For a tree value of 6 characters, every group whose tree shares those 6
                // leading characters matches.
                if (bWithSubGroups)
                {
                    string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts p INNER JOIN tdProductGroups pg ON p.ProductGroup=pg.ProductGroupName WHERE p.ProductID=c.ProductID AND LEFT(ISNULL(ProductGroupTree,'')," + sProductGroupTree.Length.ToString()+ ")=" + sProductGroupTree.gs2Sql() + ")");
                }
                else
                    sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts WHERE ProductGroup=" + sProductGroup.gs2Sql() + " AND ProductID=c.ProductID)");
            }
            // Only a positive sales order ID filters; it keeps components whose product appears on
            // one of that order's positions.
            if (lSalesOrderID > 0)
            {
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdSalesOrderPos sop WHERE ISNULL(sop.ProductID,0)=c.ProductID AND sop.OrderID=" + lSalesOrderID.ToString() + ")");
            }
            // A project matches a component's product through either of two routes: a sales order
            // of that project whose order type has StateOutput=1, or a PPS order of the project
            // for the same product.
            if (lProjectID > 0)
            {
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "(EXISTS(SELECT * FROM tdSalesOrders so INNER JOIN tdSalesOrderPos sop ON so.OrderID=sop.OrderID INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType WHERE so.ProjectID=" + lProjectID.ToString() + " AND sot.StateOutput=1 AND ISNULL(sop.ProductID,0)=c.ProductID) OR EXISTS(SELECT * FROM tdPPSOrders WHERE ProjectID=" + lProjectID.ToString() + " AND ProductID=c.ProductID))");
            }

            // Before each query the $ComponentIDs$ placeholder is replaced by the growing list of
            // IDs already collected, so repeated queries never return an ID twice.
            sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "c.ComponentID NOT IN ($ComponentIDs$)");

            // The status clause always starts with Status=-1, and each ticked version checkbox ORs
            // in one more status. With only chkReleasedVersion ticked, the clause matches Status
            // -1 or 1.
            sWhereStatus = "c.Status=-1";
            if (bDevelopVersion)
                sWhereStatus = DataTools.gsClauseOr(sWhereStatus, "c.Status=0");
            if (bReleasedVersion)
                sWhereStatus = DataTools.gsClauseOr(sWhereStatus, "c.Status=1");
            if (bBlockedVersion)
                sWhereStatus = DataTools.gsClauseOr(sWhereStatus, "c.Status=2");
            if (bRunoutVersion)
                sWhereStatus = DataTools.gsClauseOr(sWhereStatus, "c.Status=3");

            // The OR chain is put in parentheses so it binds as a single term inside the
            // AND-joined filter.
            sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "(" + sWhereStatus + ")");

            #endregion

            #region build new version id from option

            string sChangeProductValues = "";
            string sActionValues = "";
            int lProductID_In = 0;
            sChangeProductValues = ClientValues.gsGetClientValue(oClientInfo, CHANGEPRODUCTPAGEVALUES, "");
            sActionValues = ClientValues.gsGetClientValue(oClientInfo, ACTIONPAGEVALUES, "");
            bChangeProductEnabled = XmlFunctions.gsGetXMLText(sActionValues, "chkChangeProduct", "") == "-1";
            bChangeRefreshComponent = XmlFunctions.gsGetXMLText(sActionValues, "chkRefreshComponents", "") == "-1";
            bChangeUpdateDescriptionInBD = XmlFunctions.gsGetXMLText(sActionValues, "chkUpdateDescriptionInBaseData", "") == "-1";
            bChangeRefreshComponentInPPS = XmlFunctions.gsGetXMLText(sActionValues, "chkRefreshComponentsInPPSOrders", "") == "-1";
            bChangeUpdateDescriptionInPPS = XmlFunctions.gsGetXMLText(sActionValues, "chkUpdateDescriptionInPPSOrders", "") == "-1";

            // The change-product filter applies only under three conditions: the change-product
            // page has data, chkChangeProduct is ticked, and neither the refresh action nor the
            // base-data description action is ticked.
            if (!String.IsNullOrEmpty(sChangeProductValues) & bChangeProductEnabled && !bChangeRefreshComponent && !bChangeUpdateDescriptionInBD)
            {
                try
                {
                    // The ID is taken from txtProductID_Out, the product that mbChangeProduct
                    // later replaces. A parse failure leaves 0, which turns the filter off.
                    lProductID_In = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sChangeProductValues, "//txtProductID_Out", ""));
                }
                catch
                {
                    lProductID_In = 0;
                }
            }

            // With a product set, only components that have a type 1 or type 2 position whose
            // ReferenceKeyID is that product are listed.
            if (lProductID_In > 0)
            {
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdComponentPos cpos WHERE cpos.ComponentID=c.ComponentID AND ComponentPosTypeID IN (1,2) AND ReferenceKeyID=" + lProductID_In.ToString() + ")");

            }
            // The exclusion list starts with 0 so NOT IN always gets at least one value; collected
            // IDs are appended as ",id".
            sbIDList.bAppend(0);
            sWhereItemList2 = StringFunctions.Replace(sWhereItemList, "$ComponentIDs$", sbIDList.sString);
            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "c.ComponentID", "tdComponents c", sWhereItemList2, "", "ComponentNumber ASC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The outer loop repeats the query with the updated exclusion list until a query
            // returns no rows. Each inner pass appends the IDs it finds to both the result and the
            // exclusion list. Example: if the first query returns 12 and 15, the next one runs
            // with NOT IN (0,12,15).
            while (!oRs.EOF)
            {
                while (!oRs.EOF)
                {
                    // bFirst is shared with the second phase below, so ';' separates IDs across
                    // both phases and never leads the list.
                    if (!bFirst)
                        sbItemList.bAppend(";");
                    else
                        bFirst = false;
                    sbItemList.bAppend(oRs[0].lValue);
                    sbIDList.bAppend("," + oRs[0].lValue.ToString());
                    oRs.MoveNext();
                }
                sWhereItemList2 = StringFunctions.Replace(sWhereItemList, "$ComponentIDs$", sbIDList.sString);
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "c.ComponentID", "tdComponents c", sWhereItemList2, "", "ComponentNumber ASC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            // In the second phase the same filter is rebuilt in a different clause order, without
            // the placeholder, and the final exclusion list is inserted directly. Any component
            // this query still finds is appended once.
            sWhereItemList = "";
            if (!String.IsNullOrEmpty(sProductFrom))
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts WHERE ProductNumber>=" + sProductFrom.gs2Sql() + " AND ProductID=c.ProductID)");
            if (!String.IsNullOrEmpty(sProductTo))
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts WHERE ProductNumber<=" + sProductTo.gs2Sql() + " AND ProductID=c.ProductID)");
            if (!String.IsNullOrEmpty(sProductGroup))
            {
                if (bWithSubGroups)
                {
                    string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts p INNER JOIN tdProductGroups pg ON p.ProductGroup=pg.ProductGroupName WHERE p.ProductID=c.ProductID AND LEFT(ISNULL(ProductGroupTree,'')," + sProductGroupTree.Length.ToString() + ")=" + sProductGroupTree.gs2Sql() + ")");
                }
                else
                    sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdProducts WHERE ProductGroup=" + sProductGroup.gs2Sql() + " AND ProductID=c.ProductID)");
            }
            if (lSalesOrderID > 0)
            {
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdSalesOrderPos sop WHERE ISNULL(sop.ProductID,0)=c.ProductID AND sop.OrderID=" + lSalesOrderID.ToString() + ")");
            }
            if (lProjectID > 0)
            {
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "(EXISTS(SELECT * FROM tdSalesOrders so INNER JOIN tdSalesOrderPos sop ON so.OrderID=sop.OrderID INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType WHERE so.ProjectID=" + lProjectID.ToString() + " AND sot.StateOutput=1 AND ISNULL(sop.ProductID,0)=c.ProductID) OR EXISTS(SELECT * FROM tdPPSOrders WHERE ProjectID=" + lProjectID.ToString() + " AND ProductID=c.ProductID))");
            }
            sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "(" + sWhereStatus + ")");

            if (lProductID_In > 0)
            {
                sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "EXISTS(SELECT * FROM tdComponentPos cpos WHERE cpos.ComponentID=c.ComponentID AND ComponentPosTypeID IN (1,2) AND ReferenceKeyID=" + lProductID_In.ToString() + ")");
            }
            // sbIDList now holds 0 and every ID collected above, so this query can only add IDs
            // that are not yet in sItemList.
            sWhereItemList = DataTools.gsClauseAnd(sWhereItemList, "c.ComponentID NOT IN (" + sbIDList.sString + ")");
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "c.ComponentID", "tdComponents c", sWhereItemList, "", "ComponentNumber ASC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRs.EOF)
            {
                if (!bFirst)
                    sbItemList.bAppend(";");
                else
                    bFirst = false;
                sbItemList.bAppend(oRs[0].lValue);
                oRs.MoveNext();
            }
            #endregion

            sItemList = sbItemList.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Clears TempProcessComponentUpdate so that the result entries bProcessItem appends start
        /// empty for this run.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            ClientValues.gbClearClientValue(oClientInfo, "TempProcessComponentUpdate");
            return true;
        }

        /// <summary>
        /// Processes one component ID from the item list inside one transaction. It appends
        /// ";&lt;id&gt;_-1;" to TempProcessComponentUpdate for a committed change, or
        /// ";&lt;id&gt;_0;" when nothing changed or an exception occurred. It returns false only
        /// when an action helper reports failure, after rolling back; exceptions are logged and
        /// still return true.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            string sActionValues = "";
            string sVersionValues = "";
            string sStartValues = "";
            int lVersionIDNew = 0;
            int lComponentIDToDelete = 0;

            sActionValues = ClientValues.gsGetClientValue(oClientInfo, ACTIONPAGEVALUES, "");
            sVersionValues = ClientValues.gsGetClientValue(oClientInfo, REFRESHCOMPONENTPAGEVALUES, "");
            sStartValues = ClientValues.gsGetClientValue(oClientInfo, STARTPAGEVALUES, "");

            bool bChangeProductEnabled = XmlFunctions.gsGetXMLText(sActionValues, "chkChangeProduct", "") == "-1";
            bool bChangeRefreshComponent = XmlFunctions.gsGetXMLText(sActionValues, "chkRefreshComponents", "") == "-1";
            bool bChangeUpdateDescriptionInBD = XmlFunctions.gsGetXMLText(sActionValues, "chkUpdateDescriptionInBaseData", "") == "-1";
            bool bChangeRefreshComponentInPPS = XmlFunctions.gsGetXMLText(sActionValues, "chkRefreshComponentsInPPSOrders", "") == "-1";
            bool bChangeUpdateDescriptionInPPS = XmlFunctions.gsGetXMLText(sActionValues, "chkUpdateDescriptionInPPSOrders", "") == "-1";
            // These two version options come from the refresh-components page key, not from the
            // action page.
            bool bVersionXML = XmlFunctions.gsGetXMLText(sVersionValues, "chkCreateNewComponentVersion", "") == "-1";
            bool bVersionRelease = XmlFunctions.gsGetXMLText(sVersionValues, "chkSetComponentVersionReleased", "") == "-1";

            // The status is read before the transaction begins, and it is 0 when the component row
            // is not found.
            int lStatusVersionID = DataMethods.glGetDBValue(oClientInfo, "Status", "tdComponents", "ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The start-page sales order and project narrow which PPS orders the two PPS actions
            // touch.
            int lSalesOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sStartValues, "//txtSalesOrderID", ""));
            int lProjectID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sStartValues, "//txtProjectID", ""));
            try
            {
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

                // A component with status 1 is moved to status 3 first. This change survives only
                // if the transaction commits, and it is set back to 1 when something actually
                // changed.
                if (lStatusVersionID == 1) //Freigegeben
                    DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "Status=3", "ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString());

                // Only a status-1 component gets a new version. The highest VersionID among
                // components with the same ProductID and VariantID feeds lGetNewVersionID, the
                // component is copied under that version, and all later actions work on the copy.
                if (lStatusVersionID == 1 && bVersionXML)
                {
                    int lProductIDNew = 0;
                    int lVariantIDNew = 0;
                    int lVersionIDMax = 0;
                    lProductIDNew = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdComponents", "ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lVariantIDNew = DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdComponents", "ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Example: components of one product and variant with versions 1 and 3 give a
                    // maximum of 3, from which lGetNewVersionID derives the new version.
                    lVersionIDMax = DataMethods.glGetDBValue(oClientInfo, "max(Versionid)", "tdComponents", "Productid=" + lProductIDNew.ToString() + " and Variantid=" + lVariantIDNew.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lVersionIDNew = ComponentsFunctions.lGetNewVersionID(oClientInfo, lVersionIDMax);
                    int lNewStlID = ComponentsFunctions.lCopyComponent(oClientInfo, DataTypeFunctions.glCInt(sItemID), lVersionIDNew, -1, 0, true);
                    lComponentIDToDelete = lNewStlID;
                }
                else
                {
                    // Otherwise every action below works on the selected component itself.
                    lComponentIDToDelete = DataTypeFunctions.glCInt(sItemID);
                }
                // bChangeVersion turns true once any executed action reports a change, and later
                // actions cannot reset it.
                bool bChangeVersion = false;

                // Actions run in a fixed order: product change, component refresh, base-data
                // description, PPS order refresh, PPS description. The first one that returns
                // false rolls back everything done so far, including the status change and any
                // copy, and ends the item with false.
                if (bChangeProductEnabled)
                {
                    bool bChanged = false;
                    if (!this.mbChangeProduct(oClientInfo, lComponentIDToDelete, ref bChanged))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return false;
                    }
                    else if (!bChangeVersion)
                        bChangeVersion = bChanged;
                }
                if (bChangeRefreshComponent)
                {
                    bool bChanged = false;
                    if (!this.mbRefreshComponent(oClientInfo, lComponentIDToDelete, ref bChanged))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return false;
                    }
                    else if (!bChangeVersion)
                        bChangeVersion = bChanged;
                }
                if (bChangeUpdateDescriptionInBD)
                {
                    bool bChanged = false;
                    if (!this.mbUpdateDescritpionInBaseData(oClientInfo, lComponentIDToDelete, ref bChanged))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return false;
                    }
                    else if (!bChangeVersion)
                        bChangeVersion = bChanged;
                }
                // Both PPS actions receive the start-page filters, so when those IDs are positive
                // only orders of that sales order or project are touched.
                if (bChangeRefreshComponentInPPS)
                {
                    bool bChanged = false;
                    if (!this.mbUpdatePPSOrderFromComponent(oClientInfo, lComponentIDToDelete, lSalesOrderID, lProjectID, ref bChanged))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return false;
                    }
                    else if (!bChangeVersion)
                        bChangeVersion = bChanged;
                }
                if (bChangeUpdateDescriptionInPPS)
                {
                    bool bChanged = false;
                    if (!this.mbUpdateDescriptionInPPSOrders(oClientInfo, lComponentIDToDelete, lSalesOrderID, lProjectID, ref bChanged))
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return false;
                    }
                    else if (!bChangeVersion)
                        bChangeVersion = bChanged;
                }
                // A status-1 component with a real change is set back to status 1, which undoes
                // the interim status 3 on the original.
                if (bChangeVersion && lStatusVersionID == 1)
                {
                    //Neuer Status der Stückliste:
                    DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "Status=1", "ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString());
                }
                // Without any change, the rollback discards the interim status and any new version
                // copy, and the item still counts as processed with result 0.
                if (!bChangeVersion)
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    string sValue = ClientValues.gsGetClientValue(oClientInfo, "TempProcessComponentUpdate", "");
                    sValue = sValue + ";" + lComponentIDToDelete.ToString() + "_0;";
                    ClientValues.gbSetClientValue(oClientInfo, "TempProcessComponentUpdate", sValue);
                    return true;
                }
                else
                {
                    // With both version options ticked, the copy becomes status 1 and the original
                    // status 2 in the same transaction. The original thus passes through 3 and 1
                    // and ends at 2.
                    if (bVersionXML && bVersionRelease)
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "Status=1", "ComponentID=" + lComponentIDToDelete.ToString());
                        DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "Status=2", "ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString());
                    }
                    // The commit happens only here, after every ticked action succeeded and at
                    // least one of them changed data.
                    oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                    string sValue = ClientValues.gsGetClientValue(oClientInfo, "TempProcessComponentUpdate", "");
                    sValue = sValue + ";" + lComponentIDToDelete.ToString() + "_-1;";
                    ClientValues.gbSetClientValue(oClientInfo, "TempProcessComponentUpdate", sValue);
                }
            }
            catch (Exception ex)
            {
                // Any exception is rolled back and written to the system log with its message. The
                // item is recorded with result 0 instead of failing the run.
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.LogSysEvent("ComponentUpdateProcess Exception: " + ex.Message);

                string sValue = ClientValues.gsGetClientValue(oClientInfo, "TempProcessComponentUpdate", "");
                sValue = sValue + ";" + lComponentIDToDelete.ToString() + "_0;";
                ClientValues.gbSetClientValue(oClientInfo, "TempProcessComponentUpdate", sValue);
            }

            return true;
        }


        /// <summary>
        /// Replaces the outgoing product and variant with the incoming ones in every position of
        /// lComponentID that references the outgoing pair, using the change-product page values. It
        /// returns false with a translated error when the page data is missing or incomplete, and
        /// sets bChanged only when a position was updated.
        /// </summary>
        private bool mbChangeProduct(ClientInfo oClientInfo, int lComponentID, ref bool bChanged)
        {
            string sActionValues = "";
            sActionValues = ClientValues.gsGetClientValue(oClientInfo, CHANGEPRODUCTPAGEVALUES, "");
            if (String.IsNullOrEmpty(sActionValues))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Für den Austausch der Artikel wurde keine Daten übergeben."));
                return false;
            }
            int lProductID_Out;
            int lProductID_In;
            int lVariantID_Out = 0;
            int lVariantID_In = 0;
            bool bInVariant = false;
            bool bOutVariant = false;
            try
            {
                // A parse failure counts as 0, and a 0 on either side stops the change as
                // incomplete.
                lProductID_Out = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sActionValues, "//txtProductID_Out", ""));
            }
            catch
            {
                lProductID_Out = 0;
            }

            try
            {
                lProductID_In = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sActionValues, "//txtProductID_In", ""));
            }
            catch
            {
                lProductID_In = 0;
            }
            if (lProductID_In == 0 || lProductID_Out == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Für den Austausch der Artikel wurde eine unvollständige Konfiguration übergeben."));
                return false;
            }

            // chkChangeAsComponent decides whether replaced positions become type 1 positions
            // linked to a component version, or type 2 positions.
            bool bChangeAsComponent = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sActionValues, "//chkChangeAsComponent", ""));

            // A product flagged by gbGetMainVariantInfo needs a nonzero variant ID on that side.
            // Without the flag the variant stays 0, and positions are then matched against variant
            // 0.
            StockProductInfo.gbGetMainVariantInfo(oClientInfo, lProductID_Out, ref bOutVariant);
            StockProductInfo.gbGetMainVariantInfo(oClientInfo, lProductID_In, ref bInVariant);

            if (bOutVariant)
            {
                try
                {
                    lVariantID_Out = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sActionValues, "//txtVariantID_Out", ""));
                }
                catch
                {
                    lVariantID_Out = 0;
                }
                if (lVariantID_Out == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Für den Austausch wurde eine unvollständige Variantdefinition übergeben."));
                    return false;
                }
            }
            if (bInVariant)
            {
                try
                {
                    lVariantID_In = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sActionValues, "//txtVariantID_In", ""));
                }
                catch
                {
                    lVariantID_In = 0;
                }
                if (lVariantID_In == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Für den Austausch wurde eine unvollständige Variantdefinition übergeben."));
                    return false;
                }
            }
            // All positions of the component are loaded once, and the recordset still stands on
            // its first row when the external-production type is read below.
            Recordset oRsComponentPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentID=" + lComponentID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            string sDesc;
            string sBaseUnit;
            string sComponentPosUnit;
            string sSet;

            // The ExternalProduction type of the current row supplies the IsExternalProduction,
            // IsInformation and IsStockReturn flags used to look up the equivalent type for the
            // new position type.
            Recordset oExtProdType = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPosExternalProductionTypes", "ExternalProductionTypeID=" + oRsComponentPos["ExternalProduction"].lValue.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The new text is the incoming product's Matchcode, followed by " - " and the variant
            // description when a variant is set.
            sDesc = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProducts", "ProductID=" + lProductID_In.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lVariantID_In != 0)
                sDesc += " - " + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + lVariantID_In.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sBaseUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID_In.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The position unit uses ProductionUnit and falls back to BaseUnit when that is empty.
            sComponentPosUnit = DataMethods.gsGetDBValue(oClientInfo, "ProductionUnit", "tdProducts", "ProductID=" + lProductID_In.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (string.IsNullOrEmpty(sComponentPosUnit))
                sComponentPosUnit = sBaseUnit;

            // One SET clause is built and reused for all matching positions; its reference fields
            // point to the incoming product and variant.
            sSet = "DescriptionText=" + sDesc.gs2Sql() + ",ReferenceKeyID=" + lProductID_In.ToString() + ",ReferenceKeyVariantID=" + lVariantID_In.ToString() + ",BaseUnit=" + sBaseUnit.gs2Sql() + ",ComponentPosUnit=" + sComponentPosUnit.gs2Sql();
            if (bChangeAsComponent)
            {
                // Type 1 positions are fixed with ReferenceIsFixed=-1 to the VersionID of the
                // incoming product's Status=1 component, or 0 when there is none. An
                // IsExternalProduction value of -2 is looked up as -1.
                int lVersionIDNew = DataMethods.glGetDBValue(oClientInfo, "VersionID", "tdComponents", "ProductID=" + lProductID_In.ToString() + " AND VariantID=" + lVariantID_In.ToString() + " AND Status=1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lNewExternalProductionType = DataMethods.glGetDBValue(oClientInfo, "ExternalProductionTypeID", "tdComponentPosExternalProductionTypes", "ComponentPosTypeID=1 AND IsExternalProduction=" + BasicFunctions.IIf(oExtProdType["IsExternalProduction"].lValue == -2 , -1, oExtProdType["IsExternalProduction"].lValue).ToString() + " AND IsInformation=" + oExtProdType["IsInformation"].lValue.ToString() + " AND IsStockReturn=" + oExtProdType["IsStockReturn"].lValue.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sSet = sSet + ",ComponentPosTypeID=1,ReferenceIsFixed=-1,ReferenceKeyVersionID=" + lVersionIDNew.ToString() + ",ExternalProduction=" + lNewExternalProductionType.ToString();
            }
            else
            {
                // Type 2 positions drop the version link: both ReferenceIsFixed and
                // ReferenceKeyVersionID are 0.
                int lNewExternalProductionType = DataMethods.glGetDBValue(oClientInfo, "ExternalProductionTypeID", "tdComponentPosExternalProductionTypes", "ComponentPosTypeID=2 AND IsExternalProduction=" + BasicFunctions.IIf(oExtProdType["IsExternalProduction"].lValue == -2, -1, oExtProdType["IsExternalProduction"].lValue).ToString() + " AND IsInformation=" + oExtProdType["IsInformation"].lValue.ToString() + " AND IsStockReturn=" + oExtProdType["IsStockReturn"].lValue.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sSet = sSet + ",ComponentPosTypeID=2,ReferenceIsFixed=0,ReferenceKeyVersionID=0,ExternalProduction=" + lNewExternalProductionType.ToString();
            }

            while (!oRsComponentPos.EOF)
            {
                // Only exact product and variant matches change. Example: outgoing product 100
                // without a variant and incoming product 200 with variant 7 turn every position
                // with ReferenceKeyID 100 and ReferenceKeyVariantID 0 into 200 and 7.
                if (oRsComponentPos["ReferenceKeyID"].lValue == lProductID_Out && oRsComponentPos["ReferenceKeyVariantID"].lValue == lVariantID_Out)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos", sSet, "ComponentPosID=" + oRsComponentPos["ComponentPosID"].lValue.ToString());
                    // Attribute values are regenerated for each updated position after its
                    // reference changes.
                    ComponentsFunctions.gbCreatePositionAttributeValues(oClientInfo, oRsComponentPos["ComponentPosID"].lValue);
                    bChanged = true;
                }
                oRsComponentPos.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Rebuilds every component position, in any component, that embeds this component's
        /// product and variant as a type 1 position with ReferenceIsFixed of 0 or more. It does
        /// this by deleting the position's substructure and copying lComponentID into it. It
        /// returns false when the component row is missing or a delete or copy fails; otherwise
        /// bChanged is set to true even if no position matched.
        /// </summary>
        private bool mbRefreshComponent(ClientInfo oClientInfo, int lComponentID, ref bool bChanged)
        {
            Recordset oRsComponent = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" + lComponentID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (oRsComponent.EOF)
                return false;

            // Positions with ReferenceIsFixed=-1, the value mbChangeProduct sets on type 1
            // positions, are left out.
            Recordset oRsComponentsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentPosTypeID=1 AND ReferenceKeyID=" + oRsComponent["ProductID"].lValue.ToString() + " AND ReferenceKeyVariantID=" + oRsComponent["VariantID"].lValue.ToString() + " AND ReferenceIsFixed>=0", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRsComponentsPos.EOF)
            {
                // The delete comes before the copy, so each position ends up holding only the
                // freshly copied structure. A failing step stops the loop, and the caller rolls
                // back.
                if (!ComponentsFunctions.bDeleteComponentPos(oClientInfo, oRsComponentsPos["ComponentID"].lValue, oRsComponentsPos["ComponentPosID"].lValue, oRsComponentsPos["ComponentPosID"].lValue))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Stücklistenstruktur konnte nicht gelöscht werden"));
                    return false;
                }
                if (!ComponentsFunctions.bCopyComponent2ComponentPos(oClientInfo, lComponentID, oRsComponentsPos["ComponentID"].lValue, oRsComponentsPos["ComponentPosID"].lValue, 0, oRsComponentsPos["ComponentPosID"].lValue))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Stücklistenstruktur konnte nicht erzeugt werden"));
                    return false;
                }
                oRsComponentsPos.MoveNext();
            }
            bChanged = true;
            return true;
        }

        /// <summary>
        /// Recomputes the component's own description and each position's description from base
        /// data. It writes only values that differ, sets bChanged for any write, and always returns
        /// true.
        /// </summary>
        private bool mbUpdateDescritpionInBaseData(ClientInfo oClientInfo, int lComponentID, ref bool bChanged)
        {
            string sMatchCode = DataMethods.gsGetDBValue(oClientInfo, "p.Matchcode", "tdProducts p INNER JOIN tdComponents c ON p.ProductID=c.ProductID", "c.ComponentID=" + lComponentID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sProductVariant = DataMethods.gsGetDBValue(oClientInfo, "pv.VariantDesc", "tdProductVariants pv INNER JOIN tdComponents c ON pv.VariantID=c.VariantID", "c.ComponentID=" + lComponentID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sDesc = DataMethods.gsGetDBValue(oClientInfo, "DescriptionText", "tdComponents", "ComponentID=" + lComponentID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sDescNew;
            // The component text is the Matchcode alone, or the Matchcode, a space and the
            // VariantDesc when the component's variant has a description.
            if (string.IsNullOrEmpty(sProductVariant))
                sDescNew = sMatchCode;
            else
                sDescNew = sMatchCode + " " + sProductVariant;

            if (sDescNew != sDesc)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "DescriptionText=" + sDescNew.gs2Sql(), "ComponentID=" + lComponentID.ToString());
                bChanged = true;
            }
            // Positions are processed in PosIndex order.
            Recordset oRsComponentPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentID=" + lComponentID.ToString(), "", "PosIndex ASC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRsComponentPos.EOF)
            {
                // Each position type builds its text differently. Type 2 uses Name1, plus "-" and
                // VariantDesc when a variant is set; type 1 uses Matchcode. Other types with a
                // reference use the entity description for the EntityName stored in
                // tdComponentPosTypes.
                if (oRsComponentPos["ComponentPosTypeID"].lValue == 2)
                {
                    sDesc = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + oRsComponentPos["ReferenceKeyID"].lValue.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (oRsComponentPos["ReferenceKeyVariantID"].lValue > 0)
                    {
                        sDesc = sDesc + "-" + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + oRsComponentPos["ReferenceKeyVariantID"].lValue.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                }
                else if (oRsComponentPos["ComponentPosTypeID"].lValue == 1)
                {
                    sDesc = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProducts", "ProductID=" + oRsComponentPos["ReferenceKeyID"].lValue.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                else
                {
                    if (oRsComponentPos["ReferenceKeyID"].lValue != 0)
                    {
                        string sEntityName = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tdComponentPosTypes", "ComponentPosTypeID=" + oRsComponentPos["ComponentPosTypeID"].lValue.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        sDesc = Entities.gsGetEntityDesc(oClientInfo, sEntityName, oRsComponentPos["ReferenceKeyID"].lValue, wfEnumEntityDescType.wfEnumEntityDescDefault);
                    }
                }
                // An empty computed text never overwrites a position's description.
                if (!String.IsNullOrEmpty(sDesc) && oRsComponentPos["DescriptionText"].sValue != sDesc)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos", "DescriptionText=" + sDesc.gs2Sql(255), "ComponentPosID=" + oRsComponentPos["ComponentPosID"].lValue.ToString());
                    bChanged = true;
                }
                oRsComponentPos.MoveNext();
            }

            return true;
        }

        /// <summary>
        /// Regenerates the positions of open PPS orders built for this component's product and
        /// variant. For each order the state is reset to 1, old positions and sub-orders are
        /// deleted, positions are created again from lComponentID with the order's BaseQuantity,
        /// and the state is set to 1 with OrderQuantity. Orders blocked by
        /// mbPPSOrderRefreshPossible are skipped; any other failure adds a translated error and
        /// returns false so the caller rolls back.
        /// </summary>
        private bool mbUpdatePPSOrderFromComponent(ClientInfo oClientInfo, int lComponentID, int lSalesOrderID, int lProjectID, ref bool bChanged)
        {
            Recordset oRsComponents = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" + lComponentID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sWhere = "ProductID=" + oRsComponents["ProductID"].lValue.ToString();
            sWhere = DataTools.gsClauseAnd(sWhere, "VariantID=" + oRsComponents["VariantID"].lValue.ToString());
            // An order qualifies only when it has a state row with State2=0 and IsClosed=0.
            sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(SELECT * FROM tdPPSOrderStates pos WHERE pos.PPSOrderID=tdPPSOrders.PPSOrderID AND State2=0) AND IsClosed=0");
            // A sales order filter matches orders tied to one of that order's positions, or orders
            // that reference the sales order directly.
            if (lSalesOrderID > 0)
                sWhere = DataTools.gsClauseAnd(sWhere, "(ISNULL(SalesOrderPosID,0) IN (SELECT OrderPosID FROM tdSalesOrderPos WHERE OrderID=" + lSalesOrderID.ToString() + ") OR ReferenceSalesOrderID=" + lSalesOrderID.ToString() + ")");
            if (lProjectID > 0)
                sWhere = DataTools.gsClauseAnd(sWhere, "ProjectID=" + lProjectID.ToString());

            Recordset oRsPPSOrder = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPPSOrders", sWhere, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRsPPSOrder.EOF)
            {
                // Orders whose sub-orders are already progressed or closed are skipped without an
                // error, and bChanged is left untouched for them.
                if (!this.mbPPSOrderRefreshPossible(oClientInfo, oRsPPSOrder["PPSOrderID"].lValue))
                {
                    oRsPPSOrder.MoveNext();
                    continue;
                }

                // The state is reset before the positions are deleted. On failure, the order
                // number is inserted into the error text.
                if (!PPSOrderStateFunctions.gbReSetOrderState(oClientInfo, oRsPPSOrder["PPSOrderID"].lValue, 1))
                {
                    string sErr = Dictionary.gsTranslate(oClientInfo, "Auftragsstatus für Auftrag $1 konnte nicht zurückgesetzt werden.");
                    sErr = StringFunctions.Replace(sErr, "$1", DataMethods.gsGetDBValue(oClientInfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=" + oRsPPSOrder["PPSOrderID"].lValue.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
                    oClientInfo.oErrors.bAdd(sErr);
                    return false;
                }

                //Alte Auftragspositionen löschen
                this.mDeletePPSOrderPositions(oClientInfo, oRsPPSOrder["PPSOrderID"].lValue);

                PPSOrder oNewPPSOrder = new PPSOrder();
                // The main order is the one named by MainPPSOrderID, or the order itself when that
                // ID is 0, and it is passed to the position generator.
                PPSOrder oMainPPSOrder = new PPSOrder();
                oNewPPSOrder.bLoad(oClientInfo, oRsPPSOrder["PPSOrderID"].lValue);
                if (oRsPPSOrder["MainPPSOrderID"].lValue != 0)
                    oMainPPSOrder.bLoad(oClientInfo, oRsPPSOrder["MainPPSOrderID"].lValue);
                else
                    oMainPPSOrder.bLoad(oClientInfo, oRsPPSOrder["PPSOrderID"].lValue);
                // lOrderPosIndex starts at 0 and is advanced by reference inside the generator.
                int lOrderPosIndex = 0;
                // A false result here aborts the whole item. Positions already deleted are
                // restored only by the caller's rollback.
                if (!PPSOrderPosFunctions.gbCreatePPSOrderPositionsFromComponent(oClientInfo, oRsPPSOrder["PPSOrderID"].lValue, lComponentID, oRsPPSOrder["BaseQuantity"].cValue, 1, oNewPPSOrder.oPositions, oNewPPSOrder.oMember, ref lOrderPosIndex, false, oMainPPSOrder))
                {
                    string sErr = Dictionary.gsTranslate(oClientInfo, "Fehler beim Neuerzeugung von Auftrag $1");
                    sErr = StringFunctions.Replace(sErr, "$1", oNewPPSOrder.oMember.get_sProp("PPSOrderNumber", ""));
                    oClientInfo.oErrors.bAdd(sErr);
                    return false;
                }
                // The new state uses OrderQuantity from the loaded order's member data, or 0 when
                // that property is absent.
                if (!PPSOrderStateFunctions.gbSetOrderState(oClientInfo, oNewPPSOrder.lPPSOrderID, 1, oNewPPSOrder.oMember.get_cProp("OrderQuantity", 0m), true))
                {
                    string sErr = Dictionary.gsTranslate(oClientInfo, "Auftragsstatus für Auftrag $1 konnte nicht gesetzt werden.");
                    sErr = StringFunctions.Replace(sErr, "$1", oNewPPSOrder.oMember.get_sProp("PPSOrderNumber", ""));
                    oClientInfo.oErrors.bAdd(sErr);
                    oClientInfo.LogSysEvent("OrderStatus setzen fehlerhaft: " + sErr);
                    return false;
                }
                bChanged = true;
                oRsPPSOrder.MoveNext();
            }

            return true;
        }

        /// <summary>
        /// Copies the component's description onto matching open PPS orders. It also copies each
        /// component position's description onto the PPS order positions that carry its
        /// ComponentPosID. Updated row counts decide bChanged, and the method always returns true.
        /// </summary>
        private bool mbUpdateDescriptionInPPSOrders(ClientInfo oClientInfo, int lComponentID, int lSalesOrderID, int lProjectID, ref bool bChanged)
        {
            int iCount = 0;
            Recordset oRsComponents = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" + lComponentID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            Recordset oRsComponentPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentID=" + lComponentID.ToString(), "", "PosIndex,ComponentPosID ASC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sWhere = "ComponentID=" + lComponentID.ToString();
            // Only orders whose state row has State2=0 and whose text differs are updated, so an
            // order that is already current adds nothing to the count.
            sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(SELECT * FROM tdPPSOrderStates pos WHERE pos.PPSOrderID=tdPPSOrders.PPSOrderID AND State2=0)");
            sWhere = DataTools.gsClauseAnd(sWhere, "DescriptionText<>" + oRsComponents["DescriptionText"].sValue.gs2Sql());
            if (lSalesOrderID > 0)
                sWhere = DataTools.gsClauseAnd(sWhere, "(ISNULL(SalesOrderPosID,0) IN (SELECT OrderPosID FROM tdSalesOrderPos WHERE OrderID=" + lSalesOrderID.ToString() + ") OR ReferenceSalesOrderID=" + lSalesOrderID.ToString() + ")");
            if (lProjectID > 0)
                sWhere = DataTools.gsClauseAnd(sWhere, "ProjectID=" + lProjectID.ToString());

            // glDBUpdate returns the number of updated rows, and a positive count sets bChanged.
            iCount = DataMethods2.glDBUpdate(oClientInfo, "tdPPSOrders", "DescriptionText=" + oRsComponents["DescriptionText"].sValue.gs2Sql(), sWhere);
            if (iCount > 0)
                bChanged = true;

            // Each component position updates the order positions carrying its ComponentPosID. The
            // sales order and project filters are applied through the owning PPS order.
            while (!oRsComponentPos.EOF)
            {
                iCount = 0;
                sWhere = "ComponentPosID=" + oRsComponentPos["ComponentPosID"].lValue.ToString();
                sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(SELECT PPSOrderID FROM tdPPSOrderStates pos WHERE pos.PPSOrderID=tdPPSOrderPositions.PPSOrderID AND State2=0)");
                sWhere = DataTools.gsClauseAnd(sWhere, "DescriptionText<>" + oRsComponentPos["DescriptionText"].sValue.gs2Sql());
                if (lSalesOrderID > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(SELECT PPSOrderID FROM tdPPSOrders WHERE PPSOrderID=tdPPSOrderPositions.PPSOrderID AND (ISNULL(SalesOrderPosID,0) IN (SELECT OrderPosID FROM tdSalesOrderPos WHERE OrderID=" + lSalesOrderID.ToString() + ") OR ReferenceSalesOrderID=" + lSalesOrderID.ToString() + "))");
                if (lProjectID > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(SELECT PPSOrderID FROM tdPPSOrders WHERE PPSOrderID=tdPPSOrderPositions.PPSOrderID AND ProjectID=" + lProjectID.ToString() + ")");
                iCount = DataMethods2.glDBUpdate(oClientInfo, "tdPPSOrderPositions", "DescriptionText=" + oRsComponentPos["DescriptionText"].sValue.gs2Sql(), sWhere);
                if (iCount > 0)
                    bChanged = true;

                oRsComponentPos.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Deletes every position of the PPS order, first deleting any sub-order a position points
        /// to. A failed sub-order delete is only logged with the collected error text, and the
        /// position is still deleted.
        /// </summary>
        private void mDeletePPSOrderPositions(ClientInfo oClientInfo, int lPPSOrderID)
        {
            Recordset oRsPosToDelete = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPPSOrderPositions", "PPSOrderID=" + lPPSOrderID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!oRsPosToDelete.EOF)
            {

                //bei Unteraufträgen den Teilauftrag muss auch gelöscht werden
                if (oRsPosToDelete["PPSSubOrderID"].lValue > 0)
                {
                    if (!PPSOrderFunctions.gbDeletePPSOrder(oClientInfo, oRsPosToDelete["PPSSubOrderID"].lValue, true))
                    {
                        oClientInfo.LogSysEvent("Auftrag " + oRsPosToDelete["PPSSubOrderID"].lValue.ToString() + " kann nicht gelöscht werden: " + oClientInfo.oErrors.sErrText());
                    }
                }
                // Each position is deleted by its own ID while the loop walks the recordset loaded
                // beforehand.
                DataMethods2.glDBDelete(oClientInfo, "tdPPSOrderPositions", "PPSOrderPosID=" + oRsPosToDelete["PPSOrderPosID"].lValue.ToString());
                oRsPosToDelete.MoveNext();
            }
        }

        /// <summary>
        /// Checks recursively that no sub-order below lPPSOrderID has a State2 other than 0 or is
        /// closed, and returns false at the first such sub-order; an order without sub-orders
        /// returns true. Example: if order 5 has sub-order 8 with State2 of 2, the check returns
        /// false and mbUpdatePPSOrderFromComponent skips order 5.
        /// </summary>
        private bool mbPPSOrderRefreshPossible(ClientInfo oClientInfo, int lPPSOrderID)
        {
            Recordset oRsPosCheck = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "PPSSubOrderID", "tdPPSOrderPositions", "PPSOrderID=@PPSOrderID AND ISNULL(PPSSubOrderID,0)>0", new QueryParams("PPSOrderID", lPPSOrderID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!oRsPosCheck.EOF)
            {
                // A missing state row reads as 0 and a missing IsClosed reads as false, so neither
                // case alone blocks the refresh.
                decimal cState2 = DataMethods.gcGetDBValuePQ(oClientInfo, "State2", "tdPPSOrderStates", "PPSOrderID=@PPSOrderID", new QueryParams("PPSOrderID", oRsPosCheck[0].lValue), 0m, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (cState2 != 0)
                {
                    return false;
                }
                if (DataMethods.gbGetDBValuePQ(oClientInfo, "IsClosed", "tdPPSOrders", "PPSOrderID=@PPSOrderID", new QueryParams("PPSOrderID", oRsPosCheck[0].lValue), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    return false;
                }
                // The recursion descends through sub-orders of sub-orders, so the whole tree below
                // the order must be open.
                if (!mbPPSOrderRefreshPossible(oClientInfo, oRsPosCheck[0].lValue))
                {
                    return false;
                }
                oRsPosCheck.MoveNext();
            }

            return true;
        }




        #endregion
    }
}
