/*
 * Finds the e-mail address an order should be sent to. The shorter overloads each fill in one
 * default and call the next longer one. The defaults are zero for the different address and
 * contact, false for the event flag, "EMail" for the column and false for bNoContact. The full
 * overload first raises a before-event with EntityID and OrderID. An address supplied by that
 * event is returned directly. Otherwise entity 3000 is resolved through MailTools, and every other
 * entity is read as a purchase order.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.MailTools;

namespace dorrador.BusinessTasks.PrintServices.OrderMailing
{
  public class OrderMailingMethods
  {

    /// <summary>
    /// The different address and contact found are discarded by this overload.
    /// </summary>
    public static string gsGetOrderReceiverEMail(ClientInfo oClientInfo, int lEntityID, int lOrderID)
    {
      int lDiffAddressID = 0;
      return gsGetOrderReceiverEMail(oClientInfo, lEntityID, lOrderID, ref lDiffAddressID); 
    }

    /// <summary>
    /// The caller cannot see whether the address came from the event.
    /// </summary>
    public static string gsGetOrderReceiverEMail(ClientInfo oClientInfo, int lEntityID, int lOrderID, ref int lDiffAddressID)
    {
      bool bEMailFromSysEvent = false;

      return gsGetOrderReceiverEMail(oClientInfo, lEntityID, lOrderID, ref lDiffAddressID, ref bEMailFromSysEvent);
    }

    public static string gsGetOrderReceiverEMail(ClientInfo oClientInfo, int lEntityID, int lOrderID, ref int lDiffAddressID,
                                                 ref bool bEMailFromSysEvent)
    {
      int lDiffContactID = 0;
      return gsGetOrderReceiverEMail(oClientInfo,lEntityID, lOrderID, ref lDiffAddressID,ref lDiffContactID,ref bEMailFromSysEvent);
    }

    public static string gsGetOrderReceiverEMail(ClientInfo oClientInfo, int lEntityID, int lOrderID, ref int lDiffAddressID,
                                                 ref int lDiffContactID, ref bool bEMailFromSysEvent)
    {
      // "EMail" is the default column passed to the sales-order lookup.
      return gsGetOrderReceiverEMail(oClientInfo, lEntityID, lOrderID, ref lDiffAddressID,
        ref lDiffContactID, ref bEMailFromSysEvent, "EMail");
    }

    public static string gsGetOrderReceiverEMail(ClientInfo oClientInfo, int lEntityID, int lOrderID, ref int lDiffAddressID,
                                                 ref int lDiffContactID, ref bool bEMailFromSysEvent, string sEmailColumn)
    {
      return gsGetOrderReceiverEMail(oClientInfo, lEntityID, lOrderID, ref lDiffAddressID,
        ref lDiffContactID, ref bEMailFromSysEvent, sEmailColumn, false);
    }
	
    /// <summary>
    /// On the purchase-order path lDiffAddressID and lDiffContactID are not written and keep the
    /// caller's values. bEMailFromSysEvent is only ever set to true, never reset to false.
    /// </summary>
    public static string gsGetOrderReceiverEMail(ClientInfo oClientInfo, int lEntityID, int lOrderID, ref int lDiffAddressID,
                                                 ref int lDiffContactID, ref bool bEMailFromSysEvent, string sEmailColumn, bool bNoContact)
    {
      string sEMail = "";
      int lAddressID;
      int lContactID = 0;
      DynamicObject oParams = new DynamicObject();
      oParams.set_Prop("EntityID", lEntityID);
      oParams.set_Prop("OrderID", lOrderID);

      // Event handlers can set EMail, DiffAddressID and DiffContactID on oParams, and these are
      // read back below.
      Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OrderMailingMethods", "GetOrderReceiverEMail", "", oParams);

      // A non-empty EMail from the event skips all database lookups, and the event's DiffAddressID
      // and DiffContactID, defaulting to 0, overwrite the ref values.
      if (oParams.get_sProp("EMail", "").bIsNotNullOrEmpty())
      {
        bEMailFromSysEvent = true;
        lDiffAddressID = oParams.get_lProp("DiffAddressID", 0);
        lDiffContactID = oParams.get_lProp("DiffContactID", 0);
        return oParams.get_sProp("EMail", "");
      }
      
      // Only 3000 goes to the sales lookup, and any other entity ID is queried against
      // tdPurchaseOrders.
      if (lEntityID == 3000)
      {
        MailTools.gbGetSalesOrderReceiverEMail(oClientInfo,
                                               lOrderID,
                                               ref lDiffAddressID,
                                               ref lDiffContactID,
                                               ref sEMail, sEmailColumn, bNoContact);

      }
      else
      {
        // This branch reads the fixed "Email" column, and sEmailColumn has no effect here.
        lAddressID = DataMethods.glGetDBValue(oClientInfo,
                                              "AddressID",
                                              "tdPurchaseOrders",
                                              "OrderID=" +
                                              lOrderID.ToString());
		// With bNoContact set, lContactID stays 0, so the address e-mail is used.
		if (!bNoContact)
          lContactID = DataMethods.glGetDBValue(oClientInfo,
                                              "ContactID",
                                              "tdPurchaseOrders",
                                              "OrderID=" +
                                              lOrderID.ToString());
        // When the order has a contact, the contact's e-mail is used even if it is empty, with no
        // fallback to the address.
        if (lContactID > 0)
          sEMail = DataMethods.gsGetDBValue(oClientInfo,
                                            "Email",
                                            "tdContacts",
                                            "ContactID=" +
                                            lContactID.ToString());
        else
          sEMail = DataMethods.gsGetDBValue(oClientInfo,
                                            "Email",
                                            "tdAddresses",
                                            "AddressID=" +
                                            lAddressID.ToString());
      }
      return sEMail;
    }

  }
}
