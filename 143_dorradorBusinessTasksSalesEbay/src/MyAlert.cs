/*
 * Represents one alert from the eBay API and moves it between three forms. gbInitializeAlertType
 * fills it from a MyMessagesAlertType response object, gsXml renders it as a <MyAlert> XML
 * fragment, and gbInit rebuilds the fields from such a node. Dates the API leaves unset keep their
 * default value, and gsXml writes a date as an empty element when it equals
 * DataTypeFunctions.dtNull.
 */
#region Using Directives

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer  ;
using dorrador.Sys.Data  ;
using dorrador.Sys.Tools ;

using System ;

using dorrador.Sys.Xml ;

#endregion

namespace dorrador.BusinessTasks.Sales.Ebay {

	public class MyAlert {
		/// <summary>
		/// gbInitializeAlertType casts the API status into this enum by number, so each value must
		/// equal the matching API member's value. An API value with no member here arrives as an
		/// unnamed number.
		/// </summary>
		public enum wfResolutionStatus {
			Unresolved = 0 ,
			ResolvedByAutoResolution = 1 ,
			ResolvedByUser = 2 
		}

		private string msAlertID                 ;
		private DateTime mdtCreationDate         ;
		private DateTime mdtExpirationDate       ;
		private string msExternalAlertID         ;
		private long mlFolderID                  ;
		private string msItemID                  ;
		private DateTime mdtLastReadDate         ;
		private string msPriority                ;
		private bool mbRead                      ;
		private DateTime mdtReceiveDate          ;
		private string msRecipientUserID         ;
		private string msSender                  ;
		private string msSubject                 ;
		private string msText                    ;
		/// <summary>
		/// Stays Unresolved (0), the enum's zero value, until an initializer assigns it.
		/// </summary>
		private wfResolutionStatus moResolutionStatus   ;
		private DateTime mdtResolutionDate              ;

		public string sAlertID {
		    get { return msAlertID ; }
		}

		public DateTime dtCreationDate {
		    get { return mdtCreationDate ; }
		}

		public DateTime dtExpirationDate {
		    get { return mdtExpirationDate ; }
		}

		public string sExternalAlertID {
		    get { return msExternalAlertID ; }
		}

		public long lFolderID {
		    get { return mlFolderID ; }
		}

		/// <summary>
		/// The only settable property; every other field changes only through gbInitializeAlertType
		/// or gbInit.
		/// </summary>
		public string sItemID {
		    get { return msItemID ; }
                    set{ msItemID = value ; }
		}

		public DateTime dtLastReadDate {
		    get { return mdtLastReadDate ; }
		}

		public string sPriority {
		    get { return msPriority ; }
		}

		public bool bRead {
		    get { return mbRead ; }
		}

		public DateTime dtReceiveDate {
		    get { return mdtReceiveDate ; }
		}

		public string sRecipientUserID {
		    get { return msRecipientUserID ; }
		}

		public string sSender {
		    get { return msSender ; }
		}

		public string sSubject {
		    get { return msSubject ; }
		}

		public string sText {
		    get { return msText ; }
		}

		public wfResolutionStatus oResolutionStatus {
		    get { return moResolutionStatus ; }
		}

		public DateTime dtResolutionDate {
		    get { return mdtResolutionDate ; }
		}

