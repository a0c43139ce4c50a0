/*
 * Renders shop filter controls as checkbox and number inputs, each tagged with its filter
 * container and group. FilterTreeContainer draws a wrapper div that names the element to reload.
 * While its children draw, it stores its own "ID;Name" in the CurrentFilterTreeContainerInfo
 * portal parameter, and FilterTreeGroup does the same with its ID in
 * CurrentFilterTreeContainerGroupInfo. The value elements read both parameters, so they expect to
 * be drawn inside a container; the checkboxes look up saved selections in tsClientValues under
 * names built from container, group and element IDs. FilterTreeReset deletes those saved rows on
 * draw, when a watched parameter changes, or through a button whose command redirects back to the
 * page.
 */
using System;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.DataMethods;
using dorrador.FrontendApp.WebPortal;
using dorrador.FrontendApp.WebPortal.Shop;


namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>
    /// Draws one checkbox per product catalog below the current or shop start catalog, then stores
    /// on itself the filter type and the SQL clause template that applies to the chosen catalogs.
    /// </summary>
    public class FilterTreeCatalogs : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {

            bool bWithBR;
            bool bWithBRAfterCatalog;
            int lSubCatalogLevels;
            int lCatalogID;
            int lFilterTreeContainerGroupInfo;

            string sFilterTreeContainerInfo;
            int lFilterTreeContainerInfo;
            string sFilterTreeContainerName;

            bool bShowCurrentCatalog;
            bool bUseShopStartCatalog;
            bool bSelectWithSubCatalogs;
            bool bDontShowEmptyCatalogs;
            int lShopID;
            string sSubLevelPreText;
            string sFilterCatalogValue;
            string sFilterClause;
            int lCatalogTreeDepth;
            int lTreeLevel;

            FastRecordset frsCatalogs;
            string sElementName;
            string sCatalogName;
            string sCatalogTree;
            DynamicObject oProps;

            string sWPFormatCheckExt;
            string sWPFormatLabelExt;

            bool bValRetVal;

            bWithBR = false;
            bValRetVal = true;



            // Properties must be loaded before oProps is read; a failed load makes the draw report
            // failure.
            if (!bReadProps()) return false;
            oProps = this.oProps;
            bWithBR = oProps.get_bProp("WithBR", false);
            bWithBRAfterCatalog = oProps.get_bProp("WithBRAfterCatalog", false);
            lSubCatalogLevels = oProps.get_lProp("SubCatalogLevels", 0);
            bShowCurrentCatalog = oProps.get_bProp("ShowCurrentCatalog", false);
            bUseShopStartCatalog = oProps.get_bProp("UseShopStartCatalog", false);
            bSelectWithSubCatalogs = oProps.get_bProp("SelectWithSubCatalogs", false);
            bDontShowEmptyCatalogs = oProps.get_bProp("DontShowEmptyCatalogs", false);
            sSubLevelPreText = oProps.get_sProp("SubLevelPreText", "");

            sWPFormatCheckExt = oProps.get_sProp("WPFormatCheckExt", "");
            // Each format class comes from the WPFormat…Ext property first and falls back to the
            // Class… property when that is empty.
            if (string.IsNullOrEmpty(sWPFormatCheckExt)) sWPFormatCheckExt = oProps.get_sProp("ClassCheck", "");
            sWPFormatLabelExt = oProps.get_sProp("WPFormatLabelExt", "");
            if (string.IsNullOrEmpty(sWPFormatLabelExt)) sWPFormatLabelExt = oProps.get_sProp("ClassLabel", "");


            //CurrentCatalogID holen
            lCatalogID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentCatalogID");
            // Without a current catalog, the shop's StartCatalog is used only if
            // UseShopStartCatalog is set and a shop ID above 0 is found; otherwise nothing is
            // drawn but the draw still returns true.
            if (lCatalogID == 0)
            {
                if (bUseShopStartCatalog)
                {
                    lShopID = ShopFunctions.glGetCurrentShopID(moPortalInfo);
                    if (lShopID > 0) lCatalogID = DataMethods.glGetDBValue(moPortalInfo.oClientInfo, "StartCatalog", "tdWPShops", "ShopID=" + lShopID.ToString());
                    else return true;
                }
                else return true;
            }

            //Filterinfo ermitteln
            lFilterTreeContainerGroupInfo = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo");
            sFilterTreeContainerInfo = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo");
            // Expects the "ElementID;ElementName" value that FilterTreeContainer.bDraw stores
            // around its children; the first part is the container ID and the second its name.
            lFilterTreeContainerInfo = DataTypeFunctions.glCInt(sFilterTreeContainerInfo.Split(';')[0]);
            sFilterTreeContainerName = sFilterTreeContainerInfo.Split(';')[1];

            //Catalog-Baum des aktuell gesetzten Kataloges ermitteln

            sCatalogTree = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatalogID.ToString());
            // A catalog without a CatalogTree path draws nothing and still returns true.
            if (string.IsNullOrEmpty(sCatalogTree)) return true;
            lCatalogTreeDepth = sCatalogTree.Length;
            // CatalogTree is matched by prefix, so every row under the current path is found. When
            // the current catalog is hidden, "____." requires at least one more level of four
            // characters plus a dot: for tree '0001.' the filter becomes CatalogTree like
            // '0001.____.%', which skips '0001.' itself.
            sFilterCatalogValue = "CatalogTree like '" + sCatalogTree;
            if (!bShowCurrentCatalog) sFilterCatalogValue += "____.";
            sFilterCatalogValue += "%'";

            // Each level adds five characters, so SubCatalogLevels 2 with a five-character tree
            // gives LEN(CatalogTree) <= 2*5+5 = 15, at most two levels below the current catalog.
            // Zero sets no depth limit.
            if (lSubCatalogLevels > 0) sFilterCatalogValue += " AND LEN(CatalogTree) <= " + (lSubCatalogLevels * 5 + sCatalogTree.Length).ToString();

            // Keeps a catalog only if some product is linked to it or to any catalog whose tree
            // starts with its tree, so parents of filled catalogs stay visible.
            if (bDontShowEmptyCatalogs) sFilterCatalogValue = sFilterCatalogValue.gsClauseAnd("EXISTS (SELECT ProductID FROM tdProductCatalogProducts WHERE tdProductCatalogProducts.CatalogID IN (SELECT X.CatalogID FROM tdProductCatalogs X WHERE X.CatalogTree like tdProductCatalogs.CatalogTree + '%'))");
            // Ordering by CatalogTree places every catalog right after its parent, which the
            // indentation below relies on. Columns are read by index: 0 is CatalogID, 2
            // CatalogDesc, 4 CatalogTree.
            frsCatalogs = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "CatalogID,CatalogName,CatalogDesc,CatalogTitle,CatalogTree", "tdProductCatalogs", sFilterCatalogValue, "", "CatalogTree");
            while (!frsCatalogs.EOF)
            {

                // Each checkbox ID is the element name plus the catalog ID, and the label ID
                // appends "_Label" to it.
                sElementName = this.sElementName + "_" + frsCatalogs[0].lValue.ToString();
                lCatalogID = frsCatalogs[0].lValue;
                sCatalogTree = frsCatalogs[4].sValue;


                sFilterClause = "CatalogID=" + lCatalogID.ToString() + " AND Language=" + DataTools.gsStr2Sql(moPortalInfo.sLanguage);
                // The language-specific description from tdProductCatalogDesc wins; the
                // CatalogDesc column of the catalog row is the fallback.
                sCatalogName = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "CatalogDesc", "tdProductCatalogDesc", sFilterClause);
                if (string.IsNullOrEmpty(sCatalogName)) sCatalogName = frsCatalogs[2].sValue;


                // The box starts checked when this client has a saved value named with the literal
                // 2000, the container ID, the group ID and "elementID|catalogID". The 2000 equals
                // the second field of the FilterTypeInfo written below and the FilterEntity that
                // FilterTreeContainer sets on insert, which mRestFilters uses to delete these
                // rows.
                Boolean bDefaultChecked = DataMethods.gbDBExists(moPortalInfo.oClientInfo, "*", "tsClientValues", "ClientID=" + moPortalInfo.oClientInfo.sClientID.gs2Sql() + " AND ValueName='WebPortalParams_FilterTreeValue_2000_" + lFilterTreeContainerInfo.ToString() + "_" + lFilterTreeContainerGroupInfo.ToString() + "_" + lElementID.ToString() + "|" + frsCatalogs[0].lValue.ToString() + "'", PublicEnums.wfEnumDataSources.wfDataSourceData);


                osHTML.bAppend("<input type=\"checkbox\" id=\"" + sElementName + "\" ");
                osHTML.bAppend(" CheckValue=\"" + lCatalogID.ToString() + "\" ");
                if (bDefaultChecked) osHTML.bAppend(" checked=checked ");
                osHTML.bAppend(" FilterGroupID=\"" + lFilterTreeContainerGroupInfo.ToString() + "\" ");
                osHTML.bAppend(" FilterContainerID=\"" + lFilterTreeContainerInfo.ToString() + "\" ");
                osHTML.bAppend(" FilterContainerName=\"" + sFilterTreeContainerName + "\" ");


                if (!string.IsNullOrEmpty(sWPFormatCheckExt)) osHTML.bAppend(" class=\"" + sWPFormatCheckExt + "\" ");
                osHTML.bAppend("/>");



                //Text
                if (!string.IsNullOrEmpty(sCatalogName))
                {
                    if (!string.IsNullOrEmpty(sSubLevelPreText))
                    {
                        // Depth is counted in five-character steps below the current tree:
                        // '0001.0003.0007.' under '0001.' gives (15-5)/5 = 2. That drops to 1 when
                        // the current catalog is hidden, so the first shown level gets no prefix.
                        // SubLevelPreText is then prepended once per remaining level.
                        lTreeLevel = System.Convert.ToInt32((sCatalogTree.Length - lCatalogTreeDepth) / 5);
                        if (!bShowCurrentCatalog) lTreeLevel--;
                        while (lTreeLevel > 0)
                        {
                            sCatalogName = sSubLevelPreText + sCatalogName;
                            lTreeLevel = lTreeLevel - 1;
                        }
                    }
                    osHTML.bAppend("<" + moPortalInfo.sLabelTag + " id=\"" + sElementName + "_Label\" ");
                    if (!string.IsNullOrEmpty(sWPFormatLabelExt)) osHTML.bAppend(" class=\"" + sWPFormatLabelExt + "\" ");
                    osHTML.bAppend(">");
                    osHTML.bAppend(sCatalogName);
                    osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
                }

                osHTML.bAppend("<script>");
                // Every checkbox of the list is registered with the client script under this one
                // element ID, told apart by its own input ID.
                osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "', 4); ");
                osHTML.bAppend("</script>");

                frsCatalogs.MoveNext();
                // MoveNext runs before the check, so the line break goes between catalogs and
                // never after the last one.
                if (!frsCatalogs.EOF & bWithBRAfterCatalog) osHTML.bAppend("<BR>");


            }

            // The stored template keeps $1$ unfilled. With SelectWithSubCatalogs a product matches
            // when it is linked to the catalog with ID $1$ or to any catalog whose tree starts
            // with that catalog's tree; otherwise it must be linked to that catalog directly.
            if (bSelectWithSubCatalogs)
            {
                sFilterClause = "EXISTS (SELECT * FROM tdProductCatalogProducts WHERE tdProductCatalogProducts.ProductID=tdProducts.ProductID AND tdProductCatalogProducts.CatalogID IN (SELECT X.CatalogID FROM tdProductCatalogs X WHERE X.CatalogTree like (SELECT Y.CatalogTree FROM tdProductCatalogs Y WHERE Y.CatalogID=$1$)+ '%'))";
            }
            else
            {
                sFilterClause = " EXISTS (SELECT * FROM tdProductCatalogProducts WHERE tdProductCatalogProducts.ProductID=tdProducts.ProductID AND tdProductCatalogProducts.CatalogID=$1$) ";
            }
            // Both element settings are rewritten on every draw, so a changed
            // SelectWithSubCatalogs is stored the next time the list is drawn; the clause is saved
            // wrapped in parentheses.
            EditTools.gbSetElementPropertyValue(moPortalInfo.oClientInfo, lElementID, "FilterTypeInfo", "CHECKLIST;2000;;0");
            EditTools.gbSetElementText(moPortalInfo.oClientInfo, lElementID, "FilterClauseTemplate", "(" + sFilterClause + ")", "*");


            if (bWithBR) osHTML.bAppend("<BR>");
            return bValRetVal;
        }
    }
    /// <summary>
    /// Wraps filter elements in a div that carries what the client script needs to reload another
    /// element. It publishes its own ID and name to nested filter elements while they draw.
    /// </summary>
    public class FilterTreeContainer : WPElement
    {

        /// <summary>
        /// Sets FilterEntity to 2000 on creation. FilterTreeReset.mRestFilters reads this property
        /// to find the container's saved values and deletes nothing when it is missing or 0.
        /// </summary>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            EditTools.gbSetElementPropertyValue(oClientInfo, lElementID, "FilterEntity", "2000");
            return true;
        }



        public override bool bDraw(FastString osHTML)
        {
            int lRelaodElementID;
            string sRelaodElementName;
            string sClassMain;
            string sClassImage;

            string sImagePath;
            string sServerProcessPage;
            DynamicObject oProps;

            sRelaodElementName = string.Empty;
            if (!bReadProps()) return false;
            oProps = this.oProps;
            lRelaodElementID = oProps.get_lProp("ElementToReloadID", 0);
            sImagePath = oProps.get_sProp("ImagePath", "");
            sClassMain = oProps.get_sProp("WPFormatMainExt", "");
            if (string.IsNullOrEmpty(sClassMain)) sClassMain = oProps.get_sProp("ClassMain", "");
            sClassImage = oProps.get_sProp("WPFormatImageExt", "");
            if (string.IsNullOrEmpty(sClassImage)) sClassImage = oProps.get_sProp("ClassImage", "");


            // Without ElementToReloadID neither the container nor its children are drawn; edit
            // mode shows a German hint asking for the content element.
            if (lRelaodElementID == 0)
            {
                if (moPortalInfo.bInEditMode) osHTML.bAppend("Bitte geben Sie ein Element bei 'Inhalts-Element' an");
                return true;
            }
            else
            {
                sRelaodElementName = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + lRelaodElementID.ToString());
                // A relative ImagePath is prefixed with the portal image path; an empty one adds
                // no ImgSrc attribute.
                if (!string.IsNullOrEmpty(sImagePath)) sImagePath = Toolfunctions.gsGetImagePath(moPortalInfo, true) + "/" + sImagePath;
                // Set before the children draw and cleared after, so value elements see only the
                // container that encloses them; element 42 named Filter1 stores "42;Filter1".
                Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo", lElementID.ToString() + ";" + sElementName);
                // The AJAX endpoint URL uses the portal name followed by a slash as its Key and
                // reaches the client as the ServerProcessPage attribute.
                sServerProcessPage = moPortalInfo.oClientInfo.sWebPageRoot + "/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=" + moPortalInfo.sPortalName + "/";

                moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalTools.js");
                moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalLoadingFunctions.js");

                //Portal-Element rendern
                osHTML.bAppend("<div id=\"" + sElementName + "\" ");
                if (!string.IsNullOrEmpty(sClassMain)) osHTML.bAppend(" class=\"" + sClassMain + "\" ");
                osHTML.bAppend(" RelaodElementName=\"" + sRelaodElementName + "\" ");
                osHTML.bAppend(" RelaodElementID=\"" + lRelaodElementID.ToString() + "\" ");
                osHTML.bAppend(" CurrentPageID=\"" + moPage.lCurrentPageID.ToString() + "\" ");
                osHTML.bAppend(" ServerProcessPage=\"" + sServerProcessPage + "\" ");
                if (!string.IsNullOrEmpty(sImagePath)) osHTML.bAppend(" ImgSrc=\"" + sImagePath + "\" ");
                if (!string.IsNullOrEmpty(sClassImage)) osHTML.bAppend(" ImgClass=\"" + sClassImage + "\" ");
                osHTML.bAppend(">");


                // Children are drawn between the opening and closing tag, so they sit inside the
                // div and read the container parameter set above.
                bDrawChildElements(osHTML);
                osHTML.bAppend("</div>");
                Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo", string.Empty);

                return true;
            }
        }
    }
    /// <summary>
    /// Publishes its own element ID as the current group while its children draw and clears it
    /// afterwards, so value elements tag their inputs and saved-value names with this group.
    /// </summary>
    public class FilterTreeGroup : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {


            Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo", lElementID);
            bDrawChildElements(osHTML);
            Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo", string.Empty);
            return true;
        }
    }
    /// <summary>
    /// Clears saved filter selections of one container, or of all containers when
    /// FilterTreeContainer is 0, either automatically while drawing or through a button.
    /// </summary>
    public class FilterTreeReset : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {

            bool bAutoReset;
            int lFilterTreeContainer;
            string sText;
            string sPageLink;
            string sClientValue;
            string sClientValueParam;
            string sClassButton;
            DynamicObject oProps;

            if (!bReadProps()) return false;
            oProps = this.oProps;
            bAutoReset = oProps.get_bProp("AutoReset", false);
            lFilterTreeContainer = oProps.get_lProp("FilterTreeContainer", 0);

            sClassButton = oProps.get_sProp("WPFormatButtonExt", "");
            if (string.IsNullOrEmpty(sClassButton)) sClassButton = oProps.get_sProp("ClassButton", "");
            sClientValueParam = oProps.get_sProp("FilterResetParam", "");


            // Auto mode draws no markup. With FilterResetParam set, filters are cleared only when
            // that parameter's value differs from the one stored under
            // ListFilterResetParam_<elementID>, and the new value is stored first. A parameter
            // going from 5 to 7 clears once; later draws with 7 do nothing. Without
            // FilterResetParam every draw clears.
            if (bAutoReset)
            {
                //Paramter-Reset wird automatisch vorgenommen, wenn der ClientVariable-Wert von vorher nicht mehr übereinstimmt

                if (!string.IsNullOrEmpty(sClientValueParam))
                {
                    sClientValue = Toolfunctions.gsGetWebPortalParam(moPortalInfo, sClientValueParam);
                    sPageLink = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "ListFilterResetParam_" + lElementID.ToString());
                    if (sClientValue != sPageLink)
                    {
                        Toolfunctions.gbSetWebPortalParam(moPortalInfo, "ListFilterResetParam_" + lElementID.ToString(), sClientValue);
                        mRestFilters(moPortalInfo, lFilterTreeContainer);
                    }
                }
                else
                {
                    mRestFilters(moPortalInfo, lFilterTreeContainer);
                }
                return true;
            }
            else
            {
                sText = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "ButtonText");
                // The link targets the current page, carries this element ID and puts
                // FilterResetPageID<elementID>=<current page ID> in its parameters, which
                // bExecuteCmd reads back for its redirect.
                sPageLink = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, false, "FilterResetPageID" + lElementID.ToString() + "=" + moPage.lCurrentPageID.ToString(), lElementID);
                osHTML.bAppend("<button id=\"" + sElementName + "\" ");
                if (!string.IsNullOrEmpty(sClassButton)) osHTML.bAppend(" class=\"" + sClassButton + "\" ");
                // The button navigates through window.location, so it acts as a plain link to the
                // page built above.
                osHTML.bAppend(" onclick=\"window.location='" + sPageLink + "'\">");
                if (!string.IsNullOrEmpty(sText)) osHTML.bAppend(sText);
                osHTML.bAppend("</button>");
                return true;
            }
        }
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            // The default button text is stored as a translatable element text when the element is
            // inserted.
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "ButtonText", "Filter zurücksetzen", false);
            return true;
        }

        /// <summary>
        /// Clears the filters of the configured container, then sets the redirect to the page ID
        /// stored in FilterResetPageID&lt;elementID&gt;, the value the button link put there.
        /// </summary>
        public override bool bExecuteCmd()
        {
            if (!bReadProps()) return false;

            int lFilterTreeContainer;
            string sPageLink;
            DynamicObject oProps;
            oProps = this.oProps;
            lFilterTreeContainer = oProps.get_lProp("FilterTreeContainer", 0);
            mRestFilters(moPortalInfo, lFilterTreeContainer);
            sPageLink = Links.gsGetPageLink(moPortalInfo, Toolfunctions.glGetWebPortalParam(moPortalInfo, "FilterResetPageID" + lElementID.ToString()), 0, false);
            moPortalInfo.sRedirectLink = sPageLink;
            return true;
        }


        /// <summary>
        /// Deletes the current client's saved FilterTreeValue and FilterElementValue rows from
        /// tsClientValues, using one LIKE filter for each.
        /// </summary>
        private void mRestFilters(PortalInfo oPortalInfo, int lFilterTreeContainer)
        {
            string sFilterClauseTreeValue;
            string sFilterClauseElementValue;
            int lClientValueContainerID;



            // Container 0 covers every container: all rows with either prefix are deleted for this
            // client.
            if (lFilterTreeContainer == 0)
            {
                sFilterClauseTreeValue = "ValueName like 'WebPortalParams_FilterTreeValue_%'";
                sFilterClauseElementValue = "ValueName like 'WebPortalParams_FilterElementValue_%'";
            }
            else
            {
                // The container's FilterEntity property supplies the entity number in the tree
                // value names, and without it nothing is deleted. Entity 2000 and container 42
                // give 'WebPortalParams_FilterTreeValue_2000_42_%'.
                lClientValueContainerID = DataMethods.glGetDBValue(moPortalInfo.oClientInfo, "PropertyValue", "tdWPElementProperties", "ElementID=" + lFilterTreeContainer.ToString() + " AND PropertyName='FilterEntity'", 0);
                if (lClientValueContainerID == 0) return;

                sFilterClauseTreeValue = "ValueName like 'WebPortalParams_FilterTreeValue_" + lClientValueContainerID.ToString() + "_" + lFilterTreeContainer.ToString() + "_%'";
                sFilterClauseElementValue = "ValueName like 'WebPortalParams_FilterElementValue_" + lFilterTreeContainer.ToString() + "_%'";
            }

            // Both deletes are limited to the current ClientID, so other clients' selections stay.
            DataMethods2.glDBDelete(moPortalInfo.oClientInfo, "tsClientValues", "ClientID=" + moPortalInfo.oClientInfo.sClientID.gs2Sql() + " AND " + sFilterClauseTreeValue, PublicEnums.wfEnumDataSources.wfDataSourceData);
            DataMethods2.glDBDelete(moPortalInfo.oClientInfo, "tsClientValues", "ClientID=" + moPortalInfo.oClientInfo.sClientID.gs2Sql() + " AND " + sFilterClauseElementValue, PublicEnums.wfEnumDataSources.wfDataSourceData);

        }

    }
    /// <summary>
    /// Draws one checkbox for a single filter value, checked when a saved value exists for this
    /// container, group and element.
    /// </summary>
    public class FilterTreeValueCheck : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {

            int lFilterTreeContainerGroupInfo;
            string sFilterTreeContainerInfo;
            int lFilterTreeContainerInfo;
            string sFilterTreeContainerName;
            string sLabel = string.Empty;
            bool bChecked = false;
            bool bWithBR;

            string sFilterRefValue;

            DynamicObject oProps;
            bool bLabelAsLabel = false;

            string sWPFormatCheckExt;
            string sWPFormatLabelExt;
            string sFilterTypeInfo;


            if (!bReadProps()) return false;
            oProps = this.oProps;
            sFilterRefValue = oProps.get_sProp("FilterRefValue", "");
            sFilterTypeInfo = oProps.get_sProp("FilterTypeInfo", "");
            bWithBR = oProps.get_bProp("WithBR", false);
            bLabelAsLabel = oProps.get_bProp("LabelAsLabel", false);


            sWPFormatCheckExt = oProps.get_sProp("WPFormatCheckExt", "");
            if (string.IsNullOrEmpty(sWPFormatCheckExt)) sWPFormatCheckExt = oProps.get_sProp("ClassCheck", "");
            sWPFormatLabelExt = oProps.get_sProp("WPFormatLabelExt", "");
            if (string.IsNullOrEmpty(sWPFormatLabelExt)) sWPFormatLabelExt = oProps.get_sProp("ClassLabel", "");

            // Without a FilterRefValue nothing is drawn; edit mode shows a German hint naming the
            // element.
            if (string.IsNullOrEmpty(sFilterRefValue))
            {
                if (moPortalInfo.bInEditMode) osHTML.bAppend("<div id=\"" + sElementName + "\" >Bitte wählen Sie einen Bezugswert aus (Element: " + sElementName + ")</div>");
                return true;
            }

            // Reads the group and container set by the enclosing FilterTreeGroup and
            // FilterTreeContainer; the container value is expected in "ID;Name" form.
            lFilterTreeContainerGroupInfo = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo");
            sFilterTreeContainerInfo = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo");
            lFilterTreeContainerInfo = DataTypeFunctions.glCInt(sFilterTreeContainerInfo.Split(';')[0]);
            sFilterTreeContainerName = sFilterTreeContainerInfo.Split(';')[1];


            bChecked = false;
            // The saved value name uses the second field of FilterTypeInfo ("CHECKLIST;2000;;0"
            // gives 2000), then container, group and element ID. Without a semicolon in
            // FilterTypeInfo the box starts unchecked.
            if (!string.IsNullOrEmpty(sFilterTypeInfo) && sFilterTypeInfo.Contains(";")) bChecked = DataMethods.gbDBExists(moPortalInfo.oClientInfo, "*", "tsClientValues", "ClientID=" + moPortalInfo.oClientInfo.sClientID.gs2Sql() + " AND ValueName='WebPortalParams_FilterTreeValue_" + sFilterTypeInfo.Split(';')[1] + "_" + lFilterTreeContainerInfo.ToString() + "_" + lFilterTreeContainerGroupInfo.ToString() + "_" + lElementID.ToString() + "'", PublicEnums.wfEnumDataSources.wfDataSourceData);


            //Checkbox
            osHTML.bAppend("<input type=\"checkbox\" id=\"" + sElementName + "\" ");
            if (bChecked) osHTML.bAppend(" checked=checked ");
            osHTML.bAppend(" FilterGroupID=\"" + lFilterTreeContainerGroupInfo.ToString() + "\" ");
            osHTML.bAppend(" FilterContainerID=\"" + lFilterTreeContainerInfo.ToString() + "\" ");
            osHTML.bAppend(" FilterContainerName=\"" + sFilterTreeContainerName + "\" ");


            if (!string.IsNullOrEmpty(sWPFormatCheckExt)) osHTML.bAppend(" class=\"" + sWPFormatCheckExt + "\" ");


            osHTML.bAppend("/>");

            //Text
            sLabel = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "Desc");
            if (!string.IsNullOrEmpty(sLabel))
            {
                // LabelAsLabel writes a real label element bound to the checkbox through for;
                // otherwise the portal's label tag is used without for.
                if (bLabelAsLabel)
                {
                    osHTML.bAppend("<label for=\"" + sElementName + "\" id=\"" + sElementName + "_Label\" ");
                }
                else
                    osHTML.bAppend("<" + moPortalInfo.sLabelTag + " id=\"" + sElementName + "_Label\" ");
                if (!string.IsNullOrEmpty(sWPFormatLabelExt)) osHTML.bAppend(" class=\"" + sWPFormatLabelExt + "\" ");
                osHTML.bAppend(">");
                osHTML.bAppend(sLabel);
                if (bLabelAsLabel)
                {
                    osHTML.bAppend("</label>");
                }
                else osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
            }


            if (bWithBR) osHTML.bAppend("<BR>");
            osHTML.bAppend("<script>");
            // Registers the checkbox with the same client init call as the catalog list, passing
            // type code 2 and the checkbox ID.
            osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "', 2); ");
            osHTML.bAppend("</script>");
            return true;
        }
    }
    /// <summary>
    /// Draws a from/to pair of number inputs for a range filter, with optional delimiter text and
    /// label, prefilled from portal parameters.
    /// </summary>
    public class FilterTreeValueScale : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {

            int lFilterTreeContainerGroupInfo;
            string sFilterTreeContainerInfo;
            int lFilterTreeContainerInfo;
            string sFilterTreeContainerName;
            string sLabel = string.Empty;
            string sPlaceholderFrom = string.Empty;
            string sPlaceholderTo = string.Empty;
            string sDelimiter = string.Empty;

            bool bWithBR;
            bool bDrawnDivs;


            string sFilterRefValue;
            int lClientValueFromValueRange;
            int lClientValueToValueRange;


            DynamicObject oProps;
            string sWPFormatLabelExt;
            string sWPFormatInputExt;
            string sWPFormatInput2Ext;
            string sWPFormatDelimiterExt;

            string sWPFormatDivInputExt;
            string sWPFormatDivInput2Ext;
            string sWPFormatDivDelimiterExt;

            string sFilterTypeInfo;


            if (!bReadProps()) return false;
            oProps = this.oProps;
            sFilterRefValue = oProps.get_sProp("FilterRefValue", "");
            sFilterTypeInfo = oProps.get_sProp("FilterTypeInfo", "");
            bWithBR = oProps.get_bProp("WithBR", false);
            bDrawnDivs = oProps.get_bProp("DrawDivs", false);


            sWPFormatLabelExt = oProps.get_sProp("WPFormatLabelExt", "");
            if (string.IsNullOrEmpty(sWPFormatLabelExt)) sWPFormatLabelExt = oProps.get_sProp("ClassLabel", "");
            sWPFormatInputExt = oProps.get_sProp("WPFormatInputExt", "");
            if (string.IsNullOrEmpty(sWPFormatInputExt)) sWPFormatInputExt = oProps.get_sProp("ClassInput", "");
            sWPFormatInput2Ext = oProps.get_sProp("WPFormatInput2Ext", "");
            if (string.IsNullOrEmpty(sWPFormatInput2Ext)) sWPFormatInput2Ext = oProps.get_sProp("ClassInput2", "");
            // The second input and its div fall back to the first one's class when their own is
            // empty or whitespace.
            if (string.IsNullOrWhiteSpace(sWPFormatInput2Ext)) sWPFormatInput2Ext = sWPFormatInputExt;
            sWPFormatDelimiterExt = oProps.get_sProp("WPFormatDelimiterExt", "");
            if (string.IsNullOrEmpty(sWPFormatDelimiterExt)) sWPFormatDelimiterExt = oProps.get_sProp("ClassDelimiter", "");

            sWPFormatDivInputExt = oProps.get_sProp("WPFormatDivInputExt", "");
            if (string.IsNullOrEmpty(sWPFormatDivInputExt)) sWPFormatDivInputExt = oProps.get_sProp("ClassDivInput", "");
            sWPFormatDivInput2Ext = oProps.get_sProp("WPFormatDivInput2Ext", "");
            if (string.IsNullOrEmpty(sWPFormatDivInput2Ext)) sWPFormatDivInput2Ext = oProps.get_sProp("ClassDivInput2", "");
            if (string.IsNullOrWhiteSpace(sWPFormatDivInput2Ext)) sWPFormatDivInput2Ext = sWPFormatDivInputExt;
            sWPFormatDivDelimiterExt = oProps.get_sProp("WPFormatDivDelimiterExt", "");
            if (string.IsNullOrEmpty(sWPFormatDivDelimiterExt)) sWPFormatDivDelimiterExt = oProps.get_sProp("ClassDivDelimiter", "");


            // Without a FilterRefValue nothing is drawn; edit mode shows a German hint naming the
            // element.
            if (string.IsNullOrEmpty(sFilterRefValue))
            {
                if (moPortalInfo.bInEditMode) osHTML.bAppend("<div id=\"" + sElementName + "\" >Bitte wählen Sie einen Bezugswert aus (Element: " + sElementName + ")</div>");
                return true;
            }

            lFilterTreeContainerGroupInfo = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo");
            sFilterTreeContainerInfo = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo");
            lFilterTreeContainerInfo = DataTypeFunctions.glCInt(sFilterTreeContainerInfo.Split(';')[0]);
            sFilterTreeContainerName = sFilterTreeContainerInfo.Split(';')[1];


            // The keys end in "_FROM" and "_To" with exactly that casing; container 42 and element
            // 7 read FilterElementValue_42_7_FROM and FilterElementValue_42_7_To.
            lClientValueFromValueRange = Toolfunctions.glGetWebPortalParam(moPortalInfo, "FilterElementValue_" + lFilterTreeContainerInfo.ToString() + "_" + lElementID.ToString() + "_FROM");
            lClientValueToValueRange = Toolfunctions.glGetWebPortalParam(moPortalInfo, "FilterElementValue_" + lFilterTreeContainerInfo.ToString() + "_" + lElementID.ToString() + "_To");


            sPlaceholderFrom = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "PlaceholderFrom");
            sPlaceholderTo = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "PlaceholderTo");
            sDelimiter = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "Delimiter");

            //Input1
            if (bDrawnDivs)
            {
                osHTML.bAppend("<DIV  id=\"" + sElementName + "_DivFrom\" ");
                if (!string.IsNullOrEmpty(sWPFormatDivInputExt)) osHTML.bAppend(" class=\"" + sWPFormatDivInputExt + "\" ");
                osHTML.bAppend(">");
            }
            osHTML.bAppend("<input type=\"number\" id=\"" + sElementName + "_From\" ");
            if (!string.IsNullOrEmpty(sWPFormatInputExt)) osHTML.bAppend(" class=\"" + sWPFormatInputExt + "\" ");
            if (!string.IsNullOrEmpty(sPlaceholderFrom)) osHTML.bAppend(" placeholder=\"" + sPlaceholderFrom + "\" ");
            // A stored 0 counts as no value, so the input shows its placeholder instead of 0.
            if (lClientValueFromValueRange != 0) osHTML.bAppend(" value=\"" + lClientValueFromValueRange.ToString() + "\" ");

            osHTML.bAppend(" FilterGroupID=\"" + lFilterTreeContainerGroupInfo.ToString() + "\" ");
            osHTML.bAppend(" FilterContainerID=\"" + lFilterTreeContainerInfo.ToString() + "\" ");
            osHTML.bAppend(" FilterContainerName=\"" + sFilterTreeContainerName + "\" ");
            // IsScaleValueFrom is -1 on the lower input and 0 on the upper one, marking which end
            // each input sets.
            osHTML.bAppend(" IsScaleValueFrom=\"-1\" ");

            osHTML.bAppend(" />");
            if (bDrawnDivs) osHTML.bAppend("</DIV>");

            //Delimiter
            if (bDrawnDivs)
            {
                osHTML.bAppend("<DIV  id=\"" + sElementName + "_DivDelimiter\" ");
                if (!string.IsNullOrEmpty(sWPFormatDivDelimiterExt)) osHTML.bAppend(" class=\"" + sWPFormatDivDelimiterExt + "\" ");
                osHTML.bAppend(">");
            }
            if (!string.IsNullOrEmpty(sDelimiter))
            {
                osHTML.bAppend("<" + moPortalInfo.sLabelTag);
                osHTML.bAppend(" id=\"" + sElementName + "_Delimiter\" ");
                if (!string.IsNullOrEmpty(sWPFormatDelimiterExt)) osHTML.bAppend(" class=\"" + sWPFormatDelimiterExt + "\" ");
                osHTML.bAppend(">");
                osHTML.bAppend(sDelimiter);
                osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
            }
            if (bDrawnDivs) osHTML.bAppend("</DIV>");


            //Input2
            if (bDrawnDivs)
            {
                osHTML.bAppend("<DIV  id=\"" + sElementName + "_DivTo\" ");
                if (!string.IsNullOrEmpty(sWPFormatDivInput2Ext)) osHTML.bAppend(" class=\"" + sWPFormatDivInput2Ext + "\" ");
                osHTML.bAppend(">");
            }
            osHTML.bAppend("<input type=\"number\" id=\"" + sElementName + "_To\" ");
            if (!string.IsNullOrEmpty(sWPFormatInput2Ext)) osHTML.bAppend(" class=\"" + sWPFormatInput2Ext + "\" ");
            if (!string.IsNullOrEmpty(sPlaceholderTo)) osHTML.bAppend(" placeholder=\"" + sPlaceholderTo + "\" ");
            if (lClientValueToValueRange != 0) osHTML.bAppend(" value=\"" + lClientValueToValueRange.ToString() + "\" ");

            osHTML.bAppend(" FilterGroupID=\"" + lFilterTreeContainerGroupInfo.ToString() + "\" ");
            osHTML.bAppend(" FilterContainerID=\"" + lFilterTreeContainerInfo.ToString() + "\" ");
            osHTML.bAppend(" FilterContainerName=\"" + sFilterTreeContainerName + "\" ");
            osHTML.bAppend(" IsScaleValueFrom=\"0\" ");


            osHTML.bAppend(" />");
            if (bDrawnDivs) osHTML.bAppend("</DIV>");


            //Text
            sLabel = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "Desc");
            if (!string.IsNullOrEmpty(sLabel))
            {
                osHTML.bAppend("<" + moPortalInfo.sLabelTag + " id=\"" + sElementName + "_Label\" ");
                if (!string.IsNullOrEmpty(sWPFormatLabelExt)) osHTML.bAppend(" class=\"" + sWPFormatLabelExt + "\" ");
                osHTML.bAppend(">");
                osHTML.bAppend(sLabel);
                osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
            }


            if (bWithBR) osHTML.bAppend("<BR>");
            osHTML.bAppend("<script>");
            // Both inputs are registered under the same element ID, each with its own input ID and
            // type code 0.
            osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "_From', 0); ");
            osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "_To', 0); ");
            osHTML.bAppend("</script>");



            return true;
        }
        /// <summary>
        /// The default delimiter is a hyphen between two non-breaking spaces.
        /// </summary>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "Delimiter", "\u00A0-\u00A0", false);
            return true;
        }
    }
}
