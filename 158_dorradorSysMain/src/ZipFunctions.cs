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
    }
}
