/*
 * Reads a stored document as text and turns each line that gbInit accepts into a BookingPos. The
 * bytes are decoded with Encoding.Default and split on CR LF, and each line is trimmed at the
 * start and split on double quotes. Missing or empty data returns null; otherwise a list is
 * returned, which may be empty.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Tools;
using System.Text;

namespace dorrador.BusinessTasks.Accounting.Cost
{
    public class Import
    {
        /// <summary>
        /// Liest die Datei ein und liefert die erkannten Buchungspositionen
        /// </summary>
        public static List<BookingPos> gbReadFile(ClientInfo oClientInfo, int lDocumentID)
        {
            byte[] importData = DocStorage.galGetBinaryData(oClientInfo, lDocumentID);
            if (importData == null || importData.Length == 0)
                return null;

            string sData = Encoding.Default.GetString(importData);
            if (string.IsNullOrEmpty(sData))
                return null;

            string[] asData = StringFunctions.Split(sData, StringFunctions.vbCrLf());
            List<BookingPos> oList = new List<BookingPos>();
            int lMax = BasicFunctions.UBound(asData);
            for (int i = 0; i <= lMax; i++)
            {
                string sLine = asData[i].TrimStart();
                BookingPos oPos = new BookingPos();
                if (oPos.gbInit(StringFunctions.Split(sLine, "\"")))
                    oList.Add(oPos);
            }

            return oList;
        }
    }
}
