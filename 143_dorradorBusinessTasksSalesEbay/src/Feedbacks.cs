/*
 * Wraps three eBay trading API calls about feedback: reading a page of feedback, leaving feedback
 * for a sale, and replying to feedback. Each method fills a request with the shared version and
 * error language, then gets the service from Service.moGetService by call name. Any entry in the
 * response's Errors array counts as failure after it is passed to ToolFunctions.mLogErrors.
 * Exceptions are written to the client's system event log and error list and turned into a null or
 * false result, so callers check the return value instead of catching.
 */
#region Using Directives

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer ;

using dorrador.BusinessTasks ;

using dorrador.Sys.Data ;
using dorrador.Sys.Tools ;

using System ;

#endregion

namespace dorrador.BusinessTasks.Sales.Ebay {

	public class Feedbacks {
		/// <summary>
		/// gbLeaveFeedback casts these members straight to CommentTypeCodeType by number. Each
		/// value must therefore equal the matching member of that API enum, and renumbering here
		/// changes the comment type that is sent.
		/// </summary>
		public enum wfFeedbackCommentType {
			Positive = 0,
			Neutral = 1,
			Negative = 2,
			Withdrawn = 3,
			IndependentlyWithdrawn = 4,
			None = -1
		}

		/// <summary>
		/// Returns null on any API error entry or exception, and otherwise a collection that may be
		/// empty, so an empty result means no feedback rather than failure. lTotalRecordCount is
		/// overwritten only when the response has a detail array and reports its total; otherwise
		/// the caller's value is left as passed.
		/// </summary>
		public static Collection goGetFeedback( ClientInfo oClientInfo ,
                                                    ref int lTotalRecordCount ,
                                                    int lPage    ,
                                                    int lPageCount               ) {

			Collection oItems = new Collection()                 ;
			GetFeedbackRequestType oApiRequest = new GetFeedbackRequestType();
			oApiRequest.Version = Service.sVersionId;

			oApiRequest.ErrorLanguage = ToolFunctions.msGetErrorLanguage( oClientInfo );

			oApiRequest.Pagination  = new PaginationType();
			oApiRequest.Pagination.PageNumber = lPage      ;
			oApiRequest.Pagination.PageNumberSpecified = true;
			oApiRequest.Pagination.EntriesPerPage = lPageCount;
			oApiRequest.Pagination.EntriesPerPageSpecified = true;

			// ReturnAll requests every field of each entry, which gbInitializeFeedbackType then
			// copies one by one.
			oApiRequest.DetailLevel = new DetailLevelCodeType[1] ;
			oApiRequest.DetailLevel[0] =  DetailLevelCodeType.ReturnAll  ;
			
			
			try{

			eBayAPIInterfaceService oService = Service.moGetService( oClientInfo , "GetFeedback" );
			GetFeedbackResponseType oResponse = oService.GetFeedback( oApiRequest );

			// Both checks are needed because the array can be absent or empty; only a non-empty
			// array counts as failure.
			if( oResponse.Errors != null ) {
                            if( oResponse.Errors.Length > 0  ) {
				ToolFunctions.mLogErrors( oClientInfo ,
							oResponse.Errors )     ;  
				return null ;
                            }
			}

			if( oResponse.FeedbackDetailArray != null )  
			{ 
				if( oResponse.FeedbackDetailItemTotalSpecified )  lTotalRecordCount =  oResponse.FeedbackDetailItemTotal ;
				foreach( FeedbackDetailType oFeedbackType in oResponse.FeedbackDetailArray ){
					Feedback oFeedback = new Feedback() ;
					oFeedback.gbInitializeFeedbackType( oFeedbackType );
					oItems.Add( oFeedback );
				}
			}
			return oItems ;
                } catch ( Exception ex ) {
				oClientInfo.LogSysEvent( ex.Message ) ;
				oClientInfo.oErrors.bAdd( ex.Message );
				return null  ;
                        }
		}

