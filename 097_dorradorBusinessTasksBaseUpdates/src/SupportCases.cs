/*
 * Saves a support case from dialog XML. It either creates a new case or loads the existing one,
 * then adds empty elements for fields present in the original values but absent from the new ones.
 * The merged XML is set on the SupportCase object, the case is saved, and its CaseID is written
 * back to the update info. The steps run in that order: gbSetXml and gbSave work on the case set
 * up by gbNew or gbLoad, and CaseID is read only after gbSave.
 */
#region

using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

#endregion
namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class SupportCases : IBaseUpdate
    {
        #region gbBaseUpdate
        public  Boolean gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            SupportCase oSupportCase = new SupportCase(); 
            Boolean blnNew = false;
            Int32 lngID = 0;
           
            // A record ID that converts to 0 marks a new case. The new record ID is then taken
            // instead and blnNew is set.
            lngID = DataTypeFunctions.glCInt(oUpdate.sRecordID);    
            if(lngID==0)
            {
                lngID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
                blnNew=true; 
            }
            
            // Store Supportcase

                     
            if(blnNew == true)
            {
                if (oSupportCase.gbNew(oClientInfo) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren des Supportfalles!"));
                    return false;
                }
            }
            else
                if (oSupportCase.gbLoad(oClientInfo, lngID) == false)
                {
                    // A failed load returns false without adding an error here, unlike the gbNew
                    // branch above.
                    return false;
                }

            String strNewValues  = XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlNewValues);
            String strOrigValues = XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlOrigValues);
            // The new values are passed twice: once to find which fields are missing, and once as
            // the XML that gets extended.
            String strAddValues = msAddEmptyFields(strOrigValues,strNewValues,strNewValues);

            if (oSupportCase.gbSetXml(oClientInfo, strAddValues) == false)
                return false;
            
            if (oSupportCase.gbSave(oClientInfo) == false)
                return false;
          
            //RecordID holen bei einem INSERT 
            oUpdate.sNewRecordID = DataTypeFunctions.gsCStr(oSupportCase.oMembers.get_sProp("CaseID", ""));
            
            return true;
        }
        #endregion
        #region msAddEmptyFields
        /// <summary>
        /// Returns sAddXml with an empty element added before &lt;/Values&gt; for each child of the
        /// original root that has no same-named child in the new root. For example, original
        /// &lt;Values&gt;&lt;A/&gt;&lt;B/&gt;&lt;/Values&gt; and new
        /// &lt;Values&gt;&lt;A&gt;1&lt;/A&gt;&lt;/Values&gt; give
        /// &lt;Values&gt;&lt;A&gt;1&lt;/A&gt;&lt;B/&gt;&lt;/Values&gt;. If either input is empty or
        /// fails to load, sAddXml is returned unchanged.
        /// </summary>
        private String msAddEmptyFields(String sOrigValues, String sNewValues, String sAddXml)
        {
            // Supportcase Felder initialisieren die leer sind
            if (sOrigValues.bIsNullOrEmpty() || sNewValues.bIsNullOrEmpty())
                return sAddXml;

            XmlDocument objXMLOrig = new XmlDocument();
            if (objXMLOrig.loadXML(sOrigValues) == false) return sAddXml;

            XmlDocument objXMLNew = new XmlDocument();
            if (objXMLNew.loadXML(sNewValues) == false) return sAddXml;

            FastString strAddXML = new FastString();
            String strName = String.Empty;

            strAddXML.bAppend(sAddXml);

            foreach (XmlNode objNode in objXMLOrig.documentElement.childNodes())
            {
                strName = objNode.nodeName;
                if (objXMLNew.documentElement.selectSingleNode(strName) == null)
                    strAddXML.bReplace("</Values>", "<" + strName + "/></Values>");
            }

            return strAddXML.sString;
        }
        #endregion
    }
}