		/// <summary>
		/// Copies each value the response carries: strings when they are non-null, and dates, the
		/// read flag and the status when their Specified flag is true. Skipped fields keep their
		/// previous value, so calling this on a used instance overlays it rather than resetting it.
		/// Always returns true.
		/// </summary>
		public bool gbInitializeAlertType( MyMessagesAlertType oMyAlertType ) {
                    if( oMyAlertType.AlertID                        != null ) msAlertID	          = oMyAlertType.AlertID         ;
                    if( oMyAlertType.CreationDateSpecified )                  mdtCreationDate     = oMyAlertType.CreationDate    ;
                    if( oMyAlertType.ExpirationDateSpecified )                mdtExpirationDate   = oMyAlertType.ExpirationDate  ;
                    if( oMyAlertType.ExternalAlertID                != null ) msExternalAlertID   = oMyAlertType.ExternalAlertID ;
                    // FolderID is nested, so the Folder object must exist and flag its ID as
                    // specified. Otherwise mlFolderID stays as it was, which is 0 on a new
                    // instance.
                    if( oMyAlertType.Folder                         != null &&
			oMyAlertType.Folder.FolderIDSpecified ) mlFolderID            = oMyAlertType.Folder.FolderID ;
                    if( oMyAlertType.ItemID                         != null ) msItemID            = oMyAlertType.ItemID          ;
                    if( oMyAlertType.LastReadDateSpecified )                  mdtLastReadDate     = oMyAlertType.LastReadDate    ;
                    if( oMyAlertType.Priority                       != null ) msPriority          = oMyAlertType.Priority        ;
                    if( oMyAlertType.ReadSpecified )		              mbRead              = oMyAlertType.Read            ;
                    if( oMyAlertType.ReceiveDateSpecified )                   mdtReceiveDate      = oMyAlertType.ReceiveDate     ;
                    if( oMyAlertType.RecipientUserID                != null ) msRecipientUserID   = oMyAlertType.RecipientUserID ;
                    // The cast goes by number: an API status of 2 becomes ResolvedByUser.
                    if( oMyAlertType.ResolutionStatusSpecified )              moResolutionStatus  = (wfResolutionStatus)oMyAlertType.ResolutionStatus ;
                    if( oMyAlertType.ResolutionDateSpecified )                mdtResolutionDate   = oMyAlertType.ResolutionDate  ; 
                    // Sender, Subject and Text are copied without a null check, so a value missing
                    // from the response overwrites any earlier one with null.
                    msSender                                                                      = oMyAlertType.Sender          ;
                    msSubject                                                                     = oMyAlertType.Subject         ;
                    msText                                                                        = oMyAlertType.Text            ;
					
                    return true ;   
		}

