using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Sales
{
	/// <summary>
	/// Builds standard letters from templates kept in the current database's StandardLetters
	/// folder.
	/// </summary>
	public class DefaultDocument
	{
		public static int glCreateDefaultLetterServer(dorrador.Sys.Data.ClientInfo oClientInfo, int lDefaultDocID, int lAddressID, int lContactPartnerID)
		{
			return glCreateDefaultLetterServer(oClientInfo, lDefaultDocID, lAddressID, lContactPartnerID, "", 0);
		}

		/// <summary>
		/// Returns the ID of the saved document, or 0 when the letter has no template path or the
		/// file cannot be loaded.
		/// </summary>
		public static int glCreateDefaultLetterServer(dorrador.Sys.Data.ClientInfo oClientInfo, int lDefaultDocID, int lAddressID, int lContactPartnerID, string sEntityName, int lRecordID)
		{
			string text;
			string database = oClientInfo.oClientProperties.get_sCurrentDatabase(true);
			text = DataMethods.gsGetDBValue(oClientInfo, "LetterPath", "tdStandardLetters", "LetterID=" + lDefaultDocID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(text))
			{
				return 0;
			}
			text = oClientInfo.sDocPath + "\\" + database + "\\StandardLetters\\" + text;
			dorrador.Sys.OpenXML.WordDocument wordDocument = new dorrador.Sys.OpenXML.WordDocument();
			if (!wordDocument.bLoad(oClientInfo, text))
			{
				return 0;
			}
			string text2 = wordDocument.sGetText();
			// Placeholders are filled from the address, the contact partner and, when given, the
			// entity record.
			text2 = PlaceHolders.gsReplacePlaceholders(oClientInfo, lAddressID, lContactPartnerID, text2, true, sEntityName, lRecordID);
			wordDocument.bSetText(text2);
			// The title is "<letter description> - <address matchcode>", cut to 100 characters.
			string text3 = DataMethods.gsGetDBValue(oClientInfo, "LetterDesc", "tdStandardLetters", "LetterID=" + lDefaultDocID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + " - " + DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			text3 = dorrador.Sys.Data.Extensions.gsLeft(text3, 100);
			return wordDocument.lSaveToDocument(0, true, text3);
		}
	}
}
