using System.IO;
using System.Linq;
using System.Text;

namespace dorrador.Sys.FileObjects
{
    /// <summary>
    /// Files and folders of the server's file system for the parts that read imports and write
    /// exports, print and transfer files. Text files are written and read as UTF-8 (written with
    /// its byte-order mark, which the reader goes by), unless the method names another encoding
    /// (ANSI: Windows-1252, Unicode: UTF-16).
    /// </summary>
    public class FileSystem
    {
        internal static readonly Encoding moAnsi = Encoding.GetEncoding(1252);

        public static bool FileExists(string sPath) => System.IO.File.Exists(sPath);
        public static bool FolderExists(string sPath) => Directory.Exists(sPath);
        public static string GetFileName(string sPath) => Path.GetFileName(sPath);
        public static string GetDirectoryName(string sPath) => Path.GetDirectoryName(sPath);
        /// <summary>
        /// The folder, or null where there is none (the callers skip or create a missing folder).
        /// </summary>
        public static Folder GetFolder(string sPath) => Directory.Exists(sPath) ? new Folder(new DirectoryInfo(sPath)) : null;
        public static Folder CreateFolder(string sPath) => new Folder(Directory.CreateDirectory(sPath));

        /// <summary>
        /// Creates the folder with the folders above it; true when it exists afterwards.
        /// </summary>
        public static bool gbCreateFolder(string sPath)
        {
            Directory.CreateDirectory(sPath);
            return Directory.Exists(sPath);
        }

        /// <summary>
        /// Deletes the folder with its content; bForce also removes read-only attributes first.
        /// </summary>
        public static bool gbDeleteFolder(string sPath, bool bForce = false)
        {
            if (!Directory.Exists(sPath)) return false;
            if (bForce)
                foreach (string sFile in Directory.GetFiles(sPath, "*", SearchOption.AllDirectories))
                    System.IO.File.SetAttributes(sFile, FileAttributes.Normal);
            Directory.Delete(sPath, true);
            return true;
        }

        public static void DeleteFile(string sPath, bool bForce = false)
        {
            if (bForce && System.IO.File.Exists(sPath)) System.IO.File.SetAttributes(sPath, FileAttributes.Normal);
            System.IO.File.Delete(sPath);
        }

        public static void CopyFile(string sSource, string sTarget, bool bOverwrite = true) => System.IO.File.Copy(sSource, sTarget, bOverwrite);

        public static FileReader OpenTextFile(string sPath) => new FileReader(sPath, Encoding.UTF8);
        public static FileReader OpenTextFileANSI(string sPath) => new FileReader(sPath, moAnsi);
        public static FileReader OpenTextFileUnicode(string sPath) => new FileReader(sPath, Encoding.Unicode);

        public static FileWriter CreateTextFile(string sPath, bool bOverwrite = true)
        {
            return new FileWriter(new FileStream(sPath, bOverwrite ? FileMode.Create : FileMode.CreateNew));
        }

        public static FileWriter AppendTextFile(string sPath) => new FileWriter(new FileStream(sPath, FileMode.Append));

        public static BinWriter CreateBinaryFile(string sPath, bool bOverwrite = true)
        {
            return new BinWriter(new FileStream(sPath, bOverwrite ? FileMode.Create : FileMode.CreateNew));
        }

        public static BinReader OpenBinaryFile(string sPath) => new BinReader(System.IO.File.OpenRead(sPath));
    }

    public class Folder
    {
        private readonly DirectoryInfo moDir;
        internal Folder(DirectoryInfo oDir) { moDir = oDir; }

        public string Name => moDir.Name;
        public string Path => moDir.FullName;
        public File[] Files => moDir.GetFiles().Select(o => new File(o)).ToArray();
        public Folder[] SubFolders => moDir.GetDirectories().Select(o => new Folder(o)).ToArray();
        public void Delete() => moDir.Delete(true);
    }

    public class File
    {
        private readonly FileInfo moFile;
        internal File(FileInfo oFile) { moFile = oFile; }

        public string Name => moFile.Name;
        public string Path => moFile.FullName;
        public void Copy(string sTarget, bool bOverwrite = true) => moFile.CopyTo(sTarget, bOverwrite);
        public void Delete() => moFile.Delete();
    }

    public class FileReader : StreamReader
    {
        internal FileReader(string sPath, Encoding oEncoding) : base(sPath, oEncoding, true) { }

        public string ReadAll() => ReadToEnd();
    }

    public class FileWriter : StreamWriter
    {
        internal FileWriter(Stream oStream) : base(oStream, Encoding.UTF8) { }
    }

    public class BinWriter : BinaryWriter
    {
        internal BinWriter(Stream oStream) : base(oStream) { }

        /// <summary>
        /// Writes the text's bytes, UTF-16 with bUnicode, else ANSI.
        /// </summary>
        public void Write(string sText, bool bUnicode) => Write((bUnicode ? Encoding.Unicode : FileSystem.moAnsi).GetBytes(sText ?? ""));
    }

    public class BinReader : BinaryReader
    {
        internal BinReader(Stream oStream) : base(oStream) { }

        public byte[] ReadAllByte() => ReadBytes((int)(BaseStream.Length - BaseStream.Position));

        /// <summary>
        /// The rest of the file as text, UTF-16 with bUnicode, else ANSI.
        /// </summary>
        public string ReadAll(bool bUnicode) => (bUnicode ? Encoding.Unicode : FileSystem.moAnsi).GetString(ReadAllByte());
    }
}
