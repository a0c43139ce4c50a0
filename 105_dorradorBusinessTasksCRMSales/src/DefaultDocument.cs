/*
 * Creates a document from a standard letter template and returns the ID that lSaveToDocument
 * gives, or 0 when the letter has no path or its file does not load. The template is found under
 * the client document path, the current database and StandardLetters. Its text gets the
 * placeholders of the address, the contact partner and the optional entity record. The title joins
 * LetterDesc and the address Matchcode.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Sales
{
	public class DefaultDocument
	{
		public static int glCreateDefaultLetterServer(dorrador.Sys.Data.ClientInfo oClientInfo, int lDefaultDocID, int lAddressID, int lContactPartnerID)
		{
			// Passes an empty entity name and record ID 0 on to the full overload.
			return glCreateDefaultLetterServer(oClientInfo, lDefaultDocID, lAddressID, lContactPartnerID, "", 0);
		}

		public static int glCreateDefaultLetterServer(dorrador.Sys.Data.ClientInfo oClientInfo, int lDefaultDocID, int lAddressID, int lContactPartnerID, string sEntityName, int lRecordID)
		{
			string sLetterPath;
			string database = oClientInfo.oClientProperties.get_sCurrentDatabase(true);
			sLetterPath = DataMethods.gsGetDBValue(oClientInfo, "LetterPath", "tdStandardLetters", "LetterID=" + lDefaultDocID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sLetterPath))
			{
				return 0;
			}
			sLetterPath = oClientInfo.sDocPath + "\\" + database + "\\StandardLetters\\" + sLetterPath;
			dorrador.Sys.OpenXML.WordDocument wordDocument = new dorrador.Sys.OpenXML.WordDocument();
			if (!wordDocument.bLoad(oClientInfo, sLetterPath))
			{
				return 0;
			}
			string sText = wordDocument.sGetText();
			sText = PlaceHolders.gsReplacePlaceholders(oClientInfo, lAddressID, lContactPartnerID, sText, true, sEntityName, lRecordID);
			wordDocument.bSetText(sText);
			string sTitle = DataMethods.gsGetDBValue(oClientInfo, "LetterDesc", "tdStandardLetters", "LetterID=" + lDefaultDocID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + " - " + DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Example: LetterDesc "Offer" and Matchcode "M100" give "Offer - M100"; longer titles
			// are cut to 100 characters.
			sTitle = dorrador.Sys.Data.Extensions.gsLeft(sTitle, 100);
			return wordDocument.lSaveToDocument(0, true, sTitle);
		}
	}
}
