/*
 * Lists the SiteGroups subfolders of the CMS template named by sParams, located under the
 * application path in Template\CMS. Before the folder is opened, bIsInsideFolder checks that the
 * combined path still lies within the Template\CMS base. If it does not, nothing is read and both
 * lists come back empty. Folder names serve as both value and description.
 */
using System;
using dorrador.Sys;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class CMSTemplateSiteGroups : IAspUserCombo
    {
        #region IUserCombo Member

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                string sBase = oClientInfo.sAppPath + @"\Template\CMS\";
                string sPath = sBase + sParams + @"\SiteGroups";
                // If sParams climbs out of the base, for example "..\..\x", the resolved path
                // fails the check, oF stays null and the empty lists are returned.
                Folder oF = bIsInsideFolder(sBase, sPath) ? FileSystem.GetFolder(sPath) : null;

                // The outputs are reset, so the result replaces anything the caller passed in
                // rather than appending to it.
                sValues = "";
                sDescriptions = "";

                if (oF != null)
                {
                    foreach (Folder oFile in oF.SubFolders)
                    {
                        // The Images folder and any folder whose name starts with "_" are skipped.
                        if (oFile.Name == "Images") continue;
                        if (StringFunctions.Left(oFile.Name, 1) == "_") continue;

                        // A separator is added only between entries, giving "A;B" with no leading
                        // ";". Checking sDescriptions is enough because both strings grow
                        // together.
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

        private static bool bIsInsideFolder(string sBase, string sPath)
        {
            // GetFullPath resolves "." and "..". A separator is then forced onto the base so that
            // a sibling such as ...\CMSX does not count as inside ...\CMS. The comparison ignores
            // case. For example, with base C:\app\Template\CMS\, the path
            // C:\app\Template\CMS\..\Other\SiteGroups resolves to
            // C:\app\Template\Other\SiteGroups, has no matching prefix, and returns false.
            string sFullBase = System.IO.Path.GetFullPath(sBase);
            string sSep = System.IO.Path.DirectorySeparatorChar.ToString();
            if (!sFullBase.EndsWith(sSep)) sFullBase += sSep;
            string sFullPath = System.IO.Path.GetFullPath(sPath);
            return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase);
        }

        #endregion
    }
}
