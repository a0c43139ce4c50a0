/*
 * Renders a two-level product catalog menu as nested divs, plus a jQuery script that slides each
 * sub list open and closed on hover. bDraw reads the element properties and queries the child
 * catalogs of a start node with mfrsGetMainCatalogs. For each catalog it builds a link with
 * msGetCatalogLink, choosing the target page by whether mbCatalogHasChildCatalogs finds children,
 * and a caption with msGetCatalogDesc. It then repeats this for that catalog's direct children
 * inside a hidden div. The approval clause and the CheckEmpty flag are worked out once in bDraw
 * and passed to every query, so both levels are filtered the same way.
 */
using System.Linq;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Main;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    /// <summary>
    ///Element: ProductCatalogMenue
    ///<para>Diese Komponente zeigt als Ausgangspunkt den ersten Level des Produktkatalogs.</para>
    /// </summary>
    public class ProductCatalogMenue : WPElement
    {
        /// <summary>
        ///Zeichnet das HTML für dieses WPElement
        /// </summary>
        /// <param name="osHTML">der HTML Stream</param>
        /// <returns>Erfolg als Boolean</returns>
        public override bool bDraw(FastString osHTML)
        {
            // If the properties cannot be read, nothing is written and false is returned.
            if (!bReadProps()) return false;

            string sClassMain = string.Empty;
            string sClassCatalogMainDesc = string.Empty;
            string sClassCatalogMain = string.Empty;
            string sClassCatalogSub = string.Empty;
            string sClassCatalogDivSub = string.Empty;
            string sApprovalClause = string.Empty;
            bool bUseApproval = false;
            bool bCheckEmpty = false;

            int lStartCatalogID = 0;
            int lTargetPageIDSubs = 0;
            int lTargetPageFinalID = 0;
            int lAnimationSpeed = 0;

            int lCatalog;
            int lSubCatalog;
            string sCaption;
            string sTargetLink = string.Empty;

            DynamicObject oProps = this.oProps;

            // Each CSS class prefers the "WPFormat...Ext" property and falls back to the plain
            // property when that is empty; the same pattern repeats for the other class settings
            // below.
            sClassMain = oProps.get_sProp("WPFormatClassMainExt", "");
            if (string.IsNullOrEmpty(sClassMain))
            {
                sClassMain = oProps.get_sProp("ClassMain", "");
            }

            sClassCatalogMain = oProps.get_sProp("WPFormatClassCatalogMainExt", "");
            if (string.IsNullOrEmpty(sClassCatalogMain))
            {
                sClassCatalogMain = oProps.get_sProp("ClassCatalogMain", "");
            }

            sClassCatalogMainDesc = oProps.get_sProp("WPFormatClassCatalogMainDescExt", "");

            if (string.IsNullOrEmpty(sClassCatalogMainDesc))
            {
                sClassCatalogMainDesc = oProps.get_sProp("ClassCatalogMainDesc", "");
            }

            sClassCatalogSub = oProps.get_sProp("WPFormatClassCatalogSubExt", "");
            if (string.IsNullOrEmpty(sClassCatalogSub))
            {
                sClassCatalogSub = oProps.get_sProp("ClassCatalogSub", "");
            }

            sClassCatalogDivSub = oProps.get_sProp("WPFormatClassCatalogDivSubExt", "");
            if (string.IsNullOrEmpty(sClassCatalogDivSub))
            {
                sClassCatalogDivSub = oProps.get_sProp("ClassCatalogDivSub", "");
            }
            // A start ID of 0 leaves the tree prefix empty in mfrsGetMainCatalogs, so the first
            // level of the whole catalog is listed.
            lStartCatalogID = oProps.get_lProp("StartCatalogID", 0);
            // Page used for catalogs that have subcatalogs; 0 makes msGetCatalogLink fall back to
            // the current page.
            lTargetPageIDSubs = oProps.get_lProp("TargetPageID", 0);
            // Page used for catalogs without subcatalogs, read from the property key exactly as
            // spelled; 0 again falls back to the current page.
            lTargetPageFinalID = oProps.get_lProp("TargePageFinalID", 0);
            lAnimationSpeed = oProps.get_lProp("AnimationSpeed", 0);
            // An unset or zero speed becomes 50, the same value bOnInsertNewElement stores; it is
            // passed to slideToggle as a duration in milliseconds.
            if (lAnimationSpeed == 0) lAnimationSpeed = 50;

            // With CheckEmpty, both the catalog queries and the child check keep only catalogs
            // that have visible products somewhere beneath them.
            bCheckEmpty = oProps.get_bProp("CheckEmpty", false);

            // Catalog Approval auswerten
            bUseApproval = DataMethods.gbGetDBValue(moPortalInfo.oClientInfo, "UseApprovals", "tdWPPortals", "PortalID=" + moPortalInfo.lPortalID.ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The approval clause is built only when the portal's UseApprovals flag is set;
            // otherwise it stays empty and no approval condition is added to any query.
            if (bUseApproval)
            {
                // Produktkatalog Approval
                sApprovalClause = ShopFunctions.gsGetCatalogApprovalClause(moPortalInfo);
            }

            FastRecordset frsMainCatalogs;
            frsMainCatalogs = mfrsGetMainCatalogs(moPortalInfo, lStartCatalogID, sApprovalClause, bUseApproval, bCheckEmpty);

            // With no first-level catalogs the method returns true without writing anything, not
            // even the container or the script.
            if (frsMainCatalogs.EOF) return true;


            // keine Standard-Catalog-Class ?
            if (string.IsNullOrEmpty(sClassCatalogMain)) sClassCatalogMain = "wfClass_" + sElementName + "_Main";

            // keine Default Div-Class ?
            if (string.IsNullOrEmpty(sClassCatalogDivSub)) sClassCatalogDivSub = "wfClass_" + sElementName + "_Sub";



            // The element name is the container id and the prefix of every catalog id below.
            osHTML.bAppend("<div curDivID='0' style=\"display: table-row;\" id=\"" + sElementName + "\" ");
            if (!string.IsNullOrEmpty(sClassMain)) osHTML.bAppend(" class=\"" + sClassMain + "\" ");
            osHTML.bAppend(">");

            while (!frsMainCatalogs.EOF)
            {
                // Column 0 is CatalogID in both query variants of mfrsGetMainCatalogs.
                lCatalog = frsMainCatalogs[0].lValue;

                // Link bestimmen
                if (mbCatalogHasChildCatalogs(moPortalInfo, lCatalog, sApprovalClause, bUseApproval, bCheckEmpty))
                    sTargetLink = msGetCatalogLink(moPortalInfo, lCatalog, lTargetPageIDSubs, moPage.lCurrentPageID);
                else
                    sTargetLink = msGetCatalogLink(moPortalInfo, lCatalog, lTargetPageFinalID, moPage.lCurrentPageID);


                // An empty link comes back when the mapped page fails the rights check; the
                // catalog and its whole sub list are then left out.
                if (string.IsNullOrEmpty(sTargetLink))
                {
                    // nicht ermittelbar - weg damit                    
                }
                else
                {
                    // hole die Überschrift des Catalogs
                    sCaption = msGetCatalogDesc(moPortalInfo, lCatalog);

                    // Ids combine element name and catalog ID, e.g. element "Menu1" and catalog 12
                    // give "Menu1_Catalog12".
                    osHTML.bAppend("<div id=\"" + sElementName + "_Catalog" + lCatalog + "\" ");
                    osHTML.bAppend(" style=\"float: left;position: relative;\" ");
                    if (!string.IsNullOrEmpty(sClassCatalogMain)) osHTML.bAppend(" class=\"" + sClassCatalogMain + "\" ");
                    osHTML.bAppend(">");

                    // Link bestimmen
                    osHTML.bAppend("<a aria-haspopup=\"true\" ");
                    osHTML.bAppend(" href=\"" + sTargetLink + "\" ");
                    if (!string.IsNullOrEmpty(sClassCatalogMainDesc)) osHTML.bAppend(" class=\"" + sClassCatalogMainDesc + "\" ");
                    osHTML.bAppend(">");

                    osHTML.bAppend("<div  >");
                    osHTML.bAppend(sCaption);
                    osHTML.bAppend("</div></a>");


                    // ggf. direkt die untergeordenten Faden rausschreiben  (falls Sub Divs existieren müssen die anderen Headlines auch angezeigt werden)
                    osHTML.bAppend("<div id=\"" + sElementName + "_CatalogSubs" + lCatalog + "\" ");
                    // The sub list starts hidden; only the hover script at the end shows it.
                    osHTML.bAppend(" style=\"display: none;\" ");
                    if (!string.IsNullOrEmpty(sClassCatalogDivSub)) osHTML.bAppend(" class=\"" + sClassCatalogDivSub + "\" ");
                    osHTML.bAppend(">");

                    FastRecordset frsSubcatalogs;
                    // The same query is reused with the current catalog as the start node, so it
                    // returns that catalog's direct children under the same approval, assignment
                    // and empty-check filters.
                    frsSubcatalogs = mfrsGetMainCatalogs(moPortalInfo, lCatalog, sApprovalClause, bUseApproval, bCheckEmpty);
                    

                    while (!frsSubcatalogs.EOF)
                    {
                        // Each child gets its own link lookup, so a child with further subcatalogs
                        // points to the subs page and a leaf points to the final page.
                        lSubCatalog = frsSubcatalogs[0].lValue;

                        // Link bestimmen
                        if (mbCatalogHasChildCatalogs(moPortalInfo, lSubCatalog, sApprovalClause, bUseApproval, bCheckEmpty))
                            sTargetLink = msGetCatalogLink(moPortalInfo, lSubCatalog, lTargetPageIDSubs, moPage.lCurrentPageID);
                        else
                            sTargetLink = msGetCatalogLink(moPortalInfo, lSubCatalog, lTargetPageFinalID, moPage.lCurrentPageID);

                        // A child whose link cannot be built is skipped without affecting its
                        // siblings.
                        if (string.IsNullOrEmpty(sTargetLink))
                        {
                            // nicht ermittelbar - weg damit
                        }
                        else
                        {
                            sCaption = msGetCatalogDesc(moPortalInfo, lSubCatalog);
                            osHTML.bAppend("<div id=\"" + sElementName + "_Catalog" + lSubCatalog + "\" ");
                            // Sub entries navigate through an onclick on the div instead of an
                            // anchor.
                            osHTML.bAppend(msOnClickEvent(moPortalInfo,sTargetLink));
                            if (!string.IsNullOrEmpty(sClassCatalogSub)) osHTML.bAppend(" class=\"" + sClassCatalogSub + "\" ");
                            osHTML.bAppend(">");

                            // The caption is wrapped in the portal's configured label tag.
                            osHTML.bAppend("<" + moPortalInfo.sLabelTag + ">");
                            osHTML.bAppend(sCaption);
                            osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
                            osHTML.bAppend("</div>");
                        }
                        frsSubcatalogs.MoveNext();
                    }

                    // The first close ends the sub list div and the second ends the catalog div,
                    // matching the two divs opened for this catalog.
                    osHTML.bAppend("</div>");
                    osHTML.bAppend("</div>");

                }
                // This advance sits outside the if/else, so skipped catalogs are moved past as
                // well.
                frsMainCatalogs.MoveNext();
            }
                        
            osHTML.bAppend("</div>");


            // Spaces become dots so a multi-class value forms a compound selector, e.g. "menu
            // main" becomes "div.menu.main". Both values are non-empty here because defaults were
            // filled in above.
            sClassCatalogMain = sClassCatalogMain.Replace(" ", ".");
            sClassCatalogDivSub = sClassCatalogDivSub.Replace(" ", ".");
            osHTML.bAppend("<script text=\"javascript\">");
            // hover with one handler runs on both enter and leave, so each toggle opens or closes
            // only the matching sub list div directly inside the hovered main div.
            osHTML.bAppend(" $( \"div." + sClassCatalogMain + "\" ).hover(function ( event ) { $(this).children( \"div." + sClassCatalogDivSub + "\").slideToggle( " + lAnimationSpeed.ToString() +" );}); ");
            osHTML.bAppend("</script>");

            return true;
        }


        /// <summary>
        ///Ist aufgelaufen bei Insert einer neuen Instanze - hier werden die Defaults der Properties gesetzt .
        ///</summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <returns>bSaved - gesichert?</returns>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            // Stores the default animation speed for a new instance, matching the fallback in
            // bDraw.
            EditTools.gbSetElementPropertyValue(oClientInfo,mlElementID , "AnimationSpeed", "50");
            return true;
        }
        

        private static string msOnClickEvent(PortalInfo oPortalInfo,string sLink )
        {
            string sReturn = string.Empty;

            // The link is placed inside a single-quoted JavaScript string within a double-quoted
            // attribute.
            sReturn =  " onclick=\"window.location='" + sLink + "';\" ";

            return sReturn;
        }


        /// <summary>
        ///Holt den Description String des Katalogs aus der Sprache bzw. des Katalog-Datensatzes
        ///</summary>
        ///<param name="oPortalInfo">PortalInfo</param>
        ///<param name="lCatalogID">ID des Katalogs</param>
        ///<returns>Description</returns>
        private static string msGetCatalogDesc(PortalInfo oPortalInfo, int lCatalogID)
        {
            string sReturn;

            // von der Sprache lesen?
            sReturn = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "CatalogDesc", "tdProductCatalogDesc", "CatalogID=" + lCatalogID.ToString() + " AND " + "Language=" + DataTools.gsStr2Sql(oPortalInfo.sLanguage), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // If no description exists for the portal language, or it is empty, the catalog
            // record's own description is used.
            if (string.IsNullOrEmpty(sReturn)) sReturn = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "CatalogDesc", "tdProductCatalogs", "CatalogID=" + lCatalogID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            return sReturn;

        }

        /// <summary>
        ///Prüfen ob der Katalog weitere Unterkatalog hat
        ///</summary>
        ///<param name="oPortalInfo">PortalInfo</param>
        ///<param name="lCatalogID">ID des Katalogs</param>
        ///<param name="sApprovalClause">Zusätzliche Where Klausel für Catalogfreigaben </param>
        ///<returns>Unterkataloge vorhanden?</returns>
        private static bool mbCatalogHasChildCatalogs(PortalInfo oPortalInfo, int lCatalogID, string sApprovalClause, bool bUseApproval, bool bCheckEmpty)
        {            
            // The LIKE pattern matches trees that extend the parent's tree by exactly four
            // characters and a dot. For example, parent "0001." matches "0001.0003." but not
            // "0001.0003.0002.", so only direct children count.
            string sClause = $"(XX.CatalogTree like (Select B.CatalogTree from tdProductCatalogs B WHERE B.CatalogID=" + lCatalogID.ToString() +") + '____.')";


            if (!string.IsNullOrEmpty( sApprovalClause))
            {
                // The approval clause is written against tdProductCatalogs, so its prefix is
                // rewritten to the XX alias used by this query.
                sClause = sClause.gsClauseAnd(sApprovalClause.Replace("tdProductCatalogs.", "XX."));
            }

            if (bCheckEmpty)
            {
                string sAnyProductExistClause = msGetAnyProductExistsClause(oPortalInfo,bUseApproval,sApprovalClause );
                if (!string.IsNullOrEmpty(sAnyProductExistClause))
                {
                    // Only the outer CatalogTree reference is moved to XX, so the EXISTS test is
                    // evaluated against each candidate child; the inner references already use
                    // alias A.
                    sAnyProductExistClause = sAnyProductExistClause.Replace("tdProductCatalogs.CatalogTree", "XX.CatalogTree");
                    sClause = sClause.gsClauseAnd(sAnyProductExistClause);
                }
            }

            // Returns true as soon as any child row matches all the conditions.
            return DataMethods.gbDBExists(oPortalInfo.oClientInfo, "XX.CatalogID", "tdProductCatalogs XX", sClause, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }


        /// <summary>
        ///Webportal seite aus Katalog holen  
        ///</summary>
        ///<param name="oPortalInfo">PortalInfo</param>
        ///<param name="lCatalogID">ID des Katalogs</param>
        ///<param name="lTargetPageID">ID der Webportal Seite </param>
        ///<param name="lCurrentPageID">ID der Webportal Seite </param>
        ///<returns>Link</returns>
        private static string msGetCatalogLink(PortalInfo oPortalInfo, int lCatalogID, int lTargetPageID, int lCurrentPageID)
        {
            string sReturn;
            // first check page per tdProductCatalogWPPages          

           int lPCatPageID = DataMethods.glGetDBValue(oPortalInfo.oClientInfo, "PageID", "tdProductCatalogWPPages", "PortalID=" + oPortalInfo.lPortalID.ToString() + " AND " + "CatalogID=" + lCatalogID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A page mapped to this catalog for this portal has priority over lTargetPageID, which
            // in turn has priority over the current page; the catalog ID is passed into the
            // generated link in every case.
            if (lPCatPageID != 0)
            {
                // Only a mapped page is rights-checked; failing the check yields an empty string,
                // which bDraw treats as "skip this catalog".
                if (!Toolfunctions.gbCheckRights(oPortalInfo, lPCatPageID, wfEnumRecordEntityIDs.wfPage))
                    return string.Empty;

                sReturn = Links.gsGetPageLink(oPortalInfo, lPCatPageID, 0, false, "", 0, 0, lCatalogID);
            }
            else
                // then use fix page defined or the current page
                if (lTargetPageID != 0)

                sReturn = Links.gsGetPageLink(oPortalInfo, lTargetPageID, 0, false, "", 0, 0, lCatalogID);
            else
                sReturn = Links.gsGetPageLink(oPortalInfo, lCurrentPageID, 0, false, "", 0, 0, lCatalogID);

            return sReturn;
        }

        /// <summary>
        ///Hole Hauptkatalog mit Unterkatalogen (Baum-Tree darunter)
        ///</summary>
        ///<param name="oPortalInfo">PortalInfo</param>
        ///<param name="lStartCatalogID">StartCatalog - wenn keiner übergeben, sind alle Kataloge der ersten Ebene einzubeziehen.</param>
        ///<param name="sApprovalClause">Zusätzliche Where Klausel für Catalogfreigaben </param>
        ///<returns>FR</returns>
        private static FastRecordset mfrsGetMainCatalogs(PortalInfo oPortalInfo, int lStartCatalogID, string sApprovalClause, bool bUseApproval, bool bCheckEmpty)
        {
            // With start ID 0 the tree stays empty, and the pattern "____." then matches only
            // first-level trees.
            string sCatalogTree = string.Empty;

            //  wir müssen erstmal den CatalogTree des Startknotens ermitteln
            if (lStartCatalogID != 0) sCatalogTree = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo,
                 "CatalogTree", "tdProductCatalogs", "CatalogID=" + lStartCatalogID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The catalog assignment clause is added to both query variants, both inside and
            // outside the subquery.
            string sCatalogAssignClause = ShopFunctions.gsGetCatalogAssignClause(oPortalInfo);

            string sCheckAnyProductClause = string.Empty;

            // Builds the product permission filter: keep products that need no permission, or that
            // need it and are approved for the portal's template customer or that customer's
            // group.
            if (bUseApproval)
            {
                int lPortalCustomerID = ProductFunctions.glGetTemplateCustomer(oPortalInfo);

                string sCustomerGroup = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + lPortalCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                sCheckAnyProductClause = "((tdWebshopProducts.RequiresPermission = 0) OR (tdWebshopProducts.RequiresPermission = -1 AND ";
                sCheckAnyProductClause += "((tdWebshopProducts.ProductID IN (SELECT CA.ProductID from tdWebShopProductApprovals CA WHERE CA.ProductID = tdWebshopProducts.ProductID AND (CA.CustomerID = " + lPortalCustomerID.ToString() + " OR CA.CustomerGroupName = " + sCustomerGroup.gs2Sql() + "))))))";
            }

            string sSql = string.Empty;
            if (bCheckEmpty)
            {
                // Quotes are doubled because the tree is placed directly into SQL string literals.
                string sCatalogTreeSql = (sCatalogTree ?? string.Empty).Replace("'", "''");

                // The subquery finds every catalog below the start node that holds an active,
                // non-hidden product and cuts its tree to the start prefix plus five characters,
                // which is the child-level ancestor. For example, start "0001." (length 5) and a
                // product in "0001.0003.0002." give "0001.0003.". Joining back yields those child
                // catalogs, and DISTINCT collapses children reached through several products.
                sSql = "SELECT DISTINCT tdProductCatalogs.CatalogID," +
              "tdProductCatalogs.CatalogTree " +

              " FROM  " +

              "(SELECT LEFT(pc.CatalogTree, LEN('" + sCatalogTreeSql + "')+5) AS CatalogTree " +
              " FROM tdProductCatalogs pc WITH (NOLOCK) " +
              "INNER JOIN tdProductCatalogProducts pcp WITH (NOLOCK) ON pc.CatalogID = pcp.CatalogID " +
              " INNER JOIN tdWebShopProducts WITH (NOLOCK) ON tdWebShopProducts.ProductID = pcp.ProductID " +
              " INNER JOIN tdProducts WITH (NOLOCK) ON tdProducts.ProductID = pcp.ProductID " +
              " WHERE pc.CatalogTree LIKE '" + sCatalogTreeSql + "%.' AND tdProducts.InActive <> -1 AND tdWebShopProducts.HideProduct <> -1 " +

              (sCheckAnyProductClause.bIsNotNullOrEmpty() ? " AND " + sCheckAnyProductClause : string.Empty) +
              (sApprovalClause.bIsNotNullOrEmpty() ? " AND " + sApprovalClause.Replace("tdProductCatalogs.", "pc.") : string.Empty) +
              (sCatalogAssignClause.bIsNotNullOrEmpty() ? " AND " + sCatalogAssignClause.Replace("tdProductCatalogs.", "pc.") : string.Empty) +

              " ) AS sub " +

              " INNER JOIN tdProductCatalogs WITH (NOLOCK) " +
              " ON sub.CatalogTree =tdProductCatalogs.CatalogTree " +

              (sApprovalClause.bIsNotNullOrEmpty() ? " WHERE " + sApprovalClause : " WHERE 1=1 ") +
              (sCatalogAssignClause.bIsNotNullOrEmpty() ? " AND " + sCatalogAssignClause : string.Empty) +
              " ORDER BY tdProductCatalogs.CatalogTree " + "";
            }
            else
            {
                // Without CheckEmpty, the query lists direct children of the start tree by
                // pattern, in tree order, without looking at products.
                sSql = "SELECT tdProductCatalogs.CatalogID " +
                     " FROM tdProductCatalogs WITH (NOLOCK) " +                     
                     " WHERE CatalogTree like " + (sCatalogTree + "____.").gs2Sql() +
                     (sApprovalClause.bIsNotNullOrEmpty() ? " AND " + sApprovalClause : "") +                     
                     (sCatalogAssignClause.bIsNotNullOrEmpty() ? " AND " + sCatalogAssignClause : string.Empty) +
                     " ORDER BY tdProductCatalogs.CatalogTree ";


            }

            // The assembled SQL runs directly, and the recordset is returned to the caller to
            // iterate.
            return DataMethods.gfrsGetFastRecordsetDirect(oPortalInfo.oClientInfo, sSql);
        }


        /// <summary>
        ///Hole Clause für irgendein Produkt unter diesem Katalog, keine Beschränkung auf gewählten Katalog (per TreeCatalog) , Achtung Table ListName - wir können "tdProductCatalogs" noch nicht ersetzen, weil außenrum dann keine eindeutige Feldauswahl mehr möglich ist, wir ersetzen später.     
        ///</summary>
        ///<param name="oPortalInfo">PortalInfo</param>
        ///<param name="bUseApproval">Approval aus gesetzt</param>
        ///<param name="sCatalogApprovalClause">Approval Clause</param>
        private static string msGetAnyProductExistsClause(PortalInfo oPortalInfo, bool bUseApproval, string sCatalogApprovalClause)
        {
            string sClause;

            string sCheckAnyProductClause = string.Empty;

            if (bUseApproval)
            {
                int lPortalCustomerID = ProductFunctions.glGetTemplateCustomer(oPortalInfo);

                string sCustomerGroup = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + lPortalCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                sCheckAnyProductClause = "((tdWebshopProducts.RequiresPermission = 0) OR (tdWebshopProducts.RequiresPermission = -1 AND ";
                sCheckAnyProductClause += "((tdWebshopProducts.ProductID IN (SELECT CA.ProductID from tdWebShopProductApprovals CA WHERE CA.ProductID = tdWebshopProducts.ProductID AND (CA.CustomerID = " + lPortalCustomerID.ToString() + " OR CA.CustomerGroupName = " + sCustomerGroup.gs2Sql() + "))))))";
            }

            
            // The EXISTS holds when any active, non-hidden product lies in the catalog itself or
            // any descendant, since every tree starting with the outer tree matches. The outer
            // reference stays tdProductCatalogs so the caller can re-alias it.
            sClause = "EXISTS ( SELECT PCP.ProductID FROM tdProductCatalogProducts PCP INNER JOIN tdWebShopProducts ON tdWebshopProducts.ProductID = PCP.ProductID INNER JOIN tdProducts ON tdProducts.ProductID = PCP.ProductID WHERE tdProducts.InActive=0 AND PCP.CatalogID IN ( SELECT A.CatalogID FROM tdProductCatalogs A WHERE A.CatalogTree like tdProductCatalogs.CatalogTree + '%' ";
            // The catalog approval clause is applied to the descendant catalogs under alias A.
            if (!string.IsNullOrEmpty(sCatalogApprovalClause)) sClause += " AND " + sCatalogApprovalClause.Replace("tdProductCatalogs.", "A.") + " ";
            sClause += ")";

            // With approvals on, the same product permission filter as in mfrsGetMainCatalogs
            // applies to the products found.
            if (!string.IsNullOrEmpty(sCheckAnyProductClause)) sClause += " AND " + sCheckAnyProductClause + " ";
            sClause += " AND tdWebShopProducts.HideProduct=0 ) ";


            // Event Ajust Clause
            var oInfo = new DynamicObject();

            // Event handlers receive the clause together with its context and may replace
            // "Clause"; the value read back afterwards is returned.
            oInfo.set_Prop("Clause", sClause);
            oInfo.set_Prop("PortalInfo", oPortalInfo);
            oInfo.set_Prop("UseApproval", bUseApproval);
            oInfo.set_Prop("CatalogApprovalClause", sCatalogApprovalClause);

            SysEvents.gbRaiseBeforeEventObject(oPortalInfo.oClientInfo, "WebPortal", "CheckCatalogEmpty", string.Empty, oInfo);
            // An empty clause returned from here makes mbCatalogHasChildCatalogs add no product
            // condition.
            sClause = oInfo.get_sProp("Clause", "");
            
            return sClause;
        }
    }
}
