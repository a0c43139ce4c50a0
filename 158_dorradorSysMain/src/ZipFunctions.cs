using System;
using System.IO;
using System.IO.Compression;
using dorrador.Sys.Data;

namespace dorrador.Sys.Zip
{
    /// <summary>
    /// Zip archives held in memory (mail attachments).
    /// </summary>
    public class ZipFunctions
    {
        /// <summary>
        /// Unpacks abZip into a new temporary folder; sFolder returns that folder with a trailing
        /// separator, so a file's path is sFolder + name. False (sFolder "") when abZip is no zip.
        /// </summary>
        public static bool gbExtractZip(ClientInfo oClientInfo, byte[] abZip, string sZipName, ref string sFolder)
        {
            string sTarget = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(sZipName) + "_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            try
            {
                using (ZipArchive oZip = new ZipArchive(new MemoryStream(abZip), ZipArchiveMode.Read))
                    oZip.ExtractToDirectory(sTarget);
                sFolder = sTarget;
                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("gbExtractZip " + sZipName + ": " + ex.Message);
                sFolder = "";
                return false;
            }
        }
        /// <summary>
        /// Zips the files of sFolder whose names match the pattern sFileRegex into sFolder +
        /// sZipName (replaced when it exists). sPassword is not applied.
        /// </summary>
        public static bool gbCreateZip(ClientInfo oClientInfo, string sPassword, string sFolder, string sFileRegex, string sZipName)
        {
            try
            {
                string sZip = Path.Combine(sFolder, sZipName);
                if (File.Exists(sZip)) File.Delete(sZip);
                using (ZipArchive oZip = ZipFile.Open(sZip, ZipArchiveMode.Create))
                    foreach (string sFile in Directory.GetFiles(sFolder))
                        if (System.Text.RegularExpressions.Regex.IsMatch(Path.GetFileName(sFile), sFileRegex) && Path.GetFileName(sFile) != sZipName)
                            oZip.CreateEntryFromFile(sFile, Path.GetFileName(sFile));
                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("gbCreateZip " + sZipName + ": " + ex.Message);
                return false;
            }
        }
    }
}
