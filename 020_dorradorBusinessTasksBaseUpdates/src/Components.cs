/*
 * Saves a component from dialog values: a new Component is initialised, the converted dialog XML
 * is loaded, its DlgParams node fills the component, and the component is saved. On success the
 * caller is asked to reload and, for a new record, receives the ProductID as the new record ID;
 * any failure returns false.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using System;
using dorrador.Sys.Main;
namespace dorrador.BusinessTasks.Base.Updates.Components
{
    public class Components : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            try
            {
                var oComponent = new Component();
                if (!oComponent.gbNew(oClientInfo))
                    return false;

                var oXmlDoc = new XmlDocument();
                // When the converted XML fails to load, no error is added and the method falls
                // through to return false.
                if (oXmlDoc.loadXML(XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlNewValues)))
                {
                    // update values in XML
                    var oXml = oXmlDoc.selectSingleNode("//DlgParams");
                    if (oXml != null)
                    {
                        if (!oComponent.gbInitFromXML(oClientInfo, oXml.xml))
                            return false;
                        if (oComponent.gbSave(oClientInfo, false))
                        {
                            // An empty incoming record ID marks an insert, so the saved ProductID
                            // is handed back as the new ID.
                            if (oUpdate.sRecordID.bIsNullOrEmpty())
                                oUpdate.sNewRecordID = oComponent.oMember.get_sProp( "ProductID","");

                            oUpdate.bReload = true;
                            return true;
                        }
                    }
                    else
                        oClientInfo.oErrors.bAdd(0, "gbBaseUpdate->Component:No XML Data:" + oXmlDoc.xml);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(0, "gbBaseUpdate->Component:" + ex.Message);
            }
            return false;
        }
    }
}
