/*
 * Each member forwards to one static helper with its arguments unchanged, apart from InStr, which
 * adds a fixed first argument, and get_cProp, which reads the DynamicObject indexer. The extension
 * form lets C# callers call the helpers on the value itself.
 */
using dorrador.Sys.Data;

namespace dorrador.Sys.Tools
{
    // An assembly of its own that only the C# parts reference: Visual Basic would bind its callers'
    // unqualified glCInt(x) inside a class to these extensions on Me.
    /// <summary>
    /// The conversion, string and XML helpers of DataTypeFunctions, StringFunctions, DataTools and XmlFunctions in the
    /// extension form the C# parts call them in (sValue.gsStr2Sql(), vntValue.glCInt() ...).
    /// </summary>
    public static class ToolsExtensions
    {
        public static string gsStr2Sql(this string sValue) => DataTools.gsStr2Sql(sValue);
        /// <summary>
        /// Declared on object, so it applies to any value, such as a field value or an object
        /// parameter, not only to strings.
        /// </summary>
        public static int glCInt(this object vntValue) => DataTypeFunctions.glCInt(vntValue);
        public static string gsCStr(this object vntValue) => DataTypeFunctions.gsCStr(vntValue);
        public static decimal gcCCur(this object vntValue) => DataTypeFunctions.gcCCur(vntValue);
        public static bool gbCBool(this object vntValue) => DataTypeFunctions.gbCBool(vntValue);
        /// <summary>
        /// Left, Mid, Len, LCase and UCase use the StringFunctions names, which System.String has
        /// no instance members for, so C# binds these calls to the extensions.
        /// </summary>
        public static string Left(this string sValue, int lLen) => StringFunctions.Left(sValue, lLen);
        public static string Mid(this string sValue, int lStart) => StringFunctions.Mid(sValue, lStart);
        public static string Mid(this string sValue, int lStart, int lLen) => StringFunctions.Mid(sValue, lStart, lLen);
        /// <summary>
        /// string.Replace has no overload whose third argument is a bool, so calls passing
        /// bBinaryMode reach this extension, while a two-argument Replace still binds to the
        /// instance method.
        /// </summary>
        public static string Replace(this string sValue, string sFind, string sReplace, bool bBinaryMode) => StringFunctions.Replace(sValue, sFind, sReplace, bBinaryMode);
        public static string Replace(this string sValue, string sFind, int lReplace, bool bBinaryMode) => StringFunctions.Replace(sValue, sFind, lReplace, bBinaryMode);
        public static int Len(this string sValue) => StringFunctions.Len(sValue);
        public static string LCase(this string sValue) => StringFunctions.LCase(sValue);
        public static string UCase(this string sValue) => StringFunctions.UCase(sValue);
        /// <summary>
        /// The fixed -1 always goes in as the helper's first argument, so callers cannot choose it
        /// through this form.
        /// </summary>
        public static int InStr(this string sValue, string sFind) => StringFunctions.InStr(-1, sValue, sFind);
        public static string gsFormatNumber(this decimal cValue, int lDecimals = 0) => DataTypeFunctions.gsFormatNumber(cValue, lDecimals);
        public static string Format(this decimal cValue, string sFormat) => StringFunctions.Format(cValue, sFormat);
        public static string Str(this double dValue) => DataTypeFunctions.Str(dValue);
        /// <summary>
        /// IsDate and gbDate are the same call under two names.
        /// </summary>
        public static bool IsDate(this string sValue) => DataTypeFunctions.gbDate(sValue);
        public static bool gbDate(this string sValue) => DataTypeFunctions.gbDate(sValue);
        public static System.DateTime gdtCDate(this object vntValue) => DataTypeFunctions.gdtCDate(vntValue);
        public static string gsDate2Sql(this object vntDate) => DataTools.gsDate2Sql(vntDate);
        public static string gsDateTime2Sql(this object vntDateTime) => DataTools.gsDateTime2Sql(vntDateTime);
        public static bool IsNumeric(this string sValue) => DataTypeFunctions.IsNumeric(sValue);
        /// <summary>
        /// Unlike IsNull in ClientInfoExtensions, this is true only for DBNull.Value and false for
        /// a null reference.
        /// </summary>
        public static bool IsDBNull(this object vntValue) => System.Convert.IsDBNull(vntValue);
        // DynamicObject.cProp is the default member, an indexer to C#: the callers' get_cProp form.
        public static decimal get_cProp(this DynamicObject oObject, string sProperty, decimal cDefault = 0, bool bCheckType = false) => oObject[sProperty, cDefault, bCheckType];
        /// <summary>
        /// The XML helpers are named with their full namespace, as this file imports only
        /// dorrador.Sys.Data besides its own namespace.
        /// </summary>
        public static string gsGetXMLText(this string sXml, string sElement, string sDefault = "") => dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sXml, sElement, sDefault);
        public static string gsGetXMLSubNodeText(this dorrador.Sys.Xml.XmlNode oXmlNode, string sElement, string sDefault = "") => dorrador.Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oXmlNode, sElement, sDefault);
    }
}
