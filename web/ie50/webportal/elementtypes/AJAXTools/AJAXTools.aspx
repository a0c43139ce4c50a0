<%@ Page Language="C#" %>
<script runat="server">
// The portal's AJAX page, which the drawn scripts of the portal elements call
// (AJAXTools.aspx?Key=<portal name>/&ClientID=..&Cmd=..): SetFilterValue keeps a filter tree
// control's value as the visitor's portal parameter that the control draws again (Mode as the
// control's gInitFilterTreeValueCtl names it: 0 scale, 1 symbol, 2 check, 3 select, 4 catalogs,
// 5 text) and answers the container's element to reload (ReloadElementID); SearchPreview answers
// the shop's products (the data source ShopProductClause) that match SearchText, each linked to
// PageID with its ProductID; SaveToggledView keeps a toggle view's choice; DrawElement answers an
// element of PageID. Without a session, for an element of no filter container, or for an element
// (ElementID, ReloadElementID) of another portal or that the portal page hides from the visitor
// (WPPage.bElementIsAllowed), "ERROR;".
void Page_Load(object sender, EventArgs e)
{
    Response.ContentType = "text/html";
    Response.Charset = "utf-8";
    string sClientID = Request.QueryString["ClientID"] ?? Request.Form["ClientID"];
    var oClientInfo = string.IsNullOrEmpty(sClientID) ? null : dorrador.Sys.Data.ClientLogin.goGetClientInfo(sClientID, Convert.ToString(Application["AppName"]));
    if (oClientInfo == null) { mError(403); return; }
    oClientInfo.sWebPageRoot = Convert.ToString(Application["WebPageRoot"]);
    var oParams = new dorrador.Sys.Data.QueryParams("PortalName", (Request.QueryString["Key"] ?? "").TrimEnd('/'));
    var oInfo = new dorrador.FrontendApp.WebPortal.Base.PortalInfo(oClientInfo, dorrador.Sys.Data.DataMethods.glGetDBValuePQ(oClientInfo, "PortalID", "tdWPPortals", "PortalName=@PortalName", oParams), Request);
    var oPage = new dorrador.FrontendApp.WebPortal.Base.WPPage();
    bool bPage = oPage.bInit(oInfo, mlParam("PageID"));
    int lElementID = mlParam("ElementID");
    foreach (int lID in new[] { lElementID, mlParam("ReloadElementID") })
        if (lID != 0 && !oPage.bElementIsAllowed(lID)) { mError(403); return; }
    var osHTML = new dorrador.Sys.Tools.FastString();
    switch (Request["Cmd"])
    {
        case "SetFilterValue":
            int lContainerID = mlParam("FilterContainerID"), lMode = mlParam("Mode");
            string sValue = Request["Value"] ?? "", sName = "WebPortalParams_FilterElementValue_" + lContainerID + "_" + lElementID;
            var oElement = new dorrador.Sys.Data.QueryParams("ElementID", lElementID);
            oElement.AddParamInt("ContainerID", lContainerID);
            oElement.AddParamInt("PortalID", oInfo.lPortalID);
            if (lContainerID == 0 || !dorrador.Sys.Data.DataMethods.gbDBExistsPQ(oClientInfo, "ElementID", "tdWPElements",
                "ElementID=@ElementID AND PortalID=@PortalID AND (ParentElement=@ContainerID OR ParentElement IN (SELECT ElementID FROM tdWPElements WHERE ParentElement=@ContainerID))", oElement))
            { mError(400); return; }
            if (lMode == 0) sName += mlParam("IsScaleValueFrom") != 0 ? "_FROM" : "_To";
            else if (lMode == 1 || lMode == 2 || lMode == 4)
            {
                string[] asType = (dorrador.Sys.Data.DataMethods.gsGetDBValuePQ(oClientInfo, "PropertyValue", "tdWPElementProperties", "ElementID=@ElementID AND PropertyName='FilterTypeInfo'", oElement) + ";").Split(';');
                sName = "WebPortalParams_FilterTreeValue_" + (lMode == 4 ? "2000" : asType[1]) + "_" + lContainerID + "_" + mlParam("FilterGroupID") + "_" + lElementID + (lMode == 4 ? "|" + mlParam("CheckValue") : "");
                if (sValue == "0") sValue = "";
            }
            if (sValue == "") dorrador.Sys.Data.ClientValues.gbClearClientValue(oClientInfo, sName);
            else dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, sName, sValue);
            if (bPage && mlParam("ReloadElementID") != 0) oPage.bDrawElement(osHTML, mlParam("ReloadElementID"));
            break;
        case "SearchPreview":
            string sSearch = (Request["SearchText"] ?? "").Trim();
            if (sSearch == "") break;
            var oDO = new dorrador.Sys.Tools.DynamicObject();
            oDO.set_Prop("PortalInfo", oInfo);
            oDO.set_Prop("DataSourceName", "WebshopProducts");
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "DataSourceClause", "ShopProductClause", oDO);
            var frs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "TOP 10 tdProducts.ProductID,tdProducts.Name1",
                "tdProducts INNER JOIN tdWebshopProducts ON tdWebshopProducts.ProductID=tdProducts.ProductID", oDO.get_sProp("Clause", "1=2"), "", "tdProducts.Name1");
            for (; !frs.EOF; frs.MoveNext())
                osHTML.bAppend("<a href=\"" + dorrador.FrontendApp.WebPortal.Base.Links.gsGetPageLink(oInfo, mlParam("PageID"), frs[0].lValue) + "\">" + HttpUtility.HtmlEncode(frs[1].sValue) + "</a>");
            break;
        case "SaveToggledView":
            dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gbSetWebPortalParam(oInfo, "ToggledView_" + lElementID, mlParam("View"));
            break;
        case "DrawElement":
            if (bPage) oPage.bDrawElement(osHTML, lElementID);
            break;
    }
    Response.Write(osHTML.sString);
}

int mlParam(string sName)
{
    return dorrador.Sys.Tools.DataTypeFunctions.glCInt(Request[sName]);
}

void mError(int lStatus)
{
    Response.StatusCode = lStatus;
    Response.Write("ERROR;");
}
</script>