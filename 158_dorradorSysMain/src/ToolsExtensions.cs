using dorrador.Sys.Data;

namespace dorrador.Sys.Tools
{
    /// <summary>
    /// Empty-string tests as plain functions, for files that import them with "using static".
    /// </summary>
    public static class BooleanFunctions
    {
        public static bool bIsNullOrEmpty(string sValue) => string.IsNullOrEmpty(sValue);
        public static bool bIsNotNullOrEmpty(string sValue) => !string.IsNullOrEmpty(sValue);
    }
}