		/// <summary>
		/// Leaves feedback through CompleteSale and returns true once the API reports no errors,
		/// whether or not the local record is updated afterwards. sTransactionID may be replaced
		/// first, and the replaced value is used both in the request and in the local UPDATE.
		/// </summary>
		public static bool gbLeaveFeedback(
					ClientInfo oClientInfo                      ,
					string sItemID                              , 
					string sTransactionID                       , 
					string sComment                             ,
					wfFeedbackCommentType oCommentType          , 
					string sTargetUser)    {

                    // When DataMethods.gbDBExists finds this ItemID in tdebaySecondChances, the
                    // transaction ID is forced to "0". This must run before the request is built,
                    // because the request copies sTransactionID.
                    if( DataMethods.gbDBExists( oClientInfo                   , 
                                    "OriginalItemID"              , 
                                    "tdebaySecondChances"         , 
                                    "ItemID=" + DataTools.gsStr2Sql( sItemID ) , 
                                    PublicEnums.wfEnumDataSources.wfDataSourceData) ) 
                        sTransactionID = "0"  ; // gemäss dok.

                    CompleteSaleRequestType oApiRequest          = new CompleteSaleRequestType() ;
                    oApiRequest.Version                          = Service.sVersionId            ;
                    oApiRequest.ErrorLanguage                    = ToolFunctions.msGetErrorLanguage( oClientInfo );
                    oApiRequest.ItemID                           = sItemID                       ;
                    oApiRequest.TransactionID                    = sTransactionID                ;
                    oApiRequest.FeedbackInfo                     = new FeedbackInfoType()        ;
                    oApiRequest.FeedbackInfo.CommentText         = sComment                      ;
                    oApiRequest.FeedbackInfo.TargetUser          = sTargetUser                   ;
                    // The cast goes by numeric value, so Negative (2) is sent as the
                    // CommentTypeCodeType member whose value is 2. CommentTypeSpecified must be
                    // true or the serializer leaves the type out.
                    oApiRequest.FeedbackInfo.CommentType         = (CommentTypeCodeType)oCommentType ;
                    oApiRequest.FeedbackInfo.CommentTypeSpecified   = true  ;

                    try{

                    eBayAPIInterfaceService oService = Service.moGetService( oClientInfo , "CompleteSale" );
                    CompleteSaleResponseType oResponse = oService.CompleteSale( oApiRequest );

                    if( oResponse.Errors != null ) {
                            if( oResponse.Errors.Length > 0  ) {
                                ToolFunctions.mLogErrors( oClientInfo ,
                                        oResponse.Errors )     ;  
				return false ;
                            }
                    }
                    // The local flag is written only when Items.mbCreateEbayItem returns true. $01
                    // and $02 are replaced in turn with the gsStr2Sql form of the item and
                    // transaction IDs, and the statement's outcome does not change the return
                    // value.
                    if( Items.mbCreateEbayItem( oClientInfo , sItemID , sTransactionID ) ){
                        string sSQL = "UPDATE tdebayItems SET SendFeedback=-1 WHERE ItemID=$01 AND TransactionID=$02" ;
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace( sSQL , "$01" , dorrador.Sys.Data.DataTools.gsStr2Sql(  sItemID ) , true ) ;
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace( sSQL , "$02" , dorrador.Sys.Data.DataTools.gsStr2Sql(  sTransactionID) , true ) ;
                        DataMethods2.glDBExecute( oClientInfo , sSQL ) ;

                    }
                    return true ;	

                    } catch ( Exception ex ) {
			oClientInfo.LogSysEvent( ex.Message ) ;
			oClientInfo.oErrors.bAdd( ex.Message );
                        return false  ;
                    }
		}

        /// <summary>
        /// Sends a Reply-type response text for an item and transaction, addressed to sTargetUser.
        /// Returns false on any API error entry or exception and true otherwise, with no local
        /// database change.
        /// </summary>
        public static bool gbRespondToFeedback( ClientInfo oClientInfo , 
                                                    string sItemID         , 
                                                    string sTransactionID  ,
                                                    string sText           , 
                                                    string sTargetUser       )  {
			RespondToFeedbackRequestType oApiRequest = new RespondToFeedbackRequestType()        ;
			oApiRequest.Version = Service.sVersionId;
			oApiRequest.ErrorLanguage = ToolFunctions.msGetErrorLanguage( oClientInfo );
			oApiRequest.ItemID = sItemID                        ;
			oApiRequest.TransactionID = sTransactionID          ;
			oApiRequest.ResponseType = FeedbackResponseCodeType.Reply ;
			oApiRequest.ResponseTypeSpecified = true;
			oApiRequest.TargetUserID = sTargetUser              ;
			oApiRequest.ResponseText = sText ;			

			try{

			eBayAPIInterfaceService oService = Service.moGetService( oClientInfo , "RespondToFeedback" );
			RespondToFeedbackResponseType oResponse = oService.RespondToFeedback( oApiRequest );

			if( oResponse.Errors != null ) {
                            if( oResponse.Errors.Length > 0  ) {
				ToolFunctions.mLogErrors( oClientInfo ,
							oResponse.Errors )     ;  
				return false ;
                            }
			}
	
			return true ;	

                } catch ( Exception ex ) {
			oClientInfo.LogSysEvent( ex.Message ) ;
			oClientInfo.oErrors.bAdd( ex.Message )  ;
                        return false  ;
                    }

		}

	}
}
