using System.IO;
using DocumentFormat.OpenXml.Packaging;
using dorrador.Sys.Data;

namespace dorrador.Sys.OpenXML
{
    /// <summary>
    /// A Word document (.docx) held in memory, on the Open XML SDK: its main part's text (the
    /// WordprocessingML, so placeholders can be replaced in it) read and written back, and the
    /// result stored as a document of the document store.
    /// </summary>
    public class WordDocument
    {
        private MemoryStream moStream;
        private ClientInfo moClientInfo;

        public bool bLoad(ClientInfo oClientInfo, string sPath)
        {
            moClientInfo = oClientInfo;
            if (!File.Exists(sPath)) return false;
            moStream = new MemoryStream();
            byte[] abFile = File.ReadAllBytes(sPath);
            moStream.Write(abFile, 0, abFile.Length);
            try
            {
                using (WordprocessingDocument oDoc = WordprocessingDocument.Open(moStream, false)) return oDoc.MainDocumentPart != null;
            }
            catch (System.Exception) { return false; }
        }

        public string sGetText()
        {
            using (WordprocessingDocument oDoc = WordprocessingDocument.Open(moStream, false))
            using (StreamReader oReader = new StreamReader(oDoc.MainDocumentPart.GetStream()))
                return oReader.ReadToEnd();
        }

        public bool bSetText(string sText)
        {
            using (WordprocessingDocument oDoc = WordprocessingDocument.Open(moStream, true))
            using (StreamWriter oWriter = new StreamWriter(oDoc.MainDocumentPart.GetStream(FileMode.Create)))
                oWriter.Write(sText);
            return true;
        }

        /// <summary>Stores the document (sDesc.docx) in the document store; its DocumentID, 0 on failure.</summary>
        public int lSaveToDocument(int lRefType, bool bAllDivisions, string sDesc)
        {
            return dorrador.Sys.Document.DocumentTools.glBin2PrivateDocument(moClientInfo, sDesc + ".docx", moStream.ToArray(), sDesc,
                "application/vnd.openxmlformats-officedocument.wordprocessingml.document", lRefType, 0, bAllDivisions);
        }
    }
}
