/*
 * Lists the template folders directly under the application path in Template\CMS. Each folder name
 * is both value and description, and the names are joined with ";" without a leading separator.
 * sParams is not used. Exceptions are logged through LogSysEvent and rethrown.
 */
using System;
using dorrador.Sys;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class CMSTemplates : IAspUserCombo
    {
        #region IUserCombo Member

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                string sPath = oClientInfo.sAppPath + @"\Template\CMS\";
                Folder oF = FileSystem.GetFolder(sPath);
                
                // The outputs are cleared, so the caller's previous contents are discarded.
                sValues = "";
                sDescriptions = "";

                if (oF != null)
                {
                    foreach (Folder oFile in oF.SubFolders)
                    {
                        // The Images folder and folders beginning with "_" are excluded from the
                        // list.
                        if (oFile.Name == "Images") continue;
                        if (StringFunctions.Left(oFile.Name, 1) == "_") continue;

                        // The separator goes only between entries; both strings are extended in
                        // step so that positions match.
                        if (sDescriptions.bIsNotNullOrEmpty())
                        {
                            sDescriptions += ";";
                            sValues += ";";

                        }

                        sValues += oFile.Name;
                        sDescriptions += oFile.Name;
                    }
                }

                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }
        }

        #endregion
    }
}
