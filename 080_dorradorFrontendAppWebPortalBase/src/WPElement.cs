using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Base
{
    /// <summary>
    /// A portal element: one row of tdWPElements, made by its type's assembly and class
    /// (tdWPElementTypes) and drawn into the page with bDraw; its settings are the rows of
    /// tdWPElementProperties.
    /// </summary>
    public abstract class WPElement
    {
        public PortalInfo moPortalInfo;
        public WPPage moPage;
        protected DynamicObject moProps = new DynamicObject();
        protected int mlElementID;
        public string sElementName = "";

        public PortalInfo oPortalInfo { get { return moPortalInfo; } }
        public DynamicObject oProps { get { return moProps; } }
        public int lElementID { get { return mlElementID; } }

        public bool bInit(PortalInfo oPortalInfo, WPPage oPage, int lElementID, string sElementName)
        {
            moPortalInfo = oPortalInfo;
            moPage = oPage;
            mlElementID = lElementID;
            this.sElementName = sElementName;
            return true;
        }

        public virtual bool bDraw(FastString osHTML)
        {
            return bDrawChildElements(osHTML);
        }

        /// <summary>Runs the element's command of a posted form before the page is drawn.</summary>
        public virtual bool bExecuteCmd()
        {
            return true;
        }

        /// <summary>Seeds texts and properties of an element just placed on a page.</summary>
        public virtual bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            return true;
        }

        public bool bReadProps()
        {
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(moPortalInfo.oClientInfo, "PropertyName,PropertyValue",
                "tdWPElementProperties", "ElementID=@ElementID", new QueryParams("ElementID", mlElementID));
            if (frs == null) return false;
            moProps = new DynamicObject();
            while (!frs.EOF)
            {
                moProps.set_Prop(frs[0].sValue, frs[1].sValue);
                frs.MoveNext();
            }
            return true;
        }

        public string gsGetShortText(string sTextName)
        {
            return Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, sTextName, false);
        }

        public bool bDrawChildElements(FastString osHTML)
        {
            return moPage.bDrawElements(osHTML, mlElementID);
        }

        public bool bDrawElement(FastString osHTML, int lElementID)
        {
            return moPage.bDrawElement(osHTML, lElementID);
        }

        public static bool gbElementIsAllowed(PortalInfo oPortalInfo, int lElementID)
        {
            return Toolfunctions.gbCheckRights(oPortalInfo, lElementID, wfEnumRecordEntityIDs.wfElement);
        }
    }
}
