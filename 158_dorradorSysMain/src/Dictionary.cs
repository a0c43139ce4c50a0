using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Translation of the program's terms, written in its internal language (general property
    /// "InternalLanguage", "D" by default), from the rows of tsDictionary (Term, LanguageID,
    /// Category, Translation). A term without a row stays as it is.
    /// </summary>
    public class Dictionary
    {
        public static string gsTranslate(ClientInfo oClientInfo, string sTerm)
        {
            return gsTranslateUserLanguage(oClientInfo, sTerm, "", "");
        }

        public static string gsTranslate(ClientInfo oClientInfo, string sTerm, string sLanguage, string sCategory = "")
        {
            return gsTranslateUserLanguage(oClientInfo, sTerm, sLanguage, sCategory);
        }

        /// <summary>
        /// Translates into sLanguage, by default the client's language. A row of the category is
        /// taken before a row without category.
        /// </summary>
        public static string gsTranslateUserLanguage(ClientInfo oClientInfo, string sTerm, string sLanguage = "", string sCategory = "")
        {
            if (string.IsNullOrEmpty(sTerm)) return sTerm ?? "";
            if (string.IsNullOrEmpty(sLanguage)) sLanguage = oClientInfo.oClientProperties.sCurrentLanguage;
            if (string.IsNullOrEmpty(sLanguage) || sLanguage == GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "InternalLanguage", "D"))
                return sTerm;

            QueryParams oParams = new QueryParams("Term", sTerm);
            oParams.AddParam("LanguageID", sLanguage);
            oParams.AddParam("Category", sCategory ?? "");
            string sTranslation = DataMethods.gsGetDBValueCachePQ(oClientInfo, "Translation", "tsDictionary",
                "Term=@Term AND LanguageID=@LanguageID AND (Category=@Category OR Category='') ORDER BY Category DESC", oParams, "",
                Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            if (string.IsNullOrEmpty(sTranslation)) return sTerm;
            return sTranslation;
        }

        public static string gsTranslateUserLanguageCache(ClientInfo oClientInfo, string sTerm, string sLanguage)
        {
            return gsTranslateUserLanguage(oClientInfo, sTerm, sLanguage, "");
        }

        /// <summary>
        /// As gsTranslate; apostrophes of the translation stay as they are.
        /// </summary>
        public static string gsTranslateKeepApos(ClientInfo oClientInfo, string sTerm)
        {
            return gsTranslate(oClientInfo, sTerm);
        }

        /// <summary>
        /// Replaces every $Term$ placeholder of a text by the translation of Term, leaving the text
        /// around them as it is.
        /// </summary>
        public static string gsTranslatePlaceholders(ClientInfo oClientInfo, string sText)
        {
            int iPos = 0;
            while (true)
            {
                string sTerm = PlaceHolders.gsGetFirstPlaceholder(sText, iPos + 1);
                if (string.IsNullOrEmpty(sTerm)) break;
                int iAt = sText.IndexOf("$" + sTerm + "$", iPos, System.StringComparison.Ordinal);
                if (iAt < 0) break;
                string sTranslation = gsTranslate(oClientInfo, sTerm);
                sText = sText.Substring(0, iAt) + sTranslation + sText.Substring(iAt + sTerm.Length + 2);
                iPos = iAt + sTranslation.Length;
            }
            return sText;
        }

        /// <summary>
        /// The image path for the client's language: a tsDictionary row with the path as term
        /// names the language's image; without one the path stays as it is.
        /// </summary>
        public static string gsTranslateImage(ClientInfo oClientInfo, string sImage)
        {
            return gsTranslate(oClientInfo, sImage);
        }

        public static bool gbTranslateArray(ClientInfo oClientInfo, ref string[] asTerms)
        {
            for (int i = 0; i < asTerms.Length; i++)
                asTerms[i] = gsTranslate(oClientInfo, asTerms[i]);
            return true;
        }

        public static bool gbTranslateUserLanguageArray(ClientInfo oClientInfo, string[] asTerms, string sLanguage, string sCategory = "")
        {
            for (int i = 0; i < asTerms.Length; i++)
                asTerms[i] = gsTranslateUserLanguage(oClientInfo, asTerms[i], sLanguage, sCategory);
            return true;
        }

        /// <summary>
        /// The description of a table column from tsDBFieldDescriptions, translated; the column
        /// name when the column has no description.
        /// </summary>
        public static string gsGetDBFieldDescription(ClientInfo oClientInfo, string sField, string sLanguage = "", string sTable = "")
        {
            QueryParams oParams = new QueryParams("FieldName", sField);
            string sClause = "FieldName=@FieldName";
            if (!string.IsNullOrEmpty(sTable))
            {
                oParams.AddParam("TableName", sTable);
                sClause += " AND TableName=@TableName";
            }
            string sDesc = DataMethods.gsGetDBValueCachePQ(oClientInfo, "FieldDesc", "tsDBFieldDescriptions", sClause, oParams, "",
                Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            if (string.IsNullOrEmpty(sDesc)) return sField;
            return gsTranslateUserLanguage(oClientInfo, sDesc, sLanguage);
        }

        /// <summary>
        /// The name of an entity for the user, the entity named by an enum member (its name is the
        /// entity's tsEntities.EntityName): its ItemDescription, translated; the name when it has none.
        /// </summary>
        public static string wfEntityFromEntityList(ClientInfo oClientInfo, System.Enum nEntity)
        {
            string sDesc = DataMethods.gsGetDBValueCachePQ(oClientInfo, "ItemDescription", "tsEntities", "EntityName=@EntityName",
                new QueryParams("EntityName", nEntity.ToString()), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            if (string.IsNullOrEmpty(sDesc)) return nEntity.ToString();
            return gsTranslate(oClientInfo, sDesc);
        }
    }
}
