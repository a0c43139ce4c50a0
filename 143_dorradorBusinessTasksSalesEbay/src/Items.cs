/*
 * Wraps eBay API calls and a few database updates for sold and listed items. Each typed API call
 * builds a request stamped with Service.sVersionId and sends it through the client that
 * Service.moGetService returns for the named operation. The response then goes to mbHasErrors,
 * which logs any errors but reports failure only for a Failure ack. The two listing queries page
 * their results through moPagination and hand the total page count back through the ref argument,
 * so a caller can loop pages until nPages is reached. The picture upload skips the typed client
 * and posts a hand-built multipart body instead.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    // Order/dispute helpers the listing, feedback and reset jobs call; the enums follow eBay's code types.
    public class Items
    {
        public enum wfDisputeReason { BuyerHasNotPaid, TransactionMutuallyCanceled, ItemNotReceived, SignificantlyNotAsDescribed, NoRefund, ReturnPolicyUnpaidItem }
        public enum wfDisputeExplanation { BuyerHasNotResponded, BuyerRefusedToPay, BuyerNotClearedToPay, ShippingAddressNotConfirmed, PaymentMethodNotSupported, ShipCountryNotSupported, BuyerPurchasingMistake, BuyerReturnedItemForRefund, UnableToResolveTerms, BuyerNoLongerWantsItem, BuyerNoLongerRegistered, OtherExplanation, Unspecified }
        public enum wfDisputeRecordType { UnpaidItem, ItemNotReceived }
        public enum wfDisputeState { Locked, Closed, BuyerFirstResponsePayOption, BuyerFirstResponseNoPayOption, BuyerFirstResponsePayOptionLateResponse, BuyerFirstResponseNoPayOptionLateResponse, MutualCommunicationPayOption, MutualCommunicationNoPayOption, PendingResolve, MutualWithdrawalAgreement, MutualWithdrawalAgreementLate, NotReceivedNoSellerResponse, NotAsDescribedNoSellerResponse, NotReceivedMutualCommunication, NotAsDescribedMutualCommunication, MutualAgreementOrBuyerReturningItem, ClaimOpened, NoDocumentation, ClaimClosed, ClaimDenied, ClaimPending, ClaimPaymentPending, ClaimPaid, ClaimResolved, ClaimSubmitted }
        public enum wfDisputeStatus { Closed, WaitingForSellerResponse, WaitingForBuyerResponse, ClosedFVFCreditStrike, ClosedNoFVFCreditStrike, ClosedFVFCreditNoStrike, ClosedNoFVFCreditNoStrike, StrikeAppealedAfterClosing, FVFCreditReversedAfterClosing, StrikeAppealedAndFVFCreditReversed, ClaimOpened, NoDocumentation, ClaimClosed, ClaimDenied, ClaimInProcess, ClaimApproved, ClaimPaid, ClaimResolved, ClaimSubmitted }
        public enum wfDisputeActivity { SellerAddInformation, SellerCompletedTransaction, CameToAgreementNeedFVFCredit, SellerEndCommunication, MutualAgreementOrNoBuyerResponse, SellerOffersRefund, SellerShippedItem, SellerComment, SellerPaymentNotReceived }
        /// <summary>
        /// Each member's value equals its day count, so casting to int gives the number of days
        /// directly.
        /// </summary>
        public enum wfDispatchTimeMax { Days_1 = 1, Days_2 = 2, Days_3 = 3, Days_4 = 4, Days_5 = 5, Days_10 = 10, Days_15 = 15, Days_20 = 20 }
        public enum wfSecondChanceDuration { Days_1 = 1, Days_3 = 3, Days_5 = 5, Days_7 = 7 }

        /// <summary>
        /// Returns false at once when the response carries no error entries. Otherwise every entry
        /// is logged, and only a Failure ack counts as an error, so a Warning ack with logged
        /// errors still counts as success.
        /// </summary>
        private static bool mbHasErrors(ClientInfo oClientInfo, AbstractResponseType oResponse)
        {
            if (oResponse.Errors == null || oResponse.Errors.Length == 0) return false;
            ToolFunctions.mLogErrors(oClientInfo, oResponse.Errors);
            return oResponse.Ack == AckCodeType.Failure;
        }

        /// <summary>Marks a sold item as paid on eBay.</summary>
        public static bool gbMarkAsPaid(ClientInfo oClientInfo, string sItemID, string sTransactionID)
        {
            // Optional value fields such as Paid are sent only when their matching Specified flag
            // is true, so PaidSpecified is needed for the paid mark to reach eBay.
            CompleteSaleRequestType oRequest = new CompleteSaleRequestType();
            oRequest.Version = Service.sVersionId;
            oRequest.ItemID = sItemID;
            oRequest.TransactionID = sTransactionID;
            oRequest.Paid = true;
            oRequest.PaidSpecified = true;
            // The result is the negation of mbHasErrors, so a call whose errors were logged with a
            // non-Failure ack still returns true.
            return !mbHasErrors(oClientInfo, Service.moGetService(oClientInfo, "CompleteSale").CompleteSale(oRequest));
        }

        /// <summary>Makes sure the sold item has its row in tdebayItems.</summary>
        public static bool mbCreateEbayItem(ClientInfo oClientInfo, string sItemID, string sTransactionID)
        {
            QueryParams oQP = new QueryParams();
            oQP.AddParamString("ItemID", sItemID);
            oQP.AddParamString("TransactionID", sTransactionID);
            // The existence check makes repeated calls harmless: a pair that already has its row
            // returns true without a second insert.
            if (DataMethods.gbDBExistsPQ(oClientInfo, "ItemID", "tdebayItems", "ItemID=@ItemID AND TransactionID=@TransactionID", oQP)) return true;
            // Succeeds only when exactly one row was inserted.
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdebayItems(ItemID,TransactionID) VALUES(@ItemID,@TransactionID)", oQP) == 1;
        }

        /// <summary>Uploads a document's picture to eBay's picture hosting and returns its URL.</summary>
        public static string gsUploadImage(ClientInfo oClientInfo, int lDocumentID)
        {
            // The auth token comes from the client's stored eBay properties, not from the service
            // client used by the typed calls.
            DynamicObject oProperties = ToolFunctions.goGetebayProperties(oClientInfo);
            string sPath = Sys.Document.DocDocumentsT.gsGetDocumentPath(oClientInfo, lDocumentID);
            HttpWebRequest oRequest = Service.moGetImageService(oClientInfo, "UploadSiteHostedPictures");
            // Token and file name are XML-encoded before they are placed in the payload.
            string sXml = "<?xml version=\"1.0\" encoding=\"utf-8\"?><UploadSiteHostedPicturesRequest xmlns=\"urn:ebay:apis:eBLBaseComponents\">" +
                          "<RequesterCredentials><eBayAuthToken>" + Sys.Xml.XmlFunctions.gsXMLEncode(oProperties.get_sProp("ebayToken", "")) + "</eBayAuthToken></RequesterCredentials>" +
                          "<PictureName>" + Sys.Xml.XmlFunctions.gsXMLEncode(Path.GetFileName(sPath)) + "</PictureName></UploadSiteHostedPicturesRequest>";
            // The body has two parts separated by the literal MIME_boundary marker: the XML
            // request first, then the picture bytes as binary. The tail written after the file
            // closes the marker with a trailing double dash.
            byte[] oHead = Encoding.UTF8.GetBytes("--MIME_boundary\r\nContent-Disposition: form-data; name=\"XML Payload\"\r\nContent-Type: text/xml;charset=utf-8\r\n\r\n" + sXml +
                          "\r\n--MIME_boundary\r\nContent-Disposition: form-data; name=\"dummy\"; filename=\"" + Path.GetFileName(sPath) + "\"\r\nContent-Transfer-Encoding: binary\r\nContent-Type: application/octet-stream\r\n\r\n");
            // The whole picture is read into memory before anything is sent.
            byte[] oFile = File.ReadAllBytes(sPath);
            byte[] oTail = Encoding.UTF8.GetBytes("\r\n--MIME_boundary--\r\n");
            // Head, file and tail must be written in this order, and the stream is disposed before
            // GetResponse is called, since HttpWebRequest sends the body only once the request
            // stream is complete.
            using (Stream oStream = oRequest.GetRequestStream())
            {
                oStream.Write(oHead, 0, oHead.Length);
                oStream.Write(oFile, 0, oFile.Length);
                oStream.Write(oTail, 0, oTail.Length);
            }
            using (StreamReader oReader = new StreamReader(oRequest.GetResponse().GetResponseStream()))
            {
                string sResponse = oReader.ReadToEnd();
                // The URL is read from the FullURL element. When it is null or empty, eBay's
                // LongMessage is added to the client errors and sURL is still returned, so callers
                // must check the result.
                string sURL = sResponse.gsGetXMLText("FullURL");
                if (string.IsNullOrEmpty(sURL)) oClientInfo.oErrors.bAdd(sResponse.gsGetXMLText("LongMessage"));
                return sURL;
            }
        }

        /// <summary>Orders sold between two times (OrderType), one page; nPages gets the page count.</summary>
        public static Collection goGetItemsSold(ClientInfo oClientInfo, ref int nPages, int nPage, int nEntriesPerPage, DateTime dtFrom, DateTime dtTo)
        {
            // Selects orders by creation time between dtFrom and dtTo, with the account as seller
            // and full detail requested.
            GetOrdersRequestType oRequest = new GetOrdersRequestType();
            oRequest.Version = Service.sVersionId;
            oRequest.DetailLevel = new DetailLevelCodeType[] { DetailLevelCodeType.ReturnAll };
            oRequest.CreateTimeFrom = dtFrom;
            oRequest.CreateTimeFromSpecified = true;
            oRequest.CreateTimeTo = dtTo;
            oRequest.CreateTimeToSpecified = true;
            oRequest.OrderRole = TradingRoleCodeType.Seller;
            oRequest.OrderRoleSpecified = true;
            oRequest.Pagination = moPagination(nPage, nEntriesPerPage);
            GetOrdersResponseType oResponse = Service.moGetService(oClientInfo, "GetOrders").GetOrders(oRequest);
            // Returns null on a Failure ack but an empty collection when eBay simply returns no
            // orders, so callers can tell the two apart.
            if (mbHasErrors(oClientInfo, oResponse)) return null;
            // nPages keeps the caller's value when the response has no pagination result.
            if (oResponse.PaginationResult != null) nPages = oResponse.PaginationResult.TotalNumberOfPages;
            Collection oItems = new Collection();
            if (oResponse.OrderArray != null)
                foreach (OrderType oOrder in oResponse.OrderArray) oItems.Add(oOrder);
            return oItems;
        }

        /// <summary>The seller's active listings (ListedItem), one page; nPages gets the page count.</summary>
        public static Collection goGetItemsActive(ClientInfo oClientInfo, ref int nPages, int nPage, int nEntriesPerPage)
        {
            GetMyeBaySellingRequestType oRequest = new GetMyeBaySellingRequestType();
            oRequest.Version = Service.sVersionId;
            oRequest.ActiveList = new ItemListCustomizationType();
            oRequest.ActiveList.Include = true;
            oRequest.ActiveList.IncludeSpecified = true;
            oRequest.ActiveList.Pagination = moPagination(nPage, nEntriesPerPage);
            GetMyeBaySellingResponseType oResponse = Service.moGetService(oClientInfo, "GetMyeBaySelling").GetMyeBaySelling(oRequest);
            if (mbHasErrors(oClientInfo, oResponse)) return null;
            Collection oItems = new Collection();
            // A missing ActiveList yields an empty collection and leaves nPages untouched.
            if (oResponse.ActiveList == null) return oItems;
            if (oResponse.ActiveList.PaginationResult != null) nPages = oResponse.ActiveList.PaginationResult.TotalNumberOfPages;
            if (oResponse.ActiveList.ItemArray != null)
                foreach (ItemType oItemType in oResponse.ActiveList.ItemArray)
                {
                    ListedItem oItem = new ListedItem();
                    // Items that fail to initialize are dropped, so a page can hold fewer entries
                    // than nEntriesPerPage.
                    if (oItem.gbInitializeItemItemType(oClientInfo, oItemType)) oItems.Add(oItem);
                }
            return oItems;
        }

        /// <summary>Releases the product reservation an ended listing still holds (tdProductPlanning rows of type 9 for its tdebayAuctions row).</summary>
        public static bool gbResetProductAvailable(ClientInfo oClientInfo, string sItemID)
        {
            QueryParams oQP = new QueryParams();
            oQP.AddParamString("ItemID", sItemID);
            // Deletes the planning rows of type 9 whose OrderPosID matches any auction row for
            // this ItemID. Any non-negative row count, including zero, counts as success, so a
            // listing with no reservation left still returns true.
            return DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdProductPlanning WHERE PlanningType=9 AND OrderPosID IN (SELECT EbayAuctionID FROM tdebayAuctions WHERE ItemID=@ItemID)", oQP) >= 0;
        }

        /// <summary>
        /// Replaces values that are not positive with defaults. For example, nPage 0 and
        /// nEntriesPerPage -5 become page 1 with 200 entries, while 3 and 50 pass through
        /// unchanged.
        /// </summary>
        private static PaginationType moPagination(int nPage, int nEntriesPerPage)
        {
            PaginationType oPagination = new PaginationType();
            oPagination.PageNumber = nPage > 0 ? nPage : 1;
            // As with Paid, the Specified flags make the page number and page size part of the
            // request.
            oPagination.PageNumberSpecified = true;
            oPagination.EntriesPerPage = nEntriesPerPage > 0 ? nEntriesPerPage : 200;
            oPagination.EntriesPerPageSpecified = true;
            return oPagination;
        }
    }
}
