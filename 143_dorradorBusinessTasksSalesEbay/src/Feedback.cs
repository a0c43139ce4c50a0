/*
 * Holds one feedback entry from the eBay trading API as a read-only snapshot.
 * gbInitializeFeedbackType copies values out of a FeedbackDetailType, and the getters expose them
 * afterwards. Feedbacks.goGetFeedback creates one instance per returned entry and calls that
 * method before adding the instance to its result collection.
 */
#region Using Directives

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer ;

using dorrador.BusinessTasks ;
using dorrador.Sys.Data ;
using dorrador.Sys.Tools ;

using System ;

#endregion

namespace dorrador.BusinessTasks.Sales.Ebay {

	public class Feedback {
		private string msItemID ;
		private string msTransactionID ;
		private string msCommentingUser ;
		private string msCommentText ;
		private DateTime mdtCommentTime ;
		private string msItemTitle ;
		private decimal mcItemPrice ;
		private string msFeedbackResponse ;
		private int mlUserScore ;
		private string msCommentType ;


		public string sItemID {
			get{ return msItemID ; }
		}

		public string sTransactionID {
			get{ return msTransactionID ; }
		}

		public string sCommentingUser {
			get{ return msCommentingUser ; }
		}

		public string sCommentText {
			get{ return msCommentText ; }
		}

		public DateTime dtCommentTime {
			get{ return mdtCommentTime ; }
		}

		public string sItemTitle {
			get{ return msItemTitle ; }
		}

		public decimal cItemPrice {
			get{ return mcItemPrice ; }
		}

		public string sFeedbackResponse {
			get{ return msFeedbackResponse ; }
		}

		public int lUserScore {
			get{ return mlUserScore ; }		
		}

		public string sCommentType {
			get{ return msCommentType ; }		
		}		

		/// <summary>
		/// Copies only the fields the response carries: reference fields are skipped when null, and
		/// value fields are skipped when their Specified flag is false. A skipped field keeps what
		/// it held before, which is the type default on a fresh instance. Price and user score go
		/// through the DataTypeFunctions converters, and the comment type is stored as its string
		/// form. There is no failure path, so it always returns true.
		/// </summary>
		public bool gbInitializeFeedbackType( FeedbackDetailType oFeedbackType ) {
			if( oFeedbackType.CommentingUser != null ) msCommentingUser = oFeedbackType.CommentingUser	; 
			if( oFeedbackType.CommentText != null ) msCommentText = oFeedbackType.CommentText  ;
			if( oFeedbackType.FeedbackResponse != null ) msFeedbackResponse = oFeedbackType.FeedbackResponse  ;			
			if( oFeedbackType.ItemID != null ) msItemID =   oFeedbackType.ItemID  ;
			if( oFeedbackType.TransactionID != null ) msTransactionID = oFeedbackType.TransactionID	;
			if( oFeedbackType.ItemTitle != null ) msItemTitle = oFeedbackType.ItemTitle ;
			if( oFeedbackType.CommentTimeSpecified ) mdtCommentTime = oFeedbackType.CommentTime ;
			if( oFeedbackType.ItemPrice != null ) mcItemPrice = DataTypeFunctions.gcCCur( oFeedbackType.ItemPrice.Value )	;
			if( oFeedbackType.CommentingUserScoreSpecified ) mlUserScore = DataTypeFunctions.glCInt( oFeedbackType.CommentingUserScore ) ;
			if( oFeedbackType.CommentTypeSpecified ) msCommentType = oFeedbackType.CommentType.ToString();
		return true ;
		}

	}
}
