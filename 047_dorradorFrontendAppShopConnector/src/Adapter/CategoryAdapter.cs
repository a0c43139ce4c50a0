/*
 * Exports one local catalog entry to a Magento 2.3 shop as a category and keeps the link between
 * the two in a ShopConnectorCatalog record, keyed by shop ID and catalog ID. Export first looks
 * for that link. Without a link, it reuses a shop category found through a catalog attribute or
 * creates a new one, then stores the link. With a link, it moves and updates the existing category
 * and saves the resulting parent and position. A before-event is raised ahead of each create or
 * update so handlers can replace the category or cancel the REST call, and the catalog's
 * translations are then sent as one update per store view.
 */
using dorrador.FrontendApp.ShopConnector;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Category;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.ErrorHandling;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using RestSharp;
using System;
using System.Collections.Generic;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Adapter
{
    /// <summary>
    /// Holds one CategoryResource built on the REST client passed to the constructor; every shop
    /// request made by Export goes through it.
    /// </summary>
    public class CategoryAdapter
    {
        protected CategoryResource categoryResource;

        public CategoryResource CategoryResource { get { return categoryResource; } }
        public CategoryAdapter(IRestClient restClient)
        {
            categoryResource = new CategoryResource(restClient);
        }

        /// <summary>
        /// Returns the shop category ID linked to lCatalogID, or throws when a new category gets no
        /// ID or the link cannot be written. sAssignmentField must not be null on the create path,
        /// because Equals is called on it there; sAttribute is read only when sAssignmentField is
        /// "Attribute".
        /// </summary>
        public int Export(ClientInfo oClientInfo, int lShopID, int lShopRootCatalogID, int lCatalogID, int? lShopCatalogParentID, int lShopLevelPosition, string sCatalogTree, string sCatalogName, string sCatalogDesc, string sAssignmentField, string sAttribute = null)
        {
            int lShopCatalogID = 0;
            ShopConnectorCatalog oDataBridgeKeys = new ShopConnectorCatalog();

            // bLoad returning false means no link exists yet for this shop and catalog, so the
            // create path runs; the catalog ID is looked up in its string form.
            if (!oDataBridgeKeys.bLoad(oClientInfo, lShopID, lCatalogID.ToString()))
            {
                if (sAssignmentField.Equals("Attribute"))
                {
                    if (string.IsNullOrEmpty(sAttribute))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim der Katalogübertragung. Kennzeichen für das Matching nicht gefüllt.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    else
                    {
                        // Reads the column ATTR_ followed by sAttribute for this catalog record,
                        // with 0 as the fallback, so a sAttribute of "X" reads column ATTR_X; a
                        // result of 0 means no existing shop category is known.
                        lShopCatalogID = DataMethods.glGetDBValue(oClientInfo, "ATTR_" + sAttribute, "tdAttributeValues", "RecordID=" + lCatalogID + " AND EntityID=2100", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (lShopCatalogID != 0)
                        {
                            try
                            {
                                // Fetching the category adopts the shop's own ID and parent, so
                                // the stored link carries the shop's parent instead of the one
                                // passed in; a failure is only logged and the method continues.
                                var category = categoryResource.GetOne(lShopCatalogID,null);
                                lShopCatalogID = category.Id.Value;
                                lShopCatalogParentID = category.ParentId;

                            }
                            catch (Exception e)
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Katalog konnte nicht exportiert werden", e, lShopID, wfEnumEventLogEntryTypes.Error);
                            }

                        }
                    }
                }

                // Reached when no link exists and no category was matched through the attribute.
                if (lShopCatalogID == 0)
                {
                    Category oCategory = new Category()
                    {
                        Name = sCatalogName,
                        ParentId = lShopCatalogParentID,
                        IsActive = true
                    };

                    DynamicObject oCatObj = new DynamicObject();
                    oCatObj.set_Prop("CatalogID", lCatalogID);
                    oCatObj.set_Prop("Category", oCategory);
                    // GetCategoryUrl handlers receive the catalog ID and the draft category, and
                    // the category is read back from the object only when the event reports it as
                    // handled.
                    var bUrlEventHandled = SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetCategoryUrl", "",oCatObj);
                    if (bUrlEventHandled)
                    {
                        oCategory = (Category)oCatObj.get_oProp("Category", null);
                    }

                    DynamicObject oParams = new DynamicObject();
                    oParams.set_Prop("ShopID", lShopID);
                    oParams.set_Prop("Category", oCategory);
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "CreateCategory", "", oParams);

                    // A handler that sets Cancel must leave a Category in the params, because its
                    // Id is read next and no REST create happens.
                    bool blnCancel = oParams.get_bProp("Cancel", false);
                    if (blnCancel)
                    {
                        oCategory = (Category)oParams.get_oProp("Category", null);
                    }
                    else
                    {
                        oCategory = categoryResource.Create(oCategory);
                    }
                    // A missing Id becomes 0, which the next check turns into a logged error and
                    // an exception.
                    lShopCatalogID = oCategory.Id.GetValueOrDefault(0);
                }

                if (lShopCatalogID == 0)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Kategorie (" + sCatalogName + ") konnte nicht erstellt werden.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    throw new Exception("Fehler beim Anlegen des Katalogs im Shop.");
                }

                // The link is written only after the shop category has an ID; ShopCatalogID is
                // stored in string form, while CatalogID and ShopID are stored as integers.
                oDataBridgeKeys.oMember.set_Prop("CatalogID", lCatalogID);
                oDataBridgeKeys.oMember.set_Prop("ShopID", lShopID);
                oDataBridgeKeys.oMember.set_Prop("ShopCatalogID", DataTypeFunctions.gsCStr(lShopCatalogID));
                oDataBridgeKeys.oMember.set_Prop("ShopLevelParentID", lShopCatalogParentID);
                oDataBridgeKeys.oMember.set_Prop("ShopLevelParentPosition", lShopLevelPosition);
                oDataBridgeKeys.oMember.set_Prop("SyncDate", DateTime.Now);

                if (!oDataBridgeKeys.bInsert(oClientInfo)) throw new Exception("Fehler beim Anlegen des Katalogs in der Datenbank.");

            }
            else
            {
                // On the update path the shop category ID comes from the stored link, read as an
                // integer with 0 as the fallback.
                lShopCatalogID = oDataBridgeKeys.oMember.get_lProp("ShopCatalogID", 0);
                Category oCategory = new Category();
                oCategory.Id = lShopCatalogID;
                oCategory.Name = sCatalogName;
                oCategory.ParentId = lShopCatalogParentID;
                oCategory.IsActive = true;

                DynamicObject oCatObj = new DynamicObject();
                oCatObj.set_Prop("CatalogID", lCatalogID);
                oCatObj.set_Prop("Category", oCategory);
                var bUrlEventHandled = SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetCategoryUrl", "", oCatObj);
                if (bUrlEventHandled)
                {
                    oCategory = (Category)oCatObj.get_oProp("Category", null);
                }
                try
                {
                    // Move runs apart from the update, so a false result or an exception here is
                    // only logged and the update still follows.
                    if(!categoryResource.Move(lShopCatalogID, oCategory.ParentId))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Kategorie ("+ sCatalogName + ") wurde nicht verschoben.", null, lShopID, wfEnumEventLogEntryTypes.Information);
                    }
                }
                catch (Exception e)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Verschieben der Kategorie (" + sCatalogName + ")", e, lShopID, wfEnumEventLogEntryTypes.Error);
                }
           

                DynamicObject oParams = new DynamicObject();
                oParams.set_Prop("ShopID", lShopID);
                oParams.set_Prop("ShopCatalogID", lShopCatalogID);
                oParams.set_Prop("Category", oCategory);
                // Same contract as on creation: Cancel skips the REST update, and the handler's
                // category then supplies the parent and position that are saved.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateCategory", "", oParams);

                bool blnCancel = oParams.get_bProp("Cancel", false);
                if (blnCancel)
                {
                   oCategory = (Category)oParams.get_oProp("Category", null);
                }
                else
                {

                    oCategory = categoryResource.Update(lShopCatalogID, oCategory);
                }

                // Parent and position come from the category returned by the shop or the handler,
                // not from lShopCatalogParentID and lShopLevelPosition.
                oDataBridgeKeys.oMember.set_Prop("ShopLevelParentID", oCategory.ParentId);
                oDataBridgeKeys.oMember.set_Prop("ShopLevelParentPosition", oCategory.Position);
                oDataBridgeKeys.oMember.set_Prop("SyncDate", DateTime.Now);

                if (!oDataBridgeKeys.bSave(oClientInfo)) throw new Exception("Fehler bei der Aktualisierung der Katalogdaten in der Datenbank.");

                // Rereads the stored shop ID after saving, so the value returned matches the link
                // record.
                lShopCatalogID = oDataBridgeKeys.oMember.get_lProp("ShopCatalogID", 0);


            }

            // Translations are sent only for a positive shop category ID.
            if (lShopCatalogID > 0)
            {
                // The default language is the shop language whose ShopDefaultLanguage is -1; it is
                // excluded from the store-view list built next.
                string sDefaultLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", "ShopID=" + lShopID.ToString() + " AND ShopDefaultLanguage = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                Dictionary<string, string> oStoreViewLanguages = moGetLanguageShops(oClientInfo, lShopID, lShopCatalogID, sDefaultLanguage);
                // Each pair maps a store view code (key) to a language ID (value); a language with
                // no translation row for this catalog gets null back and is skipped.
                foreach (KeyValuePair<string, string> pair in oStoreViewLanguages)
                {
                    Category oCategory = moGetCatalogTranslation(oClientInfo, lCatalogID, lShopID, pair.Value, pair.Key, lShopCatalogID);
                    if (oCategory != null)
                    {
                        DynamicObject oParams = new DynamicObject();
                        oParams.set_Prop("ShopID", lShopID);
                        oParams.set_Prop("ShopCatalogID", lShopCatalogID);
                        oParams.set_Prop("Category", oCategory);
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateCategory", "", oParams);

                        bool blnCancel = oParams.get_bProp("Cancel", false);
                        if (blnCancel)
                        {
                            oCategory = (Category)oParams.get_oProp("Category", null);
                        }
                        else
                        {

                            // The store view code is passed as the third argument, so the
                            // translated fields are sent together with that code.
                            oCategory = categoryResource.Update(lShopCatalogID, oCategory, pair.Key);
                        }
                    }

                }
            }

            return lShopCatalogID;
        }

        /// <summary>
        /// Queries tdProductCatalogDesc for one catalog and one language. The column list is held
        /// in sFrom and the table in sFields, and, as in moGetLanguageShops, the column list is
        /// passed first. lProductID is matched against CatalogID.
        /// </summary>
        protected Recordset mrsGetCatalogTranslation(ClientInfo oClientInfo, int lProductID, int lShopID, string sLanguage)
        {
            string sFields = " tdProductCatalogDesc ";
            string sFrom = " CatalogDesc, DescriptionText, DescriptionTextLong, MetaDescription, MetaKeywords, CatalogTitle ";
            string sWhere = DataTools.gsClauseAnd(string.Empty, "tdProductCatalogDesc.CatalogID=" + lProductID.ToString());
            // The language value is quoted through gsStr2Sql before it is added to the clause.
            sWhere = DataTools.gsClauseAnd(sWhere, "tdProductCatalogDesc.[Language] = " + DataTools.gsStr2Sql(sLanguage));
            return DataMethods.grsGetDBRecordset(oClientInfo, sFrom, sFields, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Returns null when no translation row exists. Otherwise it returns a Category that
        /// carries only the non-empty fields of the first row, so empty texts do not appear in the
        /// update.
        /// </summary>
        protected Category moGetCatalogTranslation(ClientInfo oClientInfo, int lCatalogID, int lShopID, string sLanguage, string sStoreViewCode, int lShopCatalogID)
        {
            Recordset rs = mrsGetCatalogTranslation(oClientInfo, lCatalogID, lShopID, sLanguage);
            if (!rs.EOF)
            {
                Category oCategory = new Category();
                // Fields become custom attributes as follows: MetaKeywords to meta_keywords,
                // MetaDescription to meta_description, DescriptionText to description, and
                // CatalogTitle to meta_title.
                oCategory.CustomAttributes = new List<CustomAttribute>();
                if (!string.IsNullOrEmpty(rs.get_Item("MetaKeywords").sValue))
                {
                    oCategory.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "meta_keywords", Value = rs.get_Item("MetaKeywords").sValue });
                }
                if (!string.IsNullOrEmpty(rs.get_Item("MetaDescription").sValue))
                {
                    oCategory.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "meta_description", Value = rs.get_Item("MetaDescription").sValue });
                }
                if (!string.IsNullOrEmpty(rs.get_Item("DescriptionText").sValue))
                {
                    oCategory.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "description", Value = rs.get_Item("DescriptionText").sValue });
                }
                if (!string.IsNullOrEmpty(rs.get_Item("CatalogTitle").sValue))
                {
                    oCategory.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "meta_title", Value = rs.get_Item("CatalogTitle").sValue });
                }
                // Name stays unset when CatalogDesc is empty.
                if (!string.IsNullOrEmpty(rs.get_Item("CatalogDesc").sValue))
                {
                    oCategory.Name= rs.get_Item("CatalogDesc").sValue;
                }
                rs.Close();
                return oCategory;
            }
            else
                return null;
        }

        /// <summary>
        /// Maps store view code to language ID for each product profile of the shop that has a
        /// StoreView property, leaving out the default language.
        /// </summary>
        protected Dictionary<string, string> moGetLanguageShops(ClientInfo oClientInfo, int lShopID, int lShopCatalogID, string sDefaultLanguage)
        {
            string sFields = " pp.LanguageID, ppp.PropertyValue ";
            string sFrom = @" tdSCProductProfiles pp 
                            inner join  tdSCProductProfileProperties ppp
                            on pp.ProductProfileID = ppp.ProductProfileID ";
            // The first gsClauseAnd call starts from an empty string with the language condition,
            // and each later call appends one more condition.
            string sWhere = " pp.LanguageID != " + sDefaultLanguage.gs2Sql();
            sWhere = DataTools.gsClauseAnd(string.Empty, sWhere);
            sWhere = DataTools.gsClauseAnd(sWhere, " pp.ShopID = " + lShopID.ToString());
            sWhere = DataTools.gsClauseAnd(sWhere, " ppp.PropertyName= " + "StoreView".gs2Sql());
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            Dictionary<string, string> oStoreViewLanguages = new Dictionary<string, string>();
            while (!rs.EOF)
            {
                // Keyed by store view code, so when two profiles share a code, the later row's
                // language overwrites the earlier one.
                oStoreViewLanguages[rs.get_Item("PropertyValue").sValue] = rs.get_Item("LanguageID").sValue;
                rs.MoveNext();
            }
            return oStoreViewLanguages;
        }
    }
}
