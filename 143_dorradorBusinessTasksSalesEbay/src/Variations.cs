/*
 * Builds the variation block of an eBay listing from the variants the current user has selected,
 * read from tsTempGeneral rows of type 'eBayAddVariations' for that user. oCreateEbayVariations
 * fills a VariationsType in three steps. It adds the specifics across all selected variants, then
 * one VariationType per variant with price, stock, SKU, EAN and its own specifics. Where the
 * settings allow, it also adds picture sets from a document group or catalogue. Results go into
 * fixed-size instance arrays, so trailing slots stay null and the arrays are sent at full length.
 */
using System;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class Variations : VariationsType
    {
        private VariationSpecificPictureSetType[] maoPicturesSpecifics;
        /// <summary>
        /// Capacity for variants; slots are indexed by recordset position, so a selection larger
        /// than 200 rows cannot be stored.
        /// </summary>
        private VariationType[] maoVariation = new VariationType[200];
        /// <summary>
        /// One PicturesType per dimension name; maoGetPictures fills this array in place and
        /// returns it.
        /// </summary>
        private PicturesType[] maoPictures = new PicturesType[100];
        /// <summary>
        /// Result object returned by oCreateEbayVariations; the inherited VariationsType members of
        /// this instance are not filled.
        /// </summary>
        private VariationsType maoVariations = new VariationsType();

        /// <summary>
        /// Erstellt die Variantenstruktur für eBay aus selektierten Varianten im Produkt
        /// </summary>
        public VariationsType oCreateEbayVariations(ClientInfo oClientInfo)
        {
            // Called without a variant ID, so the set covers every selected variant and lists each
            // dimension with its values.
            maoVariations.VariationSpecificsSet = maoGetVariationSpecificSet(oClientInfo);
            maoVariations.Variation = maoGetVariation(oClientInfo);

            // Pictures need the flag plus at least one source: a document group name or a
            // catalogue ID above 0.
            bool bVariationPictures = GeneralProperties.gbGetGeneralProperty(oClientInfo, "eBayVariationPictures", false);
            string sDocGroup = GeneralProperties.gsGetGeneralProperty(oClientInfo, "eBayDocumentGroups");
            int catalogue = GeneralProperties.glGetGeneralProperty(oClientInfo, "eBayDocumentCatalogue", 0);

            if (bVariationPictures && (sDocGroup.bIsNotNullOrEmpty() || catalogue > 0))
            {
                maoPictures = maoGetPictures(oClientInfo, sDocGroup, catalogue);

                // A null first slot means the query found no matching documents, so Pictures is
                // left unset instead of sending an all-null array.
                if (maoPictures[0] != null)
                {
                    maoVariations.Pictures = maoPictures;
                }
            }

            

            // Wenn Varianten Array nur eine Null hat brechen wir ab und geben NULL zurück
            if(maoVariations.Variation[0] == null)
            {
                // A null result signals that the selection produced no variant.
                return null;
            }
            
            return maoVariations;
        }

        /// <summary>
        /// Produces one VariationType per selected temp row. The price always becomes a euro
        /// StartPrice, and quantity is always marked as specified. Each entry gets its own
        /// specifics from a separate pair of queries for its variant ID, so the database work grows
        /// with the number of variants.
        /// </summary>
        private VariationType[] maoGetVariation(ClientInfo oClientInfo)
        {
            int lRun = 0;
            // Selektierte Varianten
            Recordset rsV = DataMethods.grsGetDBRecordsetDirect(oClientInfo, $"SELECT ID1 as ProductID, ID2 as VariantID, Value1 as Quantity, Value2 as Price," +
                                                                             $"  Desc2 as SKU, Desc3 as EAN  FROM tsTempGeneral WHERE TempType = 'eBayAddVariations' and UserInitials = {oClientInfo.oClientProperties.sCurrentUser.gs2Sql()}");
            // The temp columns map as ID2 = variant, Value1 = quantity, Value2 = price, Desc2 =
            // SKU and Desc3 = EAN.
            int lVArtID = 0;

            rsV.MoveFirst();
            while (!rsV.EOF)
            {
                lRun = rsV.AbsolutePosition;
                lVArtID = rsV.get_Item("VariantID").lValue;
                maoVariation[lRun] = new VariationType();

                AmountType moAmount = new AmountType();
                moAmount.currencyID = CurrencyCodeType.EUR;
                moAmount.Value = rsV.get_Item("Price").dValue;

                maoVariation[lRun].VariationProductListingDetails = new VariationProductListingDetailsType();
                maoVariation[lRun].VariationProductListingDetails.EAN = rsV.get_Item("EAN").sValue;


                maoVariation[lRun].StartPrice = moAmount;
                maoVariation[lRun].SKU = rsV.get_Item("SKU").sValue;
                maoVariation[lRun].Quantity = rsV.get_Item("Quantity").lValue;
                maoVariation[lRun].QuantitySpecified = true;
                maoVariation[lRun].VariationSpecifics = maoGetVariationSpecificSet(oClientInfo, lVArtID);

                rsV.MoveNext();
            }

            return maoVariation;
        }

        /// <summary>
        /// With lVariantID 0 the lists cover the whole selection; otherwise only that variant's
        /// dimensions. rsD yields each dimension name once, and rsV yields every name/value pair
        /// ordered by dimension, OrderIndex and value text. The loops give each name an array of
        /// its values. Example: selected variants (Red, M) and (Blue, M) give rsD rows Color and
        /// Size and four rsV rows. Color gets a length-4 array holding Red, Blue and two nulls, and
        /// Size gets M twice and two nulls, since rsV has one row per variant and dimension.
        /// </summary>
        private NameValueListType[] maoGetVariationSpecificSet(ClientInfo oClientInfo, int lVariantID = 0)
        {
            Recordset rsD, rsV;
            // Wenn wir aus dem Varianten Set ziehen gibt es ein bekanntes Problem dass die Sortierung eBay string basiert ist und nicht Integer
            // das führt bei aus dem Set gezogenen Varianten teilweise dazu dass die aufeinander folgenden Zahlen in falscher Reihenfolge angezeigt werden
            if (lVariantID == 0)
            {
                rsD = DataMethods.grsGetDBRecordsetDirect(oClientInfo, $"SELECT d.DimensionName as SetName FROM tdDimensions " +
                                                          $"As d  INNER JOIN tdDimensionCombinations As dc ON dc.DimensionID = d.dimensionid " +
                                                          $" WHERE VariantID in (SELECT ID2 FROM tsTempGeneral WHERE TempType = 'eBayAddVariations' and UserInitials = {oClientInfo.oClientProperties.sCurrentUser.gs2Sql()}) GROUP BY d.DimensionName");
                rsV = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionName as SetName,ValueDesc as SetValue",
                                                    "tdDimensionCombinations as dc inner join tdDimensionValues AS dv on dc.DimensionValueID = dv.ValueID INNER JOIN tdDimensions as d ON d.DimensionID = dv.DimensionID ",
                                                     $"dc.variantid in (Select ID2 from tsTempGeneral where TempType = 'eBayAddVariations' and UserInitials = {oClientInfo.oClientProperties.sCurrentUser.gs2Sql()})",
                                                     "DimensionName, OrderIndex, ValueDesc", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                rsD = DataMethods.grsGetDBRecordsetDirect(oClientInfo, $"SELECT d.DimensionName as SetName FROM tdDimensions As d  INNER JOIN tdDimensionCombinations " +
                                                          $"As dc ON dc.DimensionID = d.dimensionid  WHERE VariantID = {lVariantID.ToString()} GROUP BY d.DimensionName");
                rsV = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionName as SetName,ValueDesc as SetValue", "tdDimensionCombinations as dc inner join tdDimensionValues AS dv on " +
                                                    "dc.DimensionValueID = dv.ValueID INNER JOIN tdDimensions as d ON d.DimensionID = dv.DimensionID ", $"dc.variantid = {lVariantID.ToString()}",
                                                    "DimensionName, OrderIndex, ValueDesc", "", PublicEnums.wfEnumDataSources.wfDataSourceData );
            }

            // One entry per dimension name, placed by rsD's recordset position.
            NameValueListType[] vs = new NameValueListType[rsD.RecordCount];
            string[] vst;
            int lRun = 0;
            rsD.MoveFirst();
            while (!rsD.EOF)
            {
                lRun = rsD.AbsolutePosition;
                vs[lRun] = new NameValueListType();
                vs[lRun].Name = rsD.get_Item("SetName").sValue;
                // Sized to all rsV rows, the upper bound for one dimension; slots past the matches
                // stay null.
                vst = new string[rsV.RecordCount];
                int lRunIn = 0;
                // rsV is rewound for each dimension, so every name scans all pairs.
                rsV.MoveFirst();
                while (!rsV.EOF)
                {
                    if (rsD.get_Item("SetName").sValue == rsV.get_Item("SetName").sValue)
                    {
                        // += on a still-null slot just stores the value, because string
                        // concatenation treats null as empty.
                        vst[lRunIn] += rsV.get_Item("SetValue")?.ToString();
                        lRunIn++;
                    }
                    rsV.MoveNext();
                }
                vs[lRun].Value = vst;
                rsD.MoveNext();
            }
            return vs;
        }

        /// <summary>
        /// Collects picture URLs per dimension value. The query unions documents from the
        /// configured group and the configured catalogue that are referenced by a selected variant.
        /// It keeps only the listed document types, entries with PrivateDocID null or at most 0,
        /// and https paths. The joins repeat each document once for every dimension of its variant.
        /// Example: a photo linked to variant (Red, M) appears under Color/Red and again under
        /// Size/M.
        /// </summary>
        private PicturesType[] maoGetPictures(ClientInfo oClientInfo, string eBayDocumentGroups, int eBayDocumentCatalogue)
        {
            string sSQl = $"SELECT * FROM (SELECT DimensionName as VariationSpecificName,dv.ValueDesc as VariationSpecificValue,d.DocumentTypeDesc,d.DocumentID,d.DocumentPath " +
                          $"from tddocuments as d " +
                          $"INNER JOIN tdDocumentReferences AS dr on dr.documentID = d.DocumentID " +
                          $"INNER JOIN tsTempGeneral on dr.ReferenceID = tsTempGeneral.ID2 " +
                          $"INNER JOIN tdDimensionCombinations As dc ON tsTempGeneral.ID2 = dc.VariantID " +
                          $"INNER JOIN tdDimensions as dim ON dim.DimensionID = dc.DimensionID INNER JOIN tdDimensionValues As dv ON dv.ValueID = dc.DimensionValueID " +
                          $"WHERE d.documentgroup = {eBayDocumentGroups.gs2Sql()} and tsTempGeneral.TempType = 'eBayAddVariations' and tsTempGeneral.UserInitials = {oClientInfo.oClientProperties.sCurrentUser.gs2Sql()} and d.documenttype in (9, 7, 5, 15, 1, 24, 25, 26, 27, 28) and ISNULL(D.PrivateDocID, 0) <= 0 " +
                                   $" AND LEFT(d.DocumentPath,5) = 'https' " +
                          $"UNION SELECT dim.DimensionName as VariationSpecificName,dv.ValueDesc as VariationSpecificValue,DocumentTypeDesc,d.DocumentID,DocumentPath " +
                          $"FROM tdDocumentCatalogDocuments as dcd " +
                          $"INNER JOIN tdDocuments as d on d.DocumentID = dcd.DocumentID " +
                          $"INNER JOIN tdDocumentReferences AS dr on dr.documentID = d.DocumentID " +
                          $"INNER JOIN tsTempGeneral on dr.ReferenceID = tsTempGeneral.ID2 " +
                          $"INNER JOIN tdDimensionCombinations As dc ON tsTempGeneral.ID2 = dc.VariantID " +
                          $"INNER JOIN tdDimensions as dim ON dim.DimensionID = dc.DimensionID INNER JOIN tdDimensionValues As dv ON dv.ValueID = dc.DimensionValueID " +
                          $"WHERE dcd.catalogId = {eBayDocumentCatalogue.ToString()} and tsTempGeneral.TempType = 'eBayAddVariations' and tsTempGeneral.UserInitials = {oClientInfo.oClientProperties.sCurrentUser.gs2Sql()} " +
                          $" AND  d.documenttype in (9, 7, 5, 15, 1, 24, 25, 26, 27, 28) and ISNULL(D.PrivateDocID, 0) <= 0" +
                          $" AND  LEFT(d.DocumentPath,5) = 'https')" +
                          $"  as PictureData ORDER BY VariationSpecificName, VariationSpecificValue";


            // The ORDER BY on name then value keeps equal names and values adjacent, which the
            // change detection below needs to group rows correctly.
            Recordset rsD = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQl);
            // lRunD is the next free dimension slot and lRunNewDim the current one; lRunNewVarSpec
            // and lRunVarSpec play the same roles for value sets, and lRunDoc counts URLs in the
            // current set.
            int lRunD = 0;
            int lRunNewDim = 0;
            int lRunNewVarSpec = 0;
            int lRunVarSpec = 0;
            int lRunDoc = 0;
            string sLastDImId = "";
            string sLastVarSpec = "";

            rsD.MoveFirst();
            while (!rsD.EOF)
            {


                // A new dimension name opens a new PicturesType and resets the value and URL
                // counters.
                if (sLastDImId != rsD.get_Item("VariationSpecificName").sValue)
                {
                    maoPictures[lRunD] = new PicturesType();
                    maoPictures[lRunD].VariationSpecificName = rsD.get_Item("VariationSpecificName").sValue;
                    sLastDImId = rsD.get_Item("VariationSpecificName").sValue;

                    lRunNewDim = lRunD;
                    lRunDoc = 0;
                    lRunNewVarSpec = 0;
                    // Clearing the last value forces a new set even when the next dimension begins
                    // with the same value text the previous one ended with.
                    sLastVarSpec = null;
                    lRunD++;
                }

                if (sLastVarSpec != rsD.get_Item("VariationSpecificValue").sValue)
                {
                    if (maoPictures[lRunNewDim].VariationSpecificPictureSet == null)
                    {
                        // Created on first use, with room for 200 values per dimension.
                        maoPictures[lRunNewDim].VariationSpecificPictureSet = new VariationSpecificPictureSetType[200];
                    }
                    maoPictures[lRunNewDim].VariationSpecificPictureSet[lRunNewVarSpec] = new VariationSpecificPictureSetType();
                    maoPictures[lRunNewDim].VariationSpecificPictureSet[lRunNewVarSpec].VariationSpecificValue = rsD.get_Item("VariationSpecificValue").sValue;
                    sLastVarSpec = rsD.get_Item("VariationSpecificValue").sValue;

                    lRunVarSpec = lRunNewVarSpec;
                    lRunDoc = 0;
                    lRunNewVarSpec++;
                }

                string sMIME = "";
                string sPictureURL = DocDocumentsT.gsGetDocumentLink(oClientInfo, true, rsD.get_Item("DocumentID").lValue, false, "", ref sMIME);
                if (maoPictures[lRunNewDim].VariationSpecificPictureSet[lRunVarSpec].PictureURL == null)
                {
                    // Allocated on the first URL for this value.
                    maoPictures[lRunNewDim].VariationSpecificPictureSet[lRunVarSpec].PictureURL = new string[12];
                }

                // Each value holds at most 12 URLs; further documents for the same value are
                // skipped here while lRunDoc keeps counting.
                if (lRunDoc < maoPictures[lRunNewDim].VariationSpecificPictureSet[lRunVarSpec].PictureURL.Length)
                {
                    maoPictures[lRunNewDim].VariationSpecificPictureSet[lRunVarSpec].PictureURL[lRunDoc] = sPictureURL;
                }
                lRunDoc++;
                rsD.MoveNext();

            }

            // Returns the same array instance held in maoPictures.
            return maoPictures;
        }
    }
}
