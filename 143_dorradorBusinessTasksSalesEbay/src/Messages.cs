/*
 * Wraps eBay's GetMyMessages, ReviseMyMessages and DeleteMyMessages calls so that member messages,
 * alerts and message folders can be read, marked, flagged and deleted. Each static method builds a
 * request stamped with Service.sVersionId and the client's error language, gets a proxy from
 * Service.moGetService named after the call, sends the request, and turns the response into
 * MyMessage, MyAlert or MyMessageFolder objects or a bool. Fetch methods return null, and the
 * revise and delete methods return false, when the response carries errors (logged through
 * ToolFunctions.mLogErrors) or when an exception is thrown (logged as a system event and added to
 * oClientInfo.oErrors). The methods share no state, so they can be called in any order.
 */
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    /// <summary>
    /// Provides functionality for handling eBay messages and alerts using the eBay API.
    /// </summary>
    /// <remarks>The <c>Messages</c> class includes methods to retrieve, manage, and interact with eBay
    /// member-to-member messages and system alerts. It supports operations such as fetching messages by ID or date
    /// range, retrieving message folders, marking messages and alerts as read, flagging messages, and deleting messages
    /// or alerts. All methods require a valid <c>ClientInfo</c> object for API interaction and logging. Error handling
    /// is performed by logging errors to the client info and returning appropriate values when API calls fail.</remarks>
    public class Messages
    {
        #region eBay Messages

        /// <summary>
        /// Fetches the full content of a message and returns it as a MyMessage built from only the
        /// first message in the response. If the response has no Messages array, an uninitialised
        /// MyMessage is returned rather than null, so a null result means only an error or an
        /// exception.
        /// </summary>
        public static MyMessage goGetMyMessage(ClientInfo oClientInfo, string sMessageID)
        {
            MyMessage oMyMessage = new MyMessage();
            GetMyMessagesRequestType request = new GetMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo); 
            // A semicolon-separated string becomes several IDs, for example "A;B" becomes
            // ["A","B"]. Both are requested, but only the first returned message is kept below.
            request.MessageIDs = StringFunctions.Split(sMessageID, ";");
            request.DetailLevel = new DetailLevelCodeType[ 1 ];
            // ReturnMessages asks for the message content, whereas the date-range query only asks
            // for headers.
            request.DetailLevel[ 0 ] = DetailLevelCodeType.ReturnMessages;  //die Rerurn Erfassungsdaten

            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "GetMyMessages");
                GetMyMessagesResponseType response = service.GetMyMessages(request);

                // Any entry in Errors counts as a failure, even if Messages was also filled in.
                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return null;
                }

                // A null array leaves the empty MyMessage in place. An empty but non-null array
                // makes the [0] index throw, which the catch below turns into a null result.
                if (response.Messages != null)
                    oMyMessage.gbInitializeMessageType(response.Messages[0]);

                return oMyMessage;
            }
            catch (Exception e)
            {
                // Exceptions from creating the proxy or from the call itself are recorded twice,
                // as a system event and in the client's error list, before null is returned.
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return null;
            }
        }


        /// <summary>
        /// Creates a WS query for retrieving eBay messages
        /// (ALL message headers in the period specified, see http://developer.ebay.com/DevZone/XML/docs/Reference/eBay/GetMyMessages.html)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtStartTime"></param>
        /// <param name="dtEndTime"></param>
        /// <returns>Message an Alerts </returns>
        public static Collection goGetMyMessages(ClientInfo oClientInfo, DateTime dtStartTime, DateTime dtEndTime)
        {
            // -1 is the sentinel that the overload below reads as "no folder filter", so this
            // lists every folder in the date range.
            return goGetMyMessages(oClientInfo, -1, dtStartTime, dtEndTime);
        }
        /// <summary>
        /// Lists message and alert headers, optionally limited to a time window and a folder. A
        /// bound equal to DataTypeFunctions.dtNull, or a folder of -1, is left out of the request.
        /// For example, folder -1, start dtNull and end X send only EndTime.
        /// </summary>
        public static Collection goGetMyMessages(ClientInfo oClientInfo, long lFolderID, DateTime dtStartTime, DateTime dtEndTime)
        {
            Collection oMessages = new Collection();
            GetMyMessagesRequestType request = new GetMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);
            if(dtStartTime != DataTypeFunctions.dtNull)
            {
                request.StartTime = dtStartTime;
                // The Specified flags are required because the XML serializer omits value-type
                // fields whose Specified flag is false. Setting StartTime alone would have no
                // effect.
                request.StartTimeSpecified = true;
            }
            if (dtEndTime != DataTypeFunctions.dtNull)
            {
                request.EndTime = dtEndTime;
                request.EndTimeSpecified = true;
            }
            if (lFolderID != -1)
            {
                request.FolderID = lFolderID;
                request.FolderIDSpecified = true;
            }
            request.DetailLevel = new DetailLevelCodeType[ 1 ];
            // Only headers are requested, so the MyMessage objects built below carry header data.
            // Use goGetMyMessage to load a message's full content.
            request.DetailLevel[ 0 ] = DetailLevelCodeType.ReturnHeaders; 

            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "GetMyMessages");
                GetMyMessagesResponseType response = service.GetMyMessages(request);

                if( response.Errors != null && response.Errors.Length > 0 )
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return null;
                }

                // All messages are added before all alerts, so the returned collection mixes
                // MyMessage and MyAlert objects. Callers must check each item's type.
                if (response.Messages != null)
                {
                    foreach(MyMessagesMessageType msg in response.Messages)
                    {
                        MyMessage m = new MyMessage();
                        m.gbInitializeMessageType(msg);
                        oMessages.Add(m);
                    }
                }
                if (response.Alerts != null)
                {
                    foreach (MyMessagesAlertType msg in response.Alerts)
                    {
                        MyAlert m = new MyAlert();
                        m.gbInitializeAlertType(msg);
                        oMessages.Add(m);
                    }
                }

                return oMessages;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return null;
            }
        }


        /// <summary>
        /// Reads the per-folder summary rather than individual messages and returns one
        /// MyMessageFolder for each folder that has a name.
        /// </summary>
        public static Collection goGetMyMessageFolders(ClientInfo oClientInfo)
        {
            Collection oFolders = new Collection();

            GetMyMessagesRequestType request = new GetMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo); 
            request.DetailLevel = new DetailLevelCodeType[ 1 ];
            // ReturnSummary makes the response fill Summary instead of Messages or Alerts.
            request.DetailLevel[0] = DetailLevelCodeType.ReturnSummary; 

            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "GetMyMessages");

                GetMyMessagesResponseType response = service.GetMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return null;
                }

                // A null FolderSummary yields an empty collection rather than null, so null still
                // signals only a failed call.
                if (response.Summary.FolderSummary != null)
                {
                    foreach (MyMessagesFolderSummaryType f in response.Summary.FolderSummary)
                    {
                        MyMessageFolder folder = new MyMessageFolder();
                        folder.gbInitializeFolderSummaryType(f);
                        // Summaries whose initialised folder has a null or empty name are dropped
                        // from the result.
                        if(!string.IsNullOrEmpty(folder.sFolderName))
                            oFolders.Add(folder);
                    }
                }

                return oFolders;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return null;
            }
        }


        /// <summary>
        /// Marks the messages as read or unread
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sMessageIDs">Array of messages to mark</param>
        /// <returns>True on success, otherwise false</returns>
        public static bool gbMarkMyMessagesAsRead(ClientInfo oClientInfo, string[] sMessageIDs, bool bRead)
        {
            // Sets the read state of the given messages in one ReviseMyMessages call. True only
            // means the response carried no Errors entries.
            ReviseMyMessagesRequestType request = new ReviseMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo); 
            request.MessageIDs = sMessageIDs;
            request.Read = bRead;
            // ReadSpecified is set unconditionally so that bRead = false is actually sent
            // (Read=false, marking the messages unread) instead of being omitted by the
            // serializer.
            request.ReadSpecified = true;

            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "ReviseMyMessages");

                ReviseMyMessagesResponseType response = service.ReviseMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }


        /// <summary>
        /// Flags or unflags the messages
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sMessageIDs">Array of messages to flag or unflag</param>
        /// <returns>True on success, otherwise false</returns>
        public static bool gbFlagMyMessages(ClientInfo oClientInfo, string[] sMessageIDs, bool bFlagged)
        {
            // Same request shape as gbMarkMyMessagesAsRead, but it changes the Flagged state
            // instead of the read state.
            ReviseMyMessagesRequestType request = new ReviseMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo); 
            request.MessageIDs = sMessageIDs;
            request.Flagged = bFlagged;
            // FlaggedSpecified is set so that bFlagged = false reaches the service and removes the
            // flag, instead of being dropped as an unset value.
            request.FlaggedSpecified = true;

            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "ReviseMyMessages");

                ReviseMyMessagesResponseType response = service.ReviseMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }


        /// <summary>
        /// Deletes eBay Messages. If there are any Alerts in the array they will be ignored.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sMessageIDs">Array of eBay Messages to be deleted</param>
        /// <returns>True on success, otherwise false</returns>
        public static bool gbDeleteMyMessages(ClientInfo oClientInfo, string[] sMessageIDs)
        {
            // Only MessageIDs is filled in, so the request carries no alert IDs. True is returned
            // whenever the response has no Errors entries.
            DeleteMyMessagesRequestType request = new DeleteMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo); 
            request.MessageIDs = sMessageIDs;
            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "DeleteMyMessages");

                DeleteMyMessagesResponseType response = service.DeleteMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }

        #endregion



        #region eBay Alerts

        /// <summary>
        /// Marks the alert as read
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sAlertIDs">Array of alerts to mark as read</param>
        /// <returns>True on success, otherwise false</returns>
        public static bool gbMarkMyAlertsAsRead(ClientInfo oClientInfo, string[] sAlertIDs)
        {
            // Unlike the message variant, read is fixed to true here, so no method in this class
            // marks an alert as unread.
            ReviseMyMessagesRequestType request = new ReviseMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo); 
            request.AlertIDs = sAlertIDs;
            request.Read = true;
            // Without ReadSpecified the serializer would omit Read and the request would change
            // nothing.
            request.ReadSpecified = true;
            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "ReviseMyMessages");

                ReviseMyMessagesResponseType response = service.ReviseMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }


        /// <summary>
        /// Deletes eBay Alerts. If there are any Messages in the array they will be ignored.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sAlertIDs">Array of eBay Alerts to be deleted</param>
        /// <returns>True on success, otherwise false</returns>
        public static bool gbDeleteMyAlerts(ClientInfo oClientInfo, string[] sAlertIDs)
        {
            // Mirrors gbDeleteMyMessages but fills only AlertIDs, through the same
            // DeleteMyMessages call.
            DeleteMyMessagesRequestType request = new DeleteMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);
            request.AlertIDs = sAlertIDs;
            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "DeleteMyMessages");

                DeleteMyMessagesResponseType response = service.DeleteMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Mirrors goGetMyMessage for alerts. The semicolon-separated IDs go into AlertIDs, and
        /// only the first returned alert is used.
        /// </summary>
        public static MyAlert goGetMyAlert(ClientInfo oClientInfo, string sAlertID)
        {
            MyAlert oMyAlert = new MyAlert();
            GetMyMessagesRequestType request = new GetMyMessagesRequestType();
            request.Version = Service.sVersionId;
            request.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);
            request.AlertIDs = StringFunctions.Split(sAlertID, ";");
            request.DetailLevel = new DetailLevelCodeType[1];
            // The same ReturnMessages detail level as the single-message fetch, so the alert's
            // content is returned and not just its header.
            request.DetailLevel[0] = DetailLevelCodeType.ReturnMessages;  //die Rerurn Erfassungsdaten

            try
            {
                eBayAPIInterfaceService service = Service.moGetService(oClientInfo, "GetMyMessages");
                GetMyMessagesResponseType response = service.GetMyMessages(request);

                if (response.Errors != null && response.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, response.Errors);
                    return null;
                }

                // A null Alerts array returns an uninitialised MyAlert. An empty array throws on
                // [0] and ends in the catch, which returns null.
                if (response.Alerts != null)
                    oMyAlert.gbInitializeAlertType(response.Alerts[0]);

                return oMyAlert;
            }
            catch (Exception e)
            {
                // As in the other methods, the exception text goes both to the system event log
                // and to the client's error collection.
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return null;
            }
        }
        #endregion
    }
}
