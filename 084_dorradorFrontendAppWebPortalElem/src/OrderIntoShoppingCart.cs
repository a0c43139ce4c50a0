/*
 * Provides a button that copies the positions of the sales order named by the OrderID portal param
 * into the shopping cart. Drawing writes a form that posts this element's ID as txtWebPortalCmd;
 * the add itself happens in bExecuteCmd. That method walks the order positions and skips shipping,
 * payment and coupon products, hidden or inactive products, and products whose state is locked for
 * the web portal. Each remaining position is added through ShopFunctions.gbAddProduct.
 */
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Linq;
using System.Web.UI;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
  public class OrderIntoShoppingCart : WPElement
  {


    public override bool bDraw(FastString osHTML)
    {
      string sClass = "";
      int lOrderID;
      lOrderID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "OrderID");

      // No order in context means no button, and props are not read at all.
      if (lOrderID == 0)
        return true;

      if (!bReadProps())
        return false;


      var prop = oProps;
      string sDesc;

      sClass = prop.get_sProp("WPFormatButtonExt", "");
      if (sClass.bIsNullOrEmpty())
        sClass = prop.get_sProp("ClassButton", "");

      // The button caption is the element's ButtonText, which bOnInsertNewElement seeds for new
      // elements.
      sDesc = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "ButtonText");


      osHTML.bAppend("<form method=\"post\" action=\"\">");
      osHTML.bAppend("<input type=\"submit\" value=\"" + sDesc + "\"");


      osHTML.bAppend(" id=\"" + sElementName + "\"");

      if (sClass.bIsNotNullOrEmpty())
        osHTML.bAppend(" class=\"" + sClass + "\"");
      osHTML.bAppend(">");



      // The hidden field carries this element's ID, so the posted command names this element.
      osHTML.bAppend("<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + mlElementID.ToString() + "\" >");
      osHTML.bAppend("</form>");

      return true;
    }


    public override bool bExecuteCmd()
    {
      int lOrderID;
      bool bIgnorePosQuantity;
      FastRecordset rsPos;
      string sIDs, sTables, sWhere;

      int lProductID;
      int lVariantID;
      decimal cQuantity = decimal.One;
      if (!bReadProps())
        return false;

      bIgnorePosQuantity = oProps.get_bProp("IgnorePosQuantity", false);

      lOrderID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "OrderID");

      // Without an order there is nothing to copy, and the command reports failure.
      if (lOrderID == 0)
        return false;

      sWhere = "SOP.OrderID=" + lOrderID.ToString();
      sWhere = sWhere.gsClauseAnd("SOP.ProductID > 0");

      sIDs = "SOP.ProductID, SOPV.VariantID, SOP.Quantity, SOP.OrderPosID";
      // Variants are left-joined, so positions without a variant row are still returned.
      sTables = "tdSalesOrderPos SOP LEFT JOIN tdSalesOrderPosVariants SOPV ON Sopv.OrderPosID = SOP.OrderPosID";


      rsPos = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, sIDs, sTables, sWhere, "", "",
                                                 PublicEnums.wfEnumDataSources.wfDataSourceData);

      while (!rsPos.EOF)
      {
        lProductID = rsPos[0].lValue;
        lVariantID = rsPos[1].lValue;

        // Positions whose product is a shipment-condition, payment-condition or coupon product are
        // skipped.
        if (DataMethods.gbDBExists(moPortalInfo.oClientInfo, "ProductID", "tdSalesOrderPos", "(ProductID IN (SELECT  ShipmentCondProductID from tdShipmentConditions) OR ProductID IN (SELECT PaymentCondProductID from tdPaymentConditions ) OR ProductID IN (SELECT ProductID from tdCoupons))  and OrderPosID= " + rsPos[3].lValue.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
        {
          rsPos.MoveNext();
          continue;
        }

        // The product must exist in the webshop, must not be hidden (-1) and must not be inactive
        // (-1).
        if (!(DataMethods.gbDBExists(moPortalInfo.oClientInfo, "1", "tdProducts P INNER JOIN tdWebShopProducts WP ON WP.ProductID = P.ProductID", "P.ProductID=" + lProductID.ToString() + " AND WP.HideProduct <> -1 AND P.InActive <> -1", PublicEnums.wfEnumDataSources.wfDataSourceData)))
        {
          rsPos.MoveNext();
          continue;
        }

        if (DataMethods.gbDBExists(moPortalInfo.oClientInfo, "1", "tdProductStates S INNER JOIN tdProducts P ON P.ProductState=S.StateID", "P.ProductID=" + lProductID.ToString() + " AND S.WebPortalLock =-1", PublicEnums.wfEnumDataSources.wfDataSourceData))
        {
          rsPos.MoveNext();
          continue;
        }

        // A variant is replaced by its MainVariantID for the same product. It becomes 0 when no
        // matching variant row exists.
        if (lVariantID > 0)
          lVariantID = DataMethods.glGetDBValue(moPortalInfo.oClientInfo, "MainVariantID", "tdProductVariants", "VariantID=" + lVariantID.ToString() + " AND ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

        // With IgnorePosQuantity each product is added once, because cQuantity stays 1; otherwise
        // the order quantity is used.
        if (!bIgnorePosQuantity)
          cQuantity = rsPos[2].cValue;

        ShopFunctions.gbAddProduct(moPortalInfo, lProductID, lVariantID, cQuantity, 1);

        // Errors from each add are cleared, so every position is attempted and the command still
        // returns true.
        moPortalInfo.oClientInfo.oErrors.bClear();

        rsPos.MoveNext();
      }

      rsPos.Close();

      return true;

    }

    /// <summary>
    /// Gives a newly inserted element its default button caption.
    /// </summary>
    public override bool bOnInsertNewElement(ClientInfo oClientInfo)
    {
      EditTools.gbSetElementTextTrans(oClientInfo, mlElementID, "ButtonText", "Alles in den Warenkorb", false);
      return true;
    }



  }

}