		/// <summary>
		/// Appends elements in a fixed order to a FastString and returns its sString. Each date is
		/// written through gsCStr only when it differs from DataTypeFunctions.dtNull, and as an
		/// empty element otherwise, so every field yields an element either way. oClientInfo is
		/// used only to look up the status description.
		/// </summary>
		public string gsXml( ClientInfo oClientInfo ) {
                    FastString oXml = new FastString() ;

                    oXml.bAppend( "<MyAlert>" ) ;	
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "AlertID" , sAlertID ) ) ;
                    if( dtCreationDate != DataTypeFunctions.dtNull )	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "CreationDate" , DataTypeFunctions.gsCStr( dtCreationDate ) ) ) ;
                    else
			oXml.bAppend( ToolFunctions.msGetXmlElement( "CreationDate" , string.Empty ) ) ;
                    if( dtReceiveDate != DataTypeFunctions.dtNull )	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "ReceiveDate" , DataTypeFunctions.gsCStr( dtReceiveDate ) ) ) ;
                    else	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "ReceiveDate" , string.Empty ) ) ;
                    if( dtExpirationDate != DataTypeFunctions.dtNull )	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "ExpirationDate" , DataTypeFunctions.gsCStr( dtExpirationDate ) ) ) ;
                    else	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "ExpirationDate" , string.Empty ) ) ;
                    if( dtLastReadDate != DataTypeFunctions.dtNull )	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "LastReadDate" , DataTypeFunctions.gsCStr( dtLastReadDate ) ) ) ;
                    else	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "LastReadDate" , string.Empty ) ) ;
                    // The status is written twice: its gsCStr form under ResolutionStatus, which
                    // gbInit reads back, and a description from gsGetAlertResolutionStatusDesc
                    // under ResolutionStatusDesc, which gbInit ignores.
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "ResolutionStatus" , DataTypeFunctions.gsCStr( oResolutionStatus ) ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "ResolutionStatusDesc" , ToolFunctions.gsGetAlertResolutionStatusDesc( oClientInfo , oResolutionStatus ) ) ) ;
                    if( dtResolutionDate != DataTypeFunctions.dtNull )	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "ResolutionDate" , DataTypeFunctions.gsCStr( dtResolutionDate ) ) ) ;
                    else	
			oXml.bAppend( ToolFunctions.msGetXmlElement( "ResolutionDate" , string.Empty ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "Read" , DataTypeFunctions.gsCStr( bRead ) ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "FolderID" , DataTypeFunctions.gsCStr( lFolderID ) ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "ItemID" , sItemID ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "ExternalAlertID" , sExternalAlertID ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "Priority" , sPriority ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "RecipientUserID" , sRecipientUserID ) ) ;
                    oXml.bAppend( ToolFunctions.msGetXmlElement( "Sender" , sSender ) ) ;
                    // Subject and Text, the free-form fields, go through msGetCDataXmlElement,
                    // while every other value uses msGetXmlElement.
                    oXml.bAppend( ToolFunctions.msGetCDataXmlElement( "Subject" , sSubject ) ) ;
                    oXml.bAppend( ToolFunctions.msGetCDataXmlElement( "Text" , sText ) )   ;
                    oXml.bAppend( "</MyAlert>" ) ;	

                    return oXml.sString ;	
                }

		/// <summary>
		/// Reverses gsXml by reading each field from the child element of oNode with the same name.
		/// Unlike gbInitializeAlertType, it assigns all sixteen fields unconditionally, so no
		/// earlier state survives. Dates pass through gdtCDate, Read and FolderID through typed
		/// ToolFunctions readers, and the status through glCInt before the cast. Always returns
		/// true.
		/// </summary>
		public bool gbInit( XmlNode oNode ) {
		    mbRead            =  ToolFunctions.mbGetXmlText( oNode , "Read" )                                ;
		    // The creation date is read from CreationDate, the same element that gsXml writes,
		    // so it round-trips through gsXml output.
		    mdtCreationDate   =  DataTypeFunctions.gdtCDate( ToolFunctions.msGetXmlText( oNode , "CreationDate" ) )          ;
		    mdtExpirationDate =  DataTypeFunctions.gdtCDate( ToolFunctions.msGetXmlText( oNode , "ExpirationDate" ) )       ;
		    mdtLastReadDate   =  DataTypeFunctions.gdtCDate( ToolFunctions.msGetXmlText( oNode , "LastReadDate" ) )         ;
		    mdtReceiveDate    =  DataTypeFunctions.gdtCDate( ToolFunctions.msGetXmlText( oNode , "ReceiveDate" ) )          ;
		    mdtResolutionDate =  DataTypeFunctions.gdtCDate( ToolFunctions.msGetXmlText( oNode , "ResolutionDate" ) )       ;
		    mlFolderID        =  ToolFunctions.mlGetXmlText( oNode , "FolderID" )                            ;
		    // The status text is converted with glCInt and cast by number, so a stored 1 gives
		    // ResolvedByAutoResolution.
		    moResolutionStatus = (wfResolutionStatus)( DataTypeFunctions.glCInt( ToolFunctions.msGetXmlText( oNode , "ResolutionStatus" ) ) ) ;
                    msAlertID          =  ToolFunctions.msGetXmlText( oNode , "AlertID" )                             ;
                    msExternalAlertID  =  ToolFunctions.msGetXmlText( oNode , "ExternalAlertID" )                     ;
                    msItemID           =  ToolFunctions.msGetXmlText( oNode , "ItemID" )                              ;
                    msPriority         =  ToolFunctions.msGetXmlText( oNode , "Priority" )                            ;
                    msRecipientUserID  =  ToolFunctions.msGetXmlText( oNode , "RecipientUserID" )                     ;
                    msSender           =  ToolFunctions.msGetXmlText( oNode , "Sender" )                              ;
                    msSubject          =  ToolFunctions.msGetXmlText( oNode , "Subject" )                             ;
                    msText             =  ToolFunctions.msGetXmlText( oNode , "Text" )                                ;
		    return true ;			
		}
	}		

}
