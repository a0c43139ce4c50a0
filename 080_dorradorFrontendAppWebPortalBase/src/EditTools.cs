/*
 * Writes and reads the properties and texts of portal elements. Each setter replaces a row by
 * deleting the rows matching its key and inserting the new value, binding one parameter set to
 * both statements. Texts carry a language; the empty language marks a text that gsGetElementText
 * returns for any language without a text of its own, and gbSetElementTextTrans writes under it.
 */
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.BaseUpdates
{
    /// <summary>Writes the properties and texts of portal elements (tdWPElementProperties, tdWPElementTexts).</summary>
    public class EditTools
    {
        public static bool gbSetElementPropertyValue(ClientInfo oClientInfo, int lElementID, string sPropertyName, string sValue)
        {
            var oParams = new QueryParams("ElementID", lElementID);
            oParams.AddParamString("PropertyName", sPropertyName);
            oParams.AddParamString("PropertyValue", sValue);
            // The delete binds only ElementID and PropertyName, so any earlier value of that
            // property goes before the insert.
            DataMethods2.glDBDeletePQ(oClientInfo, "tdWPElementProperties", "ElementID=@ElementID AND PropertyName=@PropertyName", oParams);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPElementProperties(ElementID,PropertyName,PropertyValue) VALUES (@ElementID,@PropertyName,@PropertyValue)", oParams);
            return true;
        }

        public static bool gbSetElementText(ClientInfo oClientInfo, int lElementID, string sTextName, string sText, string sLanguage)
        {
            var oParams = new QueryParams("ElementID", lElementID);
            oParams.AddParamString("TextName", sTextName);
            oParams.AddParamString("Language", sLanguage);
            oParams.AddParamString("TextValue", sText);
            // The key includes the language, so texts of other languages stay.
            DataMethods2.glDBDeletePQ(oClientInfo, "tdWPElementTexts", "ElementID=@ElementID AND TextName=@TextName AND Language=@Language", oParams);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPElementTexts(ElementID,TextName,Language,TextValue) VALUES (@ElementID,@TextName,@Language,@TextValue)", oParams);
            return true;
        }

        /// <summary>Sets an element's text for all languages, translated into the user's language when asked.</summary>
        public static bool gbSetElementTextTrans(ClientInfo oClientInfo, int lElementID, string sTextName, string sText, bool bTranslate = false)
        {
            // Translation happens before storing, so the one language-neutral row holds the
            // translated text.
            if (bTranslate) sText = dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(oClientInfo, sText);
            return gbSetElementText(oClientInfo, lElementID, sTextName, sText, "");
        }

        public static string gsGetElementText(ClientInfo oClientInfo, int lElementID, string sTextName, string sLanguage, bool bEdit = false)
        {
            var oParams = new QueryParams("ElementID", lElementID);
            oParams.AddParamString("TextName", sTextName);
            oParams.AddParamString("Language", sLanguage);
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TextValue", "tdWPElementTexts",
                "ElementID=@ElementID AND TextName=@TextName AND (Language=@Language OR Language='')", oParams, "", "Language DESC");
            // A text found in neither language gives an empty string.
            if (frs == null || frs.EOF) return "";
            return frs[0].sValue;
        }
    }
}
