/*
 * Keeps the Exchange sync state of addresses current when addresses are edited or deleted.
 * AddressBaseUpdate handles edits to "BaseAddresses". When the "chkIsMyFavorit" value differs
 * between the original and new XML, it refreshes the address row's ChangeDate and ChangeUser and
 * then sets or clears the address's Exchange deletion mark. AddressDelete reacts after a delete
 * and marks the deleted address for deletion. Both return early when no Exchange address
 * connection exists.
 */
using System;
using System.Linq;
//
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
//
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
//
using dorrador.BusinessTasks.Base.ExchangeConnector;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    #region ** AddressBaseUpdate
    public class AddressBaseUpdate : IBaseUpdate
    {
        #region - gbBaseUpdate
        /// <summary>
        /// Returns true on every path, so it never rejects the update: other edit names, no
        /// connections, a non-numeric parent ID and an unchanged flag all fall through to the final
        /// return.
        /// </summary>
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // Class to realize the BaseUpdate-Interface

            if (oUpdate.sEditName == "BaseAddresses")
            {
                // if no exchange-connections with addresses exist, exit functions
                if (!ExchangeMethods.gbHasAddressConnections(oClientInfo))
                    return true;

                int lAddressID = 0;
                // sParentID carries the address ID; a non-numeric value skips all work.
                if (DataTypeFunctions.IsNumeric(oUpdate.sParentID)) 
                {
                    lAddressID = DataTypeFunctions.glCInt(oUpdate.sParentID);

                    // The empty default means a node missing from both XML strings compares equal,
                    // so nothing happens.
                    string sOldValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chkIsMyFavorit", "");
                    string sNewValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkIsMyFavorit", "");

                    if (sNewValue != sOldValue)
                    {
                        // Refresh ChangeDate/ChangeUser to be sure that address will be synchronized with the outlook contacts
                        DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", 
                                                "ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now) +
                                                ",ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "AddressID=" + lAddressID);

                        // Only a new value of exactly "-1" clears the deletion mark. Any other
                        // changed value, including an empty one, marks the address.
                        if (sNewValue == "-1")
                            FromLocalAddressMethods.gbUnmarkForDeletingAddress(oClientInfo, lAddressID, oClientInfo.oClientProperties.sCurrentUser);
                        else
                            FromLocalAddressMethods.gbMarkForDeletingAddress(oClientInfo, lAddressID, oClientInfo.oClientProperties.sCurrentUser);
                    }
                }
            }

            return true;
        }
        #endregion
    }
    #endregion

    #region ** AddressDelete
    public sealed class AddressDelete : ISysEvents2
    {
        #region - OnInfo

        /// <summary>
        /// OnInfo and OnBefore do nothing, so only the after-delete event is handled.
        /// </summary>
        public void OnInfo(ClientInfo oClientInfo, String sPublisher, String sEventName, String sParams, Object oParam, ref String sMsg)
        {
        }
        #endregion

        #region - OnBefore
        public void OnBefore(ClientInfo oClientInfo, String sPublisher, String sEventName, String sParams, Object oParam, ref Boolean bCancel, ref String sMsg)
        {
        }
        #endregion

        #region - OnAfter
        public void OnAfter(ClientInfo oClientInfo, String sPublisher, String sEventName, String sParams, Object oParam, ref Boolean bError, ref String sMsg)
        {
            // if no exchange-connections with addresses exist, exit functions
            if (!ExchangeMethods.gbHasAddressConnections(oClientInfo))
                return ;

            // sParams carries the address ID. Unlike the update path, an empty string is passed as
            // the user.
            int lAddressID = DataTypeFunctions.glCInt(sParams);

            // Mark for deleting address from Exchange
            FromLocalAddressMethods.gbMarkForDeletingAddress(oClientInfo, lAddressID, "");
        }
        #endregion
    }
    #endregion
}
