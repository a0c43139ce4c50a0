using System;
using System.Security.Cryptography;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Coupons
{
	#region  Methodenklasse

	/// <summary>
	/// Diese Klasse enthält Methoden für Gutscheine.
	/// </summary>
	public partial class CouponMethods
	{

		#region  Errors

		/// <summary>
		/// enumeration type for Errors
		/// </summary>
		public enum wfSalesCouponErrors
		{
			/// <summary>
			/// Kein Fehler
			/// </summary>
			wfNoError = 0,
			/// <summary>
			/// wfErrFail: allgemeiner Fehler
			/// </summary>
			wfErrFail = 1,
			/// <summary>
			/// wfErrExpired: Der Coupon ist abgelaufen
			/// </summary>
			wfErrExpired = 2,
			/// <summary>
			/// wfErrUsed: Der Coupon wurde schon benutzt
			/// </summary>
			wfErrUsed = 3,
			/// <summary>
			/// wfErrNone: Es wurde kein Coupon angegeben.
			/// </summary>
			wfErrNone = 4
		}

		#endregion  Errors


		#region  Nummernkreise

		/// <summary>
		/// Erzeugt neue Nummern für einen Gutschein-Satz.
		/// </summary>
		/// <remarks>
		/// Die Nummer wird nach dem im Gutschein angegebenen Format erzeugt.
		/// Eine Folge von '#' im Feld NumberFormat wird durch den fortlaufenden Nummernkreis mit führenden Nullen ersetzt.
		/// Für den Eintrag '@' werden zufällig generierte Buchstaben eingesetzt, für '~' zufällige Buchstaben oder Ziffern.
		/// Falls die Nummer schon vergeben wurde, wird eine neue Zufallszahl erzeugt (max. 100 mal).
		/// Andernfalls wird ein Fehler returniert.
		/// </remarks>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="lCouponID">CouponID</param>
		/// <returns>Gibt 0 im Fehlerfall zurück oder die ID der neuen Gutschein-Nummer.</returns>
		public static int glCreateNewNumber(ClientInfo oClientInfo, int lCouponID)
		{
			int lNewNumberID = 0;
			string sNumberFormat = "", sNumber = "", sMask = "";
			int lStartNumber = 0, lLen = 0, lRand = 0;
			bool bExtNumbering = false;
			RandomNumberGenerator oRand = null;

			if (lCouponID == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Kein Gutschein angegeben."));
				return 0;
			}

			//Nummernformat holen
			sNumberFormat = DataMethods.gsGetDBValue(oClientInfo, "NumberFormat", "tdCoupons", "CouponID=" + lCouponID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			//Variable Anfangsnummer holen
			lStartNumber = DataMethods.glGetDBValue(oClientInfo, "StartNumber", "tdCoupons", "CouponID=" + lCouponID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			//Maske der nummer ermitteln
			for (lLen = 20; lLen >= 1; lLen += -1)
			{
				// The mask is searched from 20 '#' down to 1, so the longest run wins; a shorter
				// probe would match inside a longer run and leave stray '#' behind. After the loop
				// lLen holds the matched run length, or 0 when the format has no '#'.
				sMask = new String ('#', lLen);
				if (StringFunctions.InStr(-1, sNumberFormat, sMask, true) > 0)
				{
					bExtNumbering = true;
					break;
				}
			};

			if (bExtNumbering)
			{
				// The running number must fit into the '#' run: with "####" the limit is 9999, so
				// a StartNumber of 10000 is rejected instead of widening the code.
				if (lStartNumber > DataTypeFunctions.glCInt(new string('9', lLen)))
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die laufende Nummer überschreitet die Format-Angabe."));
					return 0;
				}

				//Nummer mit führenden Nullen zusammensetzen
				sNumber = StringFunctions.Format(lStartNumber, new string('0', lLen));

				//Nummer aufbauen
				//Führende Nullen werden durch gefüllt durch die atuelle Anfangsnummer
				sNumberFormat = StringFunctions.Replace(sNumberFormat, sMask, sNumber, true);
			}

			//Zufallsgenerator starten
			oRand = RandomNumberGenerator.Create();

			//Max. 100 Versuche
			for (lLen = 1; lLen <= 100; lLen++)
			{
				// Every attempt starts again from the format with only the running number filled
				// in, so each retry draws fresh random characters for all '@' and '~' positions.
				string sNewNumber = sNumberFormat;

				#region Upper Chars
				int lIndex = 0;

				while (true)
				{
					lIndex = StringFunctions.InStr(-1, sNewNumber, "@", true);
					if (lIndex < 1)
					{
						break;
					}

					//zufälligen Buchstaben ziehen
					lRand = glGetRandomNumber(oRand, 26);
					// Index 0..25 maps to 'A'..'Z'; only upper-case letters are produced.
					char cNumber = StringFunctions.Chr(lRand + StringFunctions.Asc("A"));

					// One placeholder is replaced per pass and the search starts again from the
					// front, so the loop ends once no '@' remains. A format without '@' skips this
					// loop entirely.
					sNewNumber = StringFunctions.Left(sNewNumber, lIndex - 1) + cNumber + StringFunctions.Mid(sNewNumber, lIndex + 1);
				}
				#endregion
				#region Chars and Digits
				while (true)
				{
					lIndex = StringFunctions.InStr(-1, sNewNumber, "~", true);
					if (lIndex < 1)
					{
						break;
					}

					//zufälligen Buchstaben oder Zahl ziehen
					lRand = glGetRandomNumber(oRand, 36);
					char cNumber;
					// 36 symbols: 0..25 become 'A'..'Z', 26..35 become '0'..'9', e.g. 30 gives
					// '4'.
					if (lRand > 25)
					{
						cNumber = StringFunctions.Chr(lRand - 26 + StringFunctions.Asc("0"));
					}
					else
					{
						cNumber = StringFunctions.Chr(lRand + StringFunctions.Asc("A"));
					}

					sNewNumber = StringFunctions.Left(sNewNumber, lIndex - 1) + cNumber + StringFunctions.Mid(sNewNumber, lIndex + 1);
				}
				#endregion

				//Nummer aktuell noch verfügbar ?
				lNewNumberID = glGetNumberID(oClientInfo, sNewNumber);

				// A code is stored only when no row with the same CouponNumber exists yet. The
				// check looks across all coupon sets, not just this CouponID. Without random
				// placeholders every attempt builds the same code, so a taken code fails all 100
				// tries.
				if (lNewNumberID == 0)
				{
					// The new ID is fetched only after the code is known to be free, so failed
					// attempts use up no record IDs.
					lNewNumberID = RecordID.glGetNextRecordID(oClientInfo, "tdCouponNumbers");

					string sSQL = "INSERT INTO tdCouponNumbers(NumberID,CouponID,CouponNumber,CreationDate) " + " VALUES(" + lNewNumberID + ", " + lCouponID + ", " + DataTools.gsStr2Sql(sNewNumber) + ", " + Sys.Data.Extensions.gs2Sql(System.DateTime.Now, true) + ")";

					DataMethods2.glDBExecute(oClientInfo, sSQL);

					//StartNumber erhöhen
					if (bExtNumbering) DataMethods2.glDBUpdate(oClientInfo, "tdCoupons", "StartNumber=" + System.Convert.ToString (lStartNumber + 1), "CouponID=" + lCouponID);

					// StartNumber is raised only after the insert, and only when the format has a
					// running number; otherwise the stored StartNumber stays as it is.
					return lNewNumberID;
				}
			}; 

			//wenn keine mehr gefunden wurde -> Fehler
			oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es konnte keine neue eindeutige Nummer mit diesem Format erzeugt werden."));
			// All 100 attempts gave codes that are already in use. The caller gets 0, the same
			// value that marks every other failure here.
			return 0;
		}

		/// <summary>
		/// Liefert eine gleichverteilte Zufallszahl zwischen 0 und lMax - 1.
		/// </summary>
		/// <param name="oRand">Zufallsgenerator</param>
		/// <param name="lMax">Obergrenze (exklusiv)</param>
		/// <returns>Zufallszahl</returns>
		private static int glGetRandomNumber(RandomNumberGenerator oRand, int lMax)
		{
			byte[] aBytes = new byte[4];
			// Values at or above the largest multiple of lMax are drawn again, so the modulo below
			// does not favour the low results. With lMax 26 the limit is uint.MaxValue - 21. lMax
			// must be greater than 0.
			uint lLimit = uint.MaxValue - (uint.MaxValue % (uint) lMax);
			uint lValue;
			do
			{
				oRand.GetBytes(aBytes);
				lValue = BitConverter.ToUInt32(aBytes, 0);
			} while (lValue >= lLimit);
			// The result lies in 0..lMax-1.
			return (int) (lValue % (uint) lMax);
		}

		/// <summary>
		/// Gibt die ID des Nummerneintrages zu einer Gutschein-Nummer.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="sNumber">Gutschein-Nummer</param>
		/// <returns>ID des Datensatzes</returns>
		public static int glGetNumberID(ClientInfo oClientInfo, string sNumber)
		{
			// Returns 0 when no row has this number; callers treat 0 as "code unknown / still
			// free".
			return DataMethods.glGetDBValue(oClientInfo, "NumberID", "tdCouponNumbers", "CouponNumber=" + DataTools.gsStr2Sql(sNumber), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Gibt die Nummer zu einem Gutschein zurück
		/// </summary>
		public static string gsGetNumber(ClientInfo oClientInfo, int lNumberID)
		{
			return DataMethods.gsGetDBValue(oClientInfo, "CouponNumber", "tdCouponNumbers", "NumberID=" + lNumberID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Prüft, ob ein Gutschein-Nummer schon verwendet wurde.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="lCouponNumberID">ID der Gutschein-Nummer</param>
		public static bool gbCouponUsed(ClientInfo oClientInfo, int lCouponNumberID)
		{
			return gbCouponUsed(oClientInfo, lCouponNumberID, 0);
		}

		/// <summary>
		/// Prüft, ob ein Gutschein-Nummer schon verwendet wurde.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="lCouponNumberID">ID der Gutschein-Nummer</param>
		/// <param name="lAddressID">Bei Multi-Kunden-Gutscheinen die AdressenID des Kunden</param>
		public static bool gbCouponUsed(ClientInfo oClientInfo, int lCouponNumberID, int lAddressID)
		{
			//Prüfen, ob die Nummer als mehrfach einlösbar definiert wurde
			int lCouponID = glGetCouponID(oClientInfo, lCouponNumberID);
			// Without a coupon set (CouponID 0) the MultiUse rules are skipped and only the stored
			// CouponUsed flag decides.
			if (lCouponID != 0)
			{
				int lMultiUse = glGetMultiUse(oClientInfo, lCouponID);
				// MultiUse 1: the code can be redeemed any number of times and never counts as
				// used.
				if (lMultiUse == 1)
				{
					//immer erlaubt
					return false;
				}
				else if (lMultiUse == 2)
				{
					//Pro Kunde einmal
					if (lAddressID == 0) return false;

					string sCouponNumber = DataMethods.gsGetDBValue(oClientInfo, "CouponNumber", "tdCouponNumbers",
						  "NumberID=" + lCouponNumberID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

					// Redemptions are searched by the code text, not by NumberID, because
					// glSetCouponUsed stores each redemption of a multi-use code as its own copied
					// row with the same number.
					return DataMethods.gbDBExists(oClientInfo, "NumberID", "tdCouponNumbers",
						"CouponUsed=-1 AND AddressID=" + lAddressID + " AND CouponNumber=" + DataTools.gsStr2Sql(sCouponNumber), PublicEnums.wfEnumDataSources.wfDataSourceData);
				}
				else if (lMultiUse == 3)
				{
					//Menge erfassen und abziehen -- mehrfach erlaubt
					decimal cAdded = DataMethods.gcGetDBValue(oClientInfo, "SumAddedValue", "tdCouponNumbers", "NumberID=" + lCouponNumberID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					decimal cUsed = DataMethods.gcGetDBValue(oClientInfo, "SumUsedValue", "tdCouponNumbers", "NumberID=" + lCouponNumberID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

					//Noch nicht aufgeladen und eingelöst = frei
					if (cAdded == 0 && cUsed == 0) return false;

					//Noch Mengen offen = geht
					decimal cCurrent = DataMethods.gcGetDBValue(oClientInfo, "SumCurrentValue", "tdCouponNumbers", "NumberID=" + lCouponNumberID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					// A code is used up once the remaining value reaches zero or goes negative.
					return (cCurrent <= 0);
				}
			}
			//altes Verfahren für Kompatibilität
			return DataMethods.gbGetDBValue(oClientInfo, "CouponUsed", "tdCouponNumbers", "NumberID=" + lCouponNumberID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Gibt die CouponID der Basis-Nummer zurück anhand einer Datensatz-NummerID
		/// </summary>
		public static int glGetCouponID(ClientInfo oClientInfo, int lCouponNumberID)
		{
			return DataMethods.glGetDBValue(oClientInfo, "CouponID", "tdCouponNumbers", "NumberID=" + lCouponNumberID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Gibt den MultiUse-Wert der Basis-Nummer zurück
		/// </summary>
		public static int glGetMultiUse(ClientInfo oClientInfo, int lCouponID)
		{
			return DataMethods.glGetDBValue(oClientInfo, "MultiUse", "tdCoupons", "CouponID=" + lCouponID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Gibt die ProductID der Basis-Nummer zurück
		/// </summary>
		public static int glGetProductID(ClientInfo oClientInfo, int lCouponID)
		{
			return DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdCoupons", "CouponID=" + lCouponID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Prüft, ob ein Coupon-Satz abgelaufen ist.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="lCouponID">ID des Coupon-Satzes</param>
		public static bool gbCouponExpired(ClientInfo oClientInfo, int lCouponID)
		{
			return gbCouponExpired(oClientInfo, lCouponID, 0);
		}

		/// <summary>
		/// Prüft, ob ein Coupon-Satz abgelaufen ist.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="lCouponID">ID des Coupon-Satzes</param>
		/// <param name="lNumberID">ID der Einzelnummer</param>
		public static bool gbCouponExpired(ClientInfo oClientInfo, int lCouponID, int lNumberID)
		{
			Recordset rsCoupon = DataMethods.grsGetDBRecordset(oClientInfo, "InActive,ValidFrom,ValidTo,ValidDays", "tdCoupons", "CouponID=" + lCouponID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			// A missing coupon set is treated as expired.
			if (rsCoupon.EOF) return true;
			if (rsCoupon["InActive"].bValue) return true;
			// ValidFrom and ValidTo are checked only when they hold real dates, so an empty field
			// means no limit on that side.
			if (DataTypeFunctions.gbDate(rsCoupon["ValidFrom"].dtValue))
			{
				if (rsCoupon["ValidFrom"].dtValue > DateTime.Today) return true;
			}

			if (DataTypeFunctions.gbDate(rsCoupon["ValidTo"].dtValue))
			{
				if (rsCoupon["ValidTo"].dtValue < DateTime.Today) return true;
			}

			//Gültigkeitstage
			if (rsCoupon["ValidDays"].lValue > 0 && lNumberID > 0)
			{
				DateTime dtCreation = DataMethods.gdtGetDBValue(oClientInfo, "CreationDate", "tdCouponNumbers",
					"NumberID=" + lNumberID, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData).Date;

				if (DataTypeFunctions.gbDate(dtCreation))
				{
					if (dtCreation.AddDays(rsCoupon["ValidDays"].lValue) < DateTime.Today) return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Prüft, ob für einen Gutschein eine Wertvorauszahlung nötig ist.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="lCouponNumberID">NumberID</param>
		public static bool gbCouponIsPreSold(ClientInfo oClientInfo, int lCouponNumberID)
		{
			return DataMethods.gbGetDBValue(oClientInfo, "c.IsPreSold", "tdCoupons c INNER JOIN tdCouponNumbers cn ON c.CouponID=cn.CouponID"
				, "cn.NumberID=" + lCouponNumberID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Markiert einen Gutschein als benutzt.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="lCouponNumberID">NumberID</param>
		/// <param name="lAddressID">AddressID, bei MultiUse=2 erforderlich</param>
		/// <param name="lContactID">ContactID</param>
		public static int glSetCouponUsed(ClientInfo oClientInfo, int lCouponNumberID, int lAddressID, int lContactID)
		{
			//Prüfen, ob die Nummer als mehrfach einlösbar definiert wurde
			int lCouponID = glGetCouponID(oClientInfo, lCouponNumberID);
			int lMultiUse = glGetMultiUse(oClientInfo, lCouponID);

			//Beim mehrfachen Nutzen wird die Nummer kopiert. 
			if (lMultiUse == 1 || lMultiUse == 2)
			{
                string sCouponNumberAux = DataMethods.gsGetDBValue(oClientInfo, "CouponNumber", "tdCouponNumbers",
                      "NumberID=" + lCouponNumberID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                lCouponNumberID = RecordID.glGetNextRecordID(oClientInfo, "tdCouponNumbers");

				string sSQLDel = "INSERT INTO tdCouponNumbers(NumberID,CouponID,CouponNumber) VALUES(" + lCouponNumberID.ToString() + ", " + lCouponID + ", " + DataTools.gsStr2Sql(sCouponNumberAux) + ")";
				DataMethods2.glDBExecute(oClientInfo, sSQLDel);
			}

			// -1 is the stored value for "used" that gbCouponUsed searches for.
			string sSQL = "CouponUsed=-1 " 
                + " ,AddressID=" + lAddressID
                + " ,ContactID=" + lContactID
                + " ,UseDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);

			DataMethods2.glDBUpdate(oClientInfo, "tdCouponNumbers", sSQL, "NumberID=" + lCouponNumberID);
			return lCouponNumberID;
		}

		/// <summary>
		/// Setzt einen Coupon wieder auf nicht benutzt
		/// </summary>
		/// <param name="oClientInfo">ClientInfo</param>
		/// <param name="lCouponNumberID">Coupon ID</param>
		public static bool gbResetCouponUsed(ClientInfo oClientInfo, int lCouponNumberID)
		{
			string sSQL = "CouponUsed=0 "
				+ " ,AddressID=NULL"
				+ " ,ContactID=NULL"
				+ " ,UseDate=NULL";

			// Also clears address, contact and date, so a per-customer check no longer finds this
			// redemption.
			DataMethods2.glDBUpdate(oClientInfo, "tdCouponNumbers", sSQL, "NumberID=" + lCouponNumberID);
			return true;
		}

		/// <summary>
		/// Prüft ob es einen gültigen Datensatz anhand der Nummer gibt.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="sCouponNumber">Gutschein-Nr</param>
		public static wfSalesCouponErrors glCheckCoupon(ClientInfo oClientInfo, string sCouponNumber)
		{
			return glCheckCoupon(oClientInfo, sCouponNumber, 0);
		}

		/// <summary>
		/// Prüft ob es einen gültigen Datensatz anhand der Nummer gibt.
		/// </summary>
		/// <param name="oClientInfo">Client-Info-Objekt</param>
		/// <param name="sCouponNumber">Gutschein-Nr</param>
		/// <param name="lAddressID">Adress-ID bei Multi-Kunden-Gutscheinen</param>
		public static wfSalesCouponErrors glCheckCoupon(ClientInfo oClientInfo, string sCouponNumber, int lAddressID)
		{
			// The order of the checks sets the reported error: unknown number, then used, then
			// expired.
			if (Sys.Data.Extensions.bIsNullOrEmpty(sCouponNumber)) return wfSalesCouponErrors.wfErrNone;

			int lNumberID = glGetNumberID(oClientInfo, sCouponNumber);
			if (lNumberID == 0) return wfSalesCouponErrors.wfErrFail;

			if (gbCouponUsed(oClientInfo, lNumberID, lAddressID))
			{
				return wfSalesCouponErrors.wfErrUsed;
			}

			//Couponsatz holen
			int lCouponID = glGetCouponID(oClientInfo, lNumberID);
			// A number without a coupon set is reported as expired.
			if (lCouponID == 0) return wfSalesCouponErrors.wfErrExpired;

			if (gbCouponExpired(oClientInfo, lCouponID, lNumberID))
			{
				return wfSalesCouponErrors.wfErrExpired;
			}
			return wfSalesCouponErrors.wfNoError;
		}

		/// <summary>
		/// Prüft, ob ein Gutschein für den angegebenen Betrag definiert ist.
		/// </summary>
		/// <param name="oClientInfo">Clientinfos</param>
		/// <param name="lCouponNumberID">Gutschein-Nummern-Datensatz ID</param>
		/// <param name="cPosSum">Belegsumme</param>
		/// <param name="bNetPrices">Prüfung Netto oder Brutto?</param>
		/// <param name="lTaxKey">Steuerschlüssel, wenn 0 -> Brutto</param>
		/// <param name="sCurrUnit">Währung des Beleges</param>
		public static Boolean gbCheckMinPosSum(ClientInfo oClientInfo, int lCouponNumberID, decimal cPosSum, bool bNetPrices, int lTaxKey, string sCurrUnit)
		{
			int lCouponID = glGetCouponID(oClientInfo, lCouponNumberID);
			// If the coupon set is missing or has no minimum, the check passes.
			if (lCouponID == 0) return true;

			decimal cMinPosSum;
			Recordset rsCoupon = DataMethods.grsGetDBRecordset(oClientInfo, "MinPosSum,CurrUnit,PriceType,CalcMode", "tdCoupons", "CouponID=" + lCouponID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (rsCoupon.EOF) return true;

			cMinPosSum = rsCoupon["MinPosSum"].cValue;
			if (cMinPosSum <= 0) return true;

			//Umrechnen, wenn Beleg- und Couponwährung verschieden sind
			if (sCurrUnit != rsCoupon["CurrUnit"].sValue) cMinPosSum = Currencies.gcCurrConvert(oClientInfo, cMinPosSum, DateTime.Today, rsCoupon["CurrUnit"].sValue, 0, sCurrUnit, 0, true);

			//Jetzt ggfs. in Netto oder Brutto umrechnen. NetPreis/BruttoPreis
			//in Richtung Steuerschlüssel
			if (bNetPrices && rsCoupon["PriceType"].lValue != (int) PublicEnums.wfTaxPriceTypes.NetPrice)
			{
				// The coupon stores a gross minimum but net prices are compared, so the tax is
				// taken out. With a net type and gross prices, the tax is added instead.
				cMinPosSum = cMinPosSum - Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cMinPosSum, false);
			}
			else if (!bNetPrices && rsCoupon["PriceType"].lValue == (int) PublicEnums.wfTaxPriceTypes.NetPrice)
			{
				cMinPosSum = cMinPosSum + Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cMinPosSum, true);
			}

			// The minimum is rounded in the document currency before the comparison, so a sum
			// equal to the rounded minimum passes.
			cMinPosSum = Currencies.gcCurrRound(oClientInfo, cMinPosSum, sCurrUnit);

			// Prüfen
			if (cPosSum < cMinPosSum)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Gibt den Wert eines Gutscheins zurück. 
		/// </summary>
		/// <param name="oClientInfo">Clientinfos</param>
		/// <param name="lCouponNumberID">Gutschein-Nummern-Datensatz ID</param>
		/// <param name="cPosSum">Belegsumme</param>
		/// <param name="bNetPrices">Prüfung Netto oder Brutto?</param>
		/// <param name="lTaxKey">Steuerschlüssel, wenn 0 -> Brutto</param>
		/// <param name="sCurrUnit">Währung des Beleges</param>
		public static decimal gcGetCouponPrice(ClientInfo oClientInfo, int lCouponNumberID, decimal cPosSum, bool bNetPrices, int lTaxKey, string sCurrUnit)
		{
			// Without a separate gross sum, the document sum also stands in for the gross sum.
			return gcGetCouponPrice(oClientInfo, lCouponNumberID, cPosSum, cPosSum, bNetPrices, lTaxKey, sCurrUnit);
		}

		/// <summary>
		/// Gibt den Wert eines Gutscheins zurück. 
		/// </summary>
		/// <param name="oClientInfo">Clientinfos</param>
		/// <param name="lCouponNumberID">Gutschein-Nummern-Datensatz ID</param>
		/// <param name="cPosSum">Belegsumme</param>
		/// <param name="cSumGross">Bruttobelegsumme</param>
		/// <param name="bNetPrices">Prüfung Netto oder Brutto?</param>
		/// <param name="lTaxKey">Steuerschlüssel, wenn 0 -> Brutto</param>
		/// <param name="sCurrUnit">Währung des Beleges</param>
		public static decimal gcGetCouponPrice(ClientInfo oClientInfo, int lCouponNumberID, decimal cPosSum, decimal cSumGross, bool bNetPrices, int lTaxKey, string sCurrUnit)
		{
			//Couponsatz holen
			int lCouponID = glGetCouponID(oClientInfo, lCouponNumberID);
			if (lCouponID == 0) return 0;

			Recordset rsCoupon = DataMethods.grsGetDBRecordset(oClientInfo, "CouponValue,CurrUnit,PriceType,CalcMode,MinPosSum,MultiUse", "tdCoupons", "CouponID=" + lCouponID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (rsCoupon.EOF) return 0;

			//Prüfen, ob Gutschein nur für bestimmten Belegbetrag gültig ist
			if (rsCoupon["MinPosSum"].cValue > 0)
			{
				// Below the minimum document sum the coupon is worth 0 rather than producing an
				// error.
				if (!gbCheckMinPosSum(oClientInfo, lCouponNumberID, cPosSum, bNetPrices, lTaxKey, sCurrUnit)) return 0;
			}

			decimal cCouponPrice;

			if (rsCoupon["CalcMode"].lValue == (int) PublicEnums.wfCouponCalcMode.Percentage) // Auftragsbetrag
			{
				// The percentage is taken from the document sum and is not converted for net or
				// gross: CouponValue 10 on 250 gives 25.
				cCouponPrice = cPosSum * rsCoupon["CouponValue"].cValue / 100;
			}
			else // --> Festbetrag
			{
				if (rsCoupon["MultiUse"].lValue == (int) PublicEnums.wfCouponMultiUse.FloatingContent)
				{
					//Betrag des Gutscheins holen
					cCouponPrice = DataMethods.gcGetDBValue(oClientInfo, "SumCurrentValue", "tdCouponNumbers", "NumberID=" + lCouponNumberID, 0);

					//In der richtigen Währung ?
					if (sCurrUnit != rsCoupon["CurrUnit"].sValue) cCouponPrice = Currencies.gcCurrConvert(oClientInfo, cCouponPrice, DateTime.Today, rsCoupon["CurrUnit"].sValue, 0, sCurrUnit, 0, true);

					//Nicht mehr als den Belegpreis
					if (lTaxKey == 0)
					{
						//Bruttobelegsumme verwenden --> Steuern vorher eingerechnet !!!
						if (cCouponPrice > cSumGross) cCouponPrice = cSumGross;
					}
					else
					{
						//Nettobelegsumme verwenden
						if (cCouponPrice > cPosSum) cCouponPrice = cPosSum;
					}
				}
				else
				{
					cCouponPrice = rsCoupon["CouponValue"].cValue;

					//Ggfs. umrechnen
					if (sCurrUnit != rsCoupon["CurrUnit"].sValue) cCouponPrice = Currencies.gcCurrConvert(oClientInfo, cCouponPrice, DateTime.Today, rsCoupon["CurrUnit"].sValue, 0, sCurrUnit, 0, true);
				}

				//Jetzt ggfs. in Netto oder Brutto umrechnen. NetPreis/BruttoPreis
				//in Richtung Steuerschlüssel
				if (bNetPrices && rsCoupon["PriceType"].lValue != (int) PublicEnums.wfTaxPriceTypes.NetPrice)
				{
					cCouponPrice = cCouponPrice - Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cCouponPrice, false);
				}
				else if (!bNetPrices && rsCoupon["PriceType"].lValue == (int) PublicEnums.wfTaxPriceTypes.NetPrice)
				{
					cCouponPrice = cCouponPrice + Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cCouponPrice, true);
				}
			}
			cCouponPrice = Currencies.gcCurrRound(oClientInfo, cCouponPrice, sCurrUnit);
			return cCouponPrice;
		}

		/// <summary>
		/// Gibt den Wert eines Gutscheins zurück wenn er verkauft wird mit dem der Artikel verkauft wird. 
		/// </summary>
		/// <param name="oClientInfo">Clientinfos</param>
		/// <param name="lCouponNumberID">Gutschein-Nummern-Datensatz ID</param>
		/// <param name="bNetPrices">Prüfung Netto oder Brutto?</param>
		/// <param name="lTaxKey">Steuerschlüssel, wenn 0 -> Brutto</param>
		/// <param name="sCurrUnit">Währung des Beleges</param>
		public static decimal gcGetCouponSalesPrice(ClientInfo oClientInfo, int lCouponNumberID, bool bNetPrices, int lTaxKey, string sCurrUnit)
		{
			//Couponsatz holen
			int lCouponID = glGetCouponID(oClientInfo, lCouponNumberID);
			if (lCouponID == 0) return 0;

			decimal cCouponPrice;
			Recordset rsCoupon = DataMethods.grsGetDBRecordset(oClientInfo, "CouponValue,CurrUnit,PriceType,CalcMode,MultiUse", "tdCoupons", "CouponID=" + lCouponID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (rsCoupon.EOF) return 0;

			// Artikelpreis
			if (rsCoupon["CalcMode"].lValue == (int) PublicEnums.wfCouponCalcMode.Percentage) // Auftragsbetrag
			{
				// Percentage coupons have no fixed sales price, so selling one is priced at 0.
				return 0;
			}

			// Festbetrag
			cCouponPrice = rsCoupon["CouponValue"].cValue;

			//Ggfs. umrechnen
			if (sCurrUnit != rsCoupon["CurrUnit"].sValue) cCouponPrice = Currencies.gcCurrConvert(oClientInfo, cCouponPrice, DateTime.Today, rsCoupon["CurrUnit"].sValue, 0, sCurrUnit, 0, true);

			//Jetzt ggfs. in Netto oder Brutto umrechnen. NetPreis/BruttoPreis
			//in Richtung Steuerschlüssel
			if (bNetPrices && rsCoupon["PriceType"].lValue != (int) PublicEnums.wfTaxPriceTypes.NetPrice)
			{
				cCouponPrice = cCouponPrice - Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cCouponPrice, false);
			}
			else if (!bNetPrices && rsCoupon["PriceType"].lValue == (int) PublicEnums.wfTaxPriceTypes.NetPrice)
			{
				cCouponPrice = cCouponPrice + Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cCouponPrice, true);
			}

			cCouponPrice = Currencies.gcCurrRound(oClientInfo, cCouponPrice, sCurrUnit);
			return cCouponPrice;
		}

		/// <summary>
		/// Mehrfach-Gutschein: Prüft, ob der aktuell verwendete Positionspreis vom Wert des Bestellten Gutscheins abgedeckt wird.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="lCouponNumberID">ID des Gutscheins in TdCouponNumbers</param>
		/// <param name="lSalesOrderPosID">ID der Auftragsposition</param>
		/// <param name="cPrice">aktuell verwendeter Positionspreis</param>
		/// <param name="sCurrUnit">Währung</param>
		/// <param name="dCurrRate">Umrechnungsfaktor</param>
		/// <param name="cCurrentValue">die aktuell verfügbare IstMenge des Gutscheins (Rückgabewert)</param>
		/// <param name="sCouponCurrUnit">die IstWährung des Gutscheins (Rückgabewert)</param>
		public static bool gbCheckCouponPrice(ClientInfo oClientInfo, int lCouponNumberID, int lSalesOrderPosID, decimal cPrice, string sCurrUnit, double dCurrRate, ref decimal cCurrentValue, ref string sCouponCurrUnit)
		{
			return gbCheckCouponPrice(oClientInfo, lCouponNumberID, lSalesOrderPosID, cPrice, sCurrUnit, dCurrRate, ref cCurrentValue, ref sCouponCurrUnit, 0);
		}

		/// <summary>
		/// Mehrfach-Gutschein: Prüft, ob der aktuell verwendete Positionspreis vom Wert des Bestellten Gutscheins abgedeckt wird.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="lCouponNumberID">ID des Gutscheins in TdCouponNumbers</param>
		/// <param name="lSalesOrderPosID">ID der Auftragsposition</param>
		/// <param name="cPrice">aktuell verwendeter Positionspreis</param>
		/// <param name="sCurrUnit">Währung</param>
		/// <param name="dCurrRate">Umrechnungsfaktor</param>
		/// <param name="cCurrentValue">die aktuell verfügbare IstMenge des Gutscheins (Rückgabewert)</param>
		/// <param name="sCouponCurrUnit">die IstWährung des Gutscheins (Rückgabewert)</param>
		/// <param name="lMainPosID">Hauptposition dieser Position !!! nur belegen, wenn zugeschlagene Positionen gemeint sind</param>
		public static bool gbCheckCouponPrice(ClientInfo oClientInfo, int lCouponNumberID, int lSalesOrderPosID, decimal cPrice, string sCurrUnit, double dCurrRate, ref decimal cCurrentValue, ref string sCouponCurrUnit, int lMainPosID)
		{
			return gbCheckCouponPrice(oClientInfo, lCouponNumberID, lSalesOrderPosID, cPrice, sCurrUnit, dCurrRate, ref cCurrentValue, ref sCouponCurrUnit, lMainPosID, 0);
		}

		/// <summary>
		/// Mehrfach-Gutschein: Prüft, ob der aktuell verwendete Positionspreis vom Wert des Bestellten Gutscheins abgedeckt wird.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="lCouponNumberID">ID des Gutscheins in TdCouponNumbers</param>
		/// <param name="lSalesOrderPosID">ID der Auftragsposition</param>
		/// <param name="cPrice">aktuell verwendeter Positionspreis</param>
		/// <param name="sCurrUnit">Währung</param>
		/// <param name="dCurrRate">Umrechnungsfaktor</param>
		/// <param name="cCurrentValue">die aktuell verfügbare IstMenge des Gutscheins (Rückgabewert)</param>
		/// <param name="sCouponCurrUnit">die IstWährung des Gutscheins (Rückgabewert)</param>
		/// <param name="lMainPosID">Hauptposition dieser Position !!! nur belegen, wenn zugeschlagene Positionen gemeint sind</param>
		/// <param name="lReferencePosID">Referenzposition derzeit nur belegen, wenn zugeschlagene Positionen gemeint sind</param>
		public static bool gbCheckCouponPrice(ClientInfo oClientInfo, int lCouponNumberID, int lSalesOrderPosID, decimal cPrice, string sCurrUnit, double dCurrRate, ref decimal cCurrentValue, ref string sCouponCurrUnit, int lMainPosID, int lReferencePosID)
		{
			//Couponsatz holen
			int lCouponID = glGetCouponID(oClientInfo, lCouponNumberID);
			if (lCouponID == 0) return false;

			Recordset rsCoupon = DataMethods.grsGetDBRecordset(oClientInfo, "CurrUnit,MultiUse", "tdCoupons", "CouponID=" + lCouponID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (rsCoupon.EOF) return false;

			// Only FloatingContent coupons carry a balance; every other kind passes this check.
			if (rsCoupon["MultiUse"].lValue != (int) PublicEnums.wfCouponMultiUse.FloatingContent) return true;

			//Währung merken
			sCouponCurrUnit = rsCoupon["CurrUnit"].sValue;

			//Betrag des Gutscheins holen
			cCurrentValue = CouponNumberMethods.gcGetCurrentCouponNumberValue(oClientInfo, lCouponNumberID, lSalesOrderPosID, lMainPosID, lReferencePosID);

			//In der Währung des Gutscheins umrechnen
			cPrice = Currencies.gcCurrConvert(oClientInfo, cPrice, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, dCurrRate, sCouponCurrUnit, 0, true);

			//Prüfen
			if (cPrice > cCurrentValue) return false;
			return true;
		}

		#endregion  Nummernkreise


	}

	#endregion  Methodenklasse

}
