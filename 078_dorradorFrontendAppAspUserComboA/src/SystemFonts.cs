/*
 * Lists the names of installed font families that offer a regular style. The names are joined with
 * ";" without a leading separator, and the same string is used for descriptions and values.
 * sParams is not used, and exceptions are logged and rethrown.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Tools;
using System.Drawing;
using dorrador.Sys.Data;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class SystemFonts : IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                FontConverter oF = new FontConverter();

                string sTmp = "";
                sDescriptions = ";";
                sValues = ";";
                foreach (FontFamily item in System.Drawing.FontFamily.Families)
                {
                    // Families with no Regular style are skipped.
                    if (item.IsStyleAvailable(FontStyle.Regular) == false)
                        continue;
                    // The separator goes only between names, giving for example "Arial;Calibri".
                    if (sTmp.bIsNotNullOrEmpty()) sTmp += ";";
                    sTmp += item.Name;
                }
                // Both outputs are overwritten with the collected names, replacing the ";" set
                // above.
                sDescriptions = sTmp;
                sValues = sTmp;
                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }
        }
    }
}
