/*
 * Validates a new attribute definition: the update's new-values XML is parsed and its root
 * checked. Attribute types other than 5 pass unchecked. Type 5 needs a field length from 1 to 255,
 * and each semicolon-separated list value must fit within it. On failure a translated message goes
 * to the client's error list and false is returned.
 */
namespace dorrador.BusinessTasks.Base.Updates.Attributes
{
    public class Attributes : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            dorrador.Sys.Xml.XmlDocument xdNew = new dorrador.Sys.Xml.XmlDocument();
            xdNew.loadXML(oUpdate.sXmlNewValues);
            return mbCheckListValues(oClientInfo, xdNew.documentElement);
        }

        private bool mbCheckListValues(
                dorrador.Sys.Data.ClientInfo oClientInfo,
                dorrador.Sys.Xml.XmlNode oRootNew)
        {
            int i;
            int iMaxLen;
            int iAttributeType;
            // The node is dereferenced directly, so cboAttributeType must exist in the XML.
            iAttributeType = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oRootNew.selectSingleNode("cboAttributeType").text);
            if (iAttributeType != 5)
            {
                return true;
            }
            iMaxLen = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oRootNew, "txtFieldLength", ""));
            // Both bounds are inclusive: 1 and 255 pass, while 0 and 256 fail.
            if (iMaxLen < 1 | iMaxLen > 255)
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine gültige Feldlänge an!"));
                return false;
            }
            string sListValue = dorrador.Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oRootNew, "DlgListValue", "");
            // With a valid length and no list values, type 5 passes.
            if (string.IsNullOrEmpty(sListValue))
            {
                return true;
            }
            string[] arrListValue = dorrador.Sys.Tools.StringFunctions.Split(sListValue, ";");
            // UBound is the last index, so every entry is checked. For example, "ab;cde" with
            // length 2 fails on "cde".
            for (i = 0; i <= dorrador.Sys.Tools.BasicFunctions.UBound(arrListValue); i++)
            {
                if (dorrador.Sys.Tools.StringFunctions.Len(arrListValue[i]) > iMaxLen)
                {
                    // Only the first entry that is too long is reported, put in place of $1.
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Eintrag '$1' ist zu lang für das Feld"), "$1", arrListValue[i], true));
                    return false;
                }
            }
            return true;
        }
    }
}
