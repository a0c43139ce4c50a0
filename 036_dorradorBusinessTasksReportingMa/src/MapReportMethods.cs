/*
 * Looks up latitude and longitude for addresses through an external geocoding web service,
 * computes distances between coordinates, and prepares and selects the address rows for a map
 * report. gbGetCoordinates loads or receives an address and calls gbGetCoordinatesType repeatedly
 * with fewer fields each time; gbGetCoordinatesType hands each attempt to the MapQuest or the
 * Nominatim request method. Every request outcome is written to tdMapCoordinatesRequestLog by
 * mWriteMapRequestLog. For the report, gbFillTempMapReportData must run before goRSGetReportData,
 * because it rebuilds the current user's rows in tsTempMapReportAddressInfos with HasXxxData flags
 * and marker symbol and colour. goRSGetReportData joins those rows whenever the task, contact,
 * offer or confirmation filter is on, and both methods read their settings from the same dialog
 * XML node.
 */
using System;
using System.Net;
using System.IO;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;

using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using Xml = dorrador.Sys.Xml;
using Permissions = dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Reporting.MapReports
{
	/// <summary>
	/// Holds only static methods and no fields, so calls share state only through database tables,
	/// the session cache and the process-wide ServicePointManager settings changed before Nominatim
	/// requests.
	/// </summary>
	public class MapReportMethods
	{
		/// <summary>
		/// Returns the code key that gbGetCoordinates uses to pick the service and that
		/// gbGetCoordinatesMapQuest appends to its request; as written it returns an empty string
		/// for any client.
		/// </summary>
		public static string gsGetMapQuestCodeKey(ClientInfo oClientInfo)
		{
			return "";
		}

		/// <summary>
		/// Returns an empty string regardless of oClientInfo.
		/// </summary>
		public static string gsGetMapQuestMapKey(ClientInfo oClientInfo)
		{
			return "";
		}
		
		/// <summary>
		/// Ermittelt die Koordinaten der Adresse mit der ID lAddressID (Mapquest-API oder openstreetmap)
		/// </summary>
		/// <param name="lAddressID">Die ID der Adresse</param>
		/// <param name="cLat">Breitengrad</param>
		/// <param name="cLong">Längengrad</param>
		public static bool gbGetCoordinates(ClientInfo oClientInfo, int lAddressID, ref decimal cLat, ref decimal cLong)
		{
			// Reads street, postal code, city and country name for one address; the LEFT JOIN
			// keeps the address even when its Country value has no matching tdCountries row.
			Recordset orsAddress =  DataMethods.grsGetDBRecordset(oClientInfo, "Street,PostalCode,City,CountryDesc",  "tdAddresses a LEFT JOIN tdCountries c on a.Country=c.CountryID", "AddressID=" + lAddressID.ToString());

			// An AddressID with no row gives EOF, so both coordinates are set to 0 and false is
			// returned without any web request.
			if (!orsAddress.EOF)
				return gbGetCoordinates(oClientInfo, lAddressID, orsAddress["Street"].sValue, orsAddress["PostalCode"].sValue,orsAddress["City"].sValue, orsAddress["CountryDesc"].sValue, ref cLat, ref cLong);
			else
			{
				cLat = 0; cLong = 0;
				return false;
			}
		}

		/// <summary>
		/// Ermittelt die Koordinaten der Adresse mit der ID lAddressID (Mapquest-API oder openstreetmap)
		/// </summary>
		/// <param name="lAddressID">Die ID der Adresse</param>
		/// <param name="sStreet">Die Straße</param>
		/// <param name="sPostalCode">Die Postleitzahl</param>
		/// <param name="sCity">Der Ort</param>
		/// <param name="sCountryDesc">Die Länderbezeichnung</param>
		/// <param name="cLat">Breitengrad</param>
		/// <param name="cLong">Längengrad</param>
		public static bool gbGetCoordinates(ClientInfo oClientInfo, int lAddressID, string sStreet, string sPostalCode, string sCity, string sCountryDesc, ref decimal cLat, ref decimal cLong)
		{
			// Stays false until one of the attempts below succeeds; cLat and cLong are written
			// only by the request methods.
			bool returnValue = false;
            // The code key decides the service below; the city check that follows returns false
            // before any request and leaves cLat and cLong exactly as the caller passed them,
            // unlike the unknown-ID case in the overload above, which zeroes them.
            string sCodeKey = gsGetMapQuestCodeKey(oClientInfo); 
			//nur, wenn auch Ort angegeben wurde
			if (sCity.bIsNullOrEmpty())
				return false;

			// 1 routes every attempt to gbGetCoordinatesMapQuest and 0 routes it to
			// gbGetCoordinatesNominatim; the choice is made once and holds for all five attempts.
			int lServiceType;
			if( sCodeKey.bIsNotNullOrEmpty())
				lServiceType = 1;
			else
				lServiceType = 0;
			
			// 1. Versuch: Alle Informationen vorhanden
			returnValue = gbGetCoordinatesType(oClientInfo, lAddressID, sStreet, sPostalCode, sCity, sCountryDesc, ref cLat, ref cLong, lServiceType);

			// 2. Versuch: ohne PLZ
			if (!returnValue)
				returnValue = gbGetCoordinatesType(oClientInfo, lAddressID, sStreet, "", sCity, sCountryDesc, ref cLat, ref cLong, lServiceType);

			// 3. Versuch: Straße wurde nicht gefunden
			if (!returnValue)
				returnValue = gbGetCoordinatesType(oClientInfo, lAddressID, "", sPostalCode, sCity, sCountryDesc, ref cLat, ref cLong, lServiceType);

			// 4. Versuch: PLZ wurde nicht gefunden
			if (!returnValue)
				returnValue = gbGetCoordinatesType(oClientInfo, lAddressID, "", "", sCity, sCountryDesc, ref cLat, ref cLong, lServiceType);

			// 5. Versuch: Ort wurde nicht gefunden -> Vermutlich ist der Name des Ortes fehlerhaft aufgeführt
			if (!returnValue)
				returnValue = gbGetCoordinatesType(oClientInfo, lAddressID, "", sPostalCode, "", sCountryDesc, ref cLat, ref cLong, lServiceType);

			// Each later attempt runs only when the previous one returned false, so there are at
			// most five lookups, and on Nominatim each can add its own retry without street.
			// Example: if street plus postal code plus city fails but street plus city succeeds,
			// attempts three to five never run. The last attempt drops the city and keeps only
			// postal code and country.
			return returnValue;
		}
		
		/// <summary>
		/// Pure dispatch on lServiceType: 1 goes to MapQuest, any other value goes to Nominatim,
		/// with all arguments passed through unchanged.
		/// </summary>
		public static bool gbGetCoordinatesType(ClientInfo oClientInfo, int lAddressID, string sStreet, string sPostalCode, string sCity, string sCountry, ref decimal cLat, ref decimal cLong, int lServiceType)
		{
			if( lServiceType == 1)
				return gbGetCoordinatesMapQuest(oClientInfo, lAddressID, sStreet, sPostalCode, sCity, sCountry, ref cLat, ref cLong);
			else
				return gbGetCoordinatesNominatim(oClientInfo, lAddressID, sStreet, sPostalCode, sCity, sCountry, ref cLat, ref cLong);

		}

		/// <summary>
		/// Turns German umlauts and sharp s into two-letter ASCII forms, for example Müllerstraße
		/// becomes Muellerstrasse; oClientInfo is not read, and only the MapQuest path calls this.
		/// </summary>
		private static string sReplaceUmlaute(ClientInfo oClientInfo, string sText)
		{
			sText = sText.Replace("ä", "ae");
			sText = sText.Replace("ü", "ue");
			sText = sText.Replace("ö", "oe");
			sText = sText.Replace("Ä", "Ae");
			sText = sText.Replace("Ü", "Ue");
			sText = sText.Replace("Ö", "Oe");
			sText = sText.Replace("ß", "ss");

			return sText;
		}

		/// <summary>
		/// Ermittelt die Koordinaten der Adresse mit der ID lAddressID (Mapquest-API)	
		/// </summary>
		/// <param name="lAddressID">Die ID der Adresse</param>
		/// <param name="sStreet">Die Straße</param>
		/// <param name="sPostalCode">Die Postleitzahl</param>
		/// <param name="sCity">Der Ort</param>
		/// <param name="cLat">Breitengrad</param>
		/// <param name="cLong">Längengrad</param>
		public static bool gbGetCoordinatesMapQuest(ClientInfo oClientInfo, int lAddressID, string sStreet, string sPostalCode, string sCity, string sCountry, ref decimal cLat, ref decimal cLong)
		{
			// A new WebClient is created for each call, and the user-agent header below is
			// attached to it before the request is sent.
			WebClient orqRequest = new WebClient();
			XmlDocument oXmlDomCopy = null;
			bool bOK = false;
			string sResponse;

			// Started before the query is built, so every logged ElapsedMilliseconds covers
			// preparation, the web request and the parsing up to the moment of logging.
			Stopwatch oStopWatch = new Stopwatch();
			oStopWatch.Start();

			// In dieser Angabe steckt die Browsererkennung des Requests beim Mapping Provider!!
			// user-agent-Header, begrenzter text, wichtig!
			orqRequest.Headers.Add("user-agent", string.Format("geoclient / geo-support@mailhost.example / {0}", oClientInfo.oClientProperties.get_sCurrentDatabase(false)));

			// Werte säubern
			sStreet = sStreet.Replace("str.", "strasse");
			// The replace above is case-sensitive and matches anywhere in the text, so 'Hauptstr.
			// 5' becomes 'Hauptstrasse 5' before the umlauts are converted.
			sStreet = sReplaceUmlaute(oClientInfo, sStreet);
			sCity = sReplaceUmlaute(oClientInfo, sCity);
			// The country name is converted as well; 'Schweiz' and 'Deutschland' contain no
			// umlauts, so the country switch further down still matches them.
			sCountry = sReplaceUmlaute(oClientInfo, sCountry);
			
			// Builds a comma-separated location from separately URL-encoded parts: street, then
			// postal code and city, or whichever of those two exists, then country. Example:
			// 'Hauptstrasse 5', '10115', 'Berlin', 'Deutschland' gives the encoded forms of
			// 'Hauptstrasse 5', '10115 Berlin' and 'Deutschland', joined by literal commas.
			string sAddress = "";
			// Query aufbauen
			if (sStreet.Length > 0) sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sStreet);
			// Postal code and city are encoded as one part with a space between them; with only
			// one of them, the branches below add that one alone.
			if (sCity.Length > 0 && sPostalCode.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sPostalCode + " " + sCity);
			}
			else if (sCity.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sCity);
			}
			else if (sPostalCode.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sPostalCode);
			}
			if (sCountry.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sCountry);
			}
			// When no part was set, it writes a log row with empty URL and response, zeroes both
			// coordinates and returns true; a true result ends gbGetCoordinates' sequence of
			// attempts.
			if (sAddress.Length == 0)
			{
				mWriteMapRequestLog(oClientInfo, lAddressID, "", oStopWatch.ElapsedMilliseconds, "", "Keine Adressdaten vorhanden");
				cLat = 0;
				cLong = 0;
				return true;
			}

			// The key is fetched again here, so the method also reports a missing key when called
			// directly rather than through gbGetCoordinates.
			string sKey = MapReportMethods.gsGetMapQuestCodeKey(oClientInfo);

			if (sKey.bIsNullOrEmpty())
			{
				// A missing key is logged and yields coordinates 0/0 with false, so the next
				// attempt in gbGetCoordinates still runs.
				mWriteMapRequestLog(oClientInfo, lAddressID, "", oStopWatch.ElapsedMilliseconds, "", "Kein MapQuestKey vorhanden");
				cLat = 0;
				cLong = 0;
				return false;
			}

			// maxResults=1 limits the reply to a single location, and outFormat=xml matches the
			// XML parsing below; sAddress is inserted as it stands because its parts are already
			// encoded.
			string sRequestURL = "http://open.mapquestapi.com/geocoding/v1/address?inFormat=kvp&outFormat=xml&location=" + sAddress + "&thumbMaps=false&maxResults=1&key=" + sKey;
			// der Schlüssel wird nicht mitprotokolliert
			string sLogURL = sRequestURL.Replace("&key=" + sKey, "&key=***");

			// Exceptions from the request, the stream reading or the outer parsing reach the catch
			// at the end, which adds the message to oClientInfo.oErrors without a log row and
			// returns false; errors while reading the location fields are caught by the inner
			// handler instead.
			try
			{
			
				// OpenRead performs the HTTP GET with the headers set above, and the whole body is
				// then read into one string.
				Stream oStream = orqRequest.OpenRead(sRequestURL);
				StreamReader orsrReader = new StreamReader(oStream);

				sResponse = orsrReader.ReadToEnd();
				
				// An empty body is logged as no XML received and leaves bOK false.
				if (sResponse.Length > 0)
				{	
					oXmlDomCopy = new XmlDocument();
					// loadXML reports a parse failure through its return value, which leads to the
					// 'xml konnte nicht geladen werden' log entry instead of an exception.
					if (oXmlDomCopy.loadXML(sResponse))
					{
						// The results element may sit anywhere in the document; if it is missing,
						// 'kein results' is logged.
						XmlNode orResults = oXmlDomCopy.selectSingleNode("//results");

						if (orResults != null)
						{
                            // A results element without a child means the service found nothing;
                            // that case is not logged and the method returns false.
                            XmlNode orFirstChild = orResults.firstChild();

							if (orFirstChild != null)
							{
								try
								{
									// These paths start with //, which in XPath searches the whole
									// document rather than only orFirstChild's subtree; with
									// maxResults=1 there is a single location to find.
									if (orFirstChild.selectSingleNode("//result/locations/location") != null)
									{
										string sGeoCodeQuality = "";
										string sGeoCodeQualityCode = "";
										// If adminArea1 or postalCode is missing, reading .text on
										// the missing node throws, and the inner catch logs the
										// exception with its stack trace.
										string sAdminArea1 = orFirstChild.selectSingleNode("//result/locations/location/adminArea1").text;
										string sPostalCode1 = orFirstChild.selectSingleNode("//result/locations/location/postalCode").text;
										string sCountryCode = "";
										// Only these two country names get a code; any other name
										// leaves sCountryCode empty, and the country check below
										// then lets every answer pass.
										switch (sCountry)
										{

											case "Schweiz":
												sCountryCode = "CH";
												break;
											case "Deutschland":
												sCountryCode = "DE";
												break;
										}
										//Falls Landescode oder PLZ vorhanden, muss der Mapquest-Code dazu passen
										if (sCountryCode.bIsNullOrEmpty() || sAdminArea1 == sCountryCode)
										{
											// An exact string comparison; attempts that pass an
											// empty postal code skip it, so the service's postal
											// code is accepted as it is.
											if (sPostalCode.bIsNullOrEmpty() || sPostalCode == sPostalCode1)
											{
												sGeoCodeQuality = orFirstChild.selectSingleNode("//result/locations/location/geocodeQuality").text;
												sGeoCodeQualityCode = orFirstChild.selectSingleNode("//result/locations/location/geocodeQualityCode").text;

												string sLat = "";
												sLat = orFirstChild.selectSingleNode("//result/locations/location/latLng/lat").text;
												// The service sends a dot as decimal separator,
												// which is swapped for the current culture's
												// currency decimal separator before gcCCur converts
												// the text, for example '52.52' becomes '52,52'
												// under a German culture.
												sLat = sLat.Replace(".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);
												cLat = dorrador.Sys.Tools.DataTypeFunctions.gcCCur(sLat);

												// sLat is reused for the longitude text, which gets
												// the same separator conversion.
												sLat = orFirstChild.selectSingleNode("//result/locations/location/latLng/lng").text;
												sLat = sLat.Replace(".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);
												cLong = dorrador.Sys.Tools.DataTypeFunctions.gcCCur(sLat);
												
												// This is the only place bOK becomes true: the
												// location was found and the country and postal code
												// checks passed.
												bOK = true;
												mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "Daten ok");
											}
											else
											{

												mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "PLZ falsch");
											}
										}
										else
											mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "Land falsch");
									}
									else
									{
										
										mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "locations/location not ok");
									}
								}
								catch (Exception exx)
								{
									// The exception text and stack trace go only to the request
									// log; bOK stays false and the outer catch is not reached.
									mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, exx.Message + " " + exx.StackTrace);
								}
							}
						else
							mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "kein results");
						}
						else
							mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "xml konnte nicht geladen werden");
					} else
						mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "xml konnte nicht geladen werden");
				}
				else
					mWriteMapRequestLog(oClientInfo, lAddressID, sLogURL, oStopWatch.ElapsedMilliseconds, sResponse, "kein XML empfangen");

				// Closed only after all parsing and logging on the normal path has finished.
				oStream.Close();
				orsrReader.Close();
			}
			catch (Exception err)
			{
				// Request failures such as network errors or HTTP error codes end up here and are
				// reported through oClientInfo.oErrors.
				oClientInfo.oErrors.bAdd("Geo-Daten-Abruf: Fehler beim Abruf: " + err.Message);
				return false;
			}
			// True only when coordinates were parsed and checked; every other outcome has already
			// been logged above.
			return bOK;

		}
		
		/// <summary>
		/// Inserts one row for each request outcome and then deletes this address's rows older than
		/// one hour, so the table keeps only recent history per address. ElapsedMilliseconds comes
		/// from the caller's stopwatch, and on the Nominatim path it includes the wait before the
		/// request.
		/// </summary>
		private static void mWriteMapRequestLog(ClientInfo oClientInfo, int lAddressID, string sRequestURL, long lElapsedMilliseconds, string sResponseXML, string sLogMessage)
		{
			// The new MapRequestID comes from the shared record-ID counter for this table, not
			// from an identity column.
			int lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdMapCoordinatesRequestLog");

			string sSQL =
			
				" INSERT INTO tdMapCoordinatesRequestLog (MapRequestID,AddressID,RequestURL,ElapsedMilliseconds,ResponseXML,LogMessage,RequestTime)  " +


				" VALUES (" + lLogID.ToString() + "," +
				lAddressID.ToString() + "," +
				DataTools.gsStr2Sql(sRequestURL) + "," +
				lElapsedMilliseconds.ToString() + "," +
				DataTools.gsStr2Sql(sResponseXML) + "," +
				DataTools.gsStr2Sql(sLogMessage) + ",getdate())";

			// Text values are quoted through DataTools.gsStr2Sql, and RequestTime is taken from
			// the database server's getdate().
			DataMethods2.glDBExecute(oClientInfo, sSQL);
			// Runs after the insert, so the new row survives; example: for this AddressID a row
			// from 61 minutes ago is removed and one from 59 minutes ago stays.
			DataMethods2.glDBDelete(oClientInfo, "tdMapCoordinatesRequestLog", "AddressID=" + lAddressID.ToString() + " AND RequestTime<DATEADD(hour,-1,getdate())");
		}

		/// <summary>
		/// Ermittelt die Koordinaten der Adresse mit der ID lAddressID (openstreetmap)	
		/// </summary>
		/// <param name="lAddressID">Die ID der Adresse</param>
		/// <param name="sStreet">Die Straße</param>
		/// <param name="sPostalCode">Die Postleitzahl</param>
		/// <param name="sCity">Der Ort</param>
		/// <param name="cLat">Breitengrad</param>
		/// <param name="cLong">Längengrad</param>
		public static bool gbGetCoordinatesNominatim(ClientInfo oClientInfo, int lAddressID, string sStreet, string sPostalCode, string sCity, string sCountry, ref decimal cLat, ref decimal cLong)
		{
			// A new WebClient is created for each call, including the recursive retry without
			// street below.
			WebClient orqRequest = new WebClient();
			XmlDocument oXmlDomCopy = null;

			
			// Started before the wait further down, so the logged ElapsedMilliseconds includes the
			// 2 or 10 second sleep.
			Stopwatch oStopWatch = new Stopwatch();
			oStopWatch.Start();

			// In dieser Angabe steckt die Browsererkennung des Requests beim Mapping Provider!!
			// user-agent-Header, begrenzter text, wichtig!
			orqRequest.Headers.Add("user-agent", string.Format("geoclient / geo-support@mailhost.example / {0}", oClientInfo.oClientProperties.get_sCurrentDatabase(false)));

			// Unlike the MapQuest path, umlauts are not converted here; the street is changed only
			// when it is non-empty.
			string sAddress = "";
			if (sStreet.Length > 0)
			{
				//wenn Street = "str." -> Abruf der Daten dauert sehr lange
				sStreet = sStreet.Replace("str.", "strasse");

				// The street is encoded on its own and starts the comma-separated query.
				sAddress = dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sStreet);
			}
			// The same postal code and city logic as the MapQuest path: one encoded 'postal city'
			// part, or whichever of the two is present.
			if (sCity.Length > 0 && sPostalCode.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sPostalCode + " " + sCity);
			}
			else if (sCity.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sCity);
			}
			else if (sPostalCode.Length > 0)
			{
				if (sAddress.Length > 0) sAddress += ",";
				sAddress += dorrador.Sys.Tools.StringFunctions.gsEncodeStringURL(sPostalCode);
			}
			// country code in kleinbuchstaben
			switch(dorrador.Sys.Tools.StringFunctions.LCase(sCountry))
			{
				// The lower-cased country is compared with one-letter codes, so 'D', 'A' and 'F'
				// in any case become 'de', 'at' and 'fr'; any other value, such as a full country
				// name, is passed on as it was entered.
				case "d":
					sCountry = "de";
					break;
				case "a":
					sCountry = "at";
					break;
				case "f":
					sCountry = "fr";
					break;
			}
			// The country is appended as a separate countrycodes parameter rather than as part of
			// q.
			if(sCountry.Length > 0)
				sAddress += "&countrycodes=" + sCountry;
			// With nothing to send, this is logged and false is returned while cLat and cLong stay
			// unchanged, unlike the MapQuest path, which returns true with 0/0.
			if (sAddress.Length == 0)
			{
				mWriteMapRequestLog(oClientInfo, lAddressID, "", oStopWatch.ElapsedMilliseconds, "", "Keine Adressdaten vorhanden");
				return false;
			}
			// Nutzungsbedingungen Abruf: maximal 1 Abruf pro Sekunde pro IP
			// http://wiki.openstreetmap.org/wiki/Nominatim_usage_policy
			
			// API gibt nach weniger als 10 Sekunden keine Daten zurück. Test mit größerem Sleep vorher liefert Daten
			if (oClientInfo.oSessionCache.gsGetValue("GeoCode", "GetGeoData", "FromService", "") == "-1")
				Thread.Sleep(10000);
			else
				Thread.Sleep(2000);

			// Every request follows the wait above: 10 seconds when the session cache entry
			// GeoCode/GetGeoData/FromService is "-1", otherwise 2 seconds; the retry without
			// street below waits again.
			string sRequestURL = "https://nominatim.openstreetmap.org/search?format=xml&email=geo-support@mailhost.example&q=" + sAddress + "&limit=1";
			bool bOK = false;
			// A before-event handler can change the request URL; it is read back from the 'URL'
			// property right after the event, and an empty string results if the property is gone.
			var oParameters = new Sys.Tools.DynamicObject();
			oParameters.set_Prop("AdressID", lAddressID);
			oParameters.set_Prop("URL", sRequestURL);

			//Event
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MapReportMethods", "GetCoordinatesNominatim", "", oParameters);
			sRequestURL = oParameters.get_sProp("URL", "");

			// Exceptions from the request or the outer parsing go to the catch at the end, which
			// adds the message to oClientInfo.oErrors and returns false without a log row.
			try
			{
				//es soll zunächst TLS 1.2 verwendet werden -> muss bei einigen Systemen explizit gesetzt werden, da der Standard Protokolltypen verwendet werden sollte
				ServicePointManager.Expect100Continue = true;
				// ServicePointManager settings are static, so this fixes TLS 1.2 and
				// Expect100Continue for every later request made in this process, not just this
				// one.
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

				// OpenRead sends the GET with the user-agent header set above, and the full
				// response body is read into sResponse.
				Stream oStream = orqRequest.OpenRead(sRequestURL);
				StreamReader orsrReader = new StreamReader(oStream);

				string sResponse = orsrReader.ReadToEnd();

				// An empty body is logged as 'kein XML' and the method returns false.
				if (sResponse.Length > 0)
				{
					oXmlDomCopy = new XmlDocument();
					if (oXmlDomCopy.loadXML(sResponse))
					{
						// The root element holding the search hits; its first child element
						// carries the lat and lon attributes read below.
						XmlNode orResults = oXmlDomCopy.selectSingleNode("//searchresults");

						if (orResults != null)
						{
							// With limit=1 there is at most one hit, so a missing first child
							// means nothing was found.
							XmlNode orFirstChild = orResults.firstChild();

							if (orFirstChild != null)
							{
								try
								{
									string sLatLong = "";
									// The lat and lon attributes use a dot as decimal separator,
									// which is converted to the current culture's currency
									// separator before gcCCur parses them.
									sLatLong = orFirstChild.getAttribute("lat");
									sLatLong = sLatLong.Replace(".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);
									cLat = dorrador.Sys.Tools.DataTypeFunctions.gcCCur(sLatLong);

									sLatLong = orFirstChild.getAttribute("lon");
									sLatLong = sLatLong.Replace(".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);
									cLong = dorrador.Sys.Tools.DataTypeFunctions.gcCCur(sLatLong);

									// After-event handlers receive the parsed coordinates together
									// with the document and the hit node and may overwrite Lat and
									// Long; if they remove the properties, the defaults of 0 are
									// used.
									oParameters = new DynamicObject();
									oParameters.set_Prop("AdressID", lAddressID);
									oParameters.set_Prop("Xml", oXmlDomCopy);
									oParameters.set_Prop("FirstChild", orFirstChild);
									oParameters.set_Prop("Lat", cLat);
									oParameters.set_Prop("Long", cLong);
									SysEvents.gbRaiseAfterEventObject(oClientInfo, "MapReportMethods", "GetCoordinatesNominatim", "", oParameters);
									cLat = oParameters.get_cProp("Lat", 0M);
									cLong = oParameters.get_cProp("Long", 0M);

									// Logs the URL as it was after the before-event, together with
									// the whole response, and only then marks success.
									mWriteMapRequestLog(oClientInfo, lAddressID, sRequestURL, oStopWatch.ElapsedMilliseconds, sResponse, "OK");
									bOK = true;
								}
								catch (Exception exx)
								{
									// Only the exception message is logged here, without stack
									// trace, and bOK stays false.
									mWriteMapRequestLog(oClientInfo, lAddressID, sRequestURL, oStopWatch.ElapsedMilliseconds, sResponse, exx.Message);
								}
							}
							else
							{
								//wenn mit Straßenangabe nichts gefunden wird, funzt die Suche ohne Straße manchmal doch
								if (sStreet.Length > 0)
								{
									// The retry passes an empty street, so it cannot recurse
									// again; it waits, requests and logs on its own. sCountry
									// already holds the converted code, and 'de', 'at' and 'fr'
									// pass the switch unchanged.
									bOK = gbGetCoordinatesNominatim(oClientInfo, lAddressID, "", sPostalCode, sCity, sCountry, ref cLat, ref cLong);
								}
								else
									mWriteMapRequestLog(oClientInfo, lAddressID, sRequestURL, oStopWatch.ElapsedMilliseconds, sResponse, "kein results");
							}
						}
						else
							mWriteMapRequestLog(oClientInfo, lAddressID, sRequestURL, oStopWatch.ElapsedMilliseconds, sResponse, "kein searchresults");
					}
					else
						mWriteMapRequestLog(oClientInfo, lAddressID, sRequestURL, oStopWatch.ElapsedMilliseconds, sResponse, "XML ungültig");
				}
				else
					mWriteMapRequestLog(oClientInfo, lAddressID, sRequestURL, oStopWatch.ElapsedMilliseconds, sResponse, "kein XML");

				// Runs after any recursive retry has finished, so both connections are open at the
				// same time during the retry.
				oStream.Close();
				orsrReader.Close();
			}
			catch (Exception err)
			{
				// Failures such as network errors or HTTP error codes end up here; a failure
				// inside the retry is handled by the retry's own catch.
				oClientInfo.oErrors.bAdd("Geo-Daten-Abruf: Fehler beim Abruf: " + err.Message);
				return false;
			}
			// True when the first hit's coordinates were parsed, or when the retry without street
			// succeeded.
			return bOK;
		}


		/// <summary>
		/// Great-circle distance in kilometres between two points in decimal degrees, using the
		/// spherical law of cosines; the central angle in degrees times 60 gives nautical miles,
		/// times 1.1515 statute miles, and times 1.609344 kilometres. Example: (0,0) to (0,1) gives
		/// an angle of 1°, so 60 × 1.1515 × 1.609344 ≈ 111.19 km.
		/// </summary>
		public static decimal gcGetDistance(decimal lat1, decimal lon1, decimal lat2, decimal lon2)
		{
			// Only the longitude difference enters the formula; the sign does not matter because
			// its cosine is used.
			decimal lDeltaLon = lon1 - lon2;
		
			double lDist = Math.Sin(cDeg2rad(lat1)) * Math.Sin(cDeg2rad(lat2)) + Math.Cos(cDeg2rad(lat1)) * Math.Cos(cDeg2rad(lat2)) * Math.Cos(cDeg2rad(lDeltaLon));
			// Rounding can push the cosine term slightly above 1 for identical or very close
			// points, where Math.Acos would return NaN; clamped, identical points give 0.
			lDist = Math.Acos(Math.Max(-1.0, Math.Min(1.0, lDist)));
			// The angle passes through decimal because cRad2deg takes a decimal argument; the
			// result is degrees as a double.
			lDist = cRad2deg(Convert.ToDecimal(lDist));
			lDist = lDist * 60 * 1.1515;

			// Entfernung in KM
			lDist = lDist * 1.609344;
			
			// Converted back to decimal to match the decimal coordinate type used elsewhere in
			// this class.
			return Convert.ToDecimal(lDist);
		}

		
		/// <summary>
		/// Degrees to radians for Math.Sin and Math.Cos, for example 180 gives π.
		/// </summary>
		private static double cDeg2rad(decimal deg)
		{
			return (double)deg * Math.PI / 180.0;
		}


		
		/// <summary>
		/// Radians to degrees, the inverse of cDeg2rad, for example π gives 180.
		/// </summary>
		private static double cRad2deg(decimal rad)
		{
			return (double)rad / Math.PI * 180.0;
		}
	
		// #########################################################
		//      Routinen für die Reportvorbereitung					
		// #########################################################

		
		public static bool gbFillTempMapReportData(ClientInfo oClientInfo, XmlNode oDlgNode)
		{

			// Fills the current user's marker data for the map report and always returns true. It
			// first deletes all of this user's rows, so each run starts fresh; rows of other users
			// are keyed by UserInitials and stay untouched.
			DataMethods2.glDBDelete(oClientInfo, "tsTempMapReportAddressInfos", "UserInitials=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser));
            // Category switches from the dialog checkboxes, parsed with gbCBool; they decide which
            // marker settings below build a query.
            bool bUseTasks, bUseOpenOffers, bUseOrderConfirmations;

            bUseTasks = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseTasks",""));
            bool bUseSalesContacts = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseSalesContacts",""));
            bUseOpenOffers = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseOpenOffers",""));
            bUseOrderConfirmations = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseOrderConfirmations",""));

            // One date range from the dialog serves tasks, sales contacts and orders alike.
            string sTasksSalesContactsDateFrom = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtTasksSalesContactsDateFrom","");
            string sTasksSalesContactsDateTo = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtTasksSalesContactsDateTo","");

            // Compared below with 'OnlyWithoutContacts' and 'Hide' to switch the with-contacts and
            // without-contacts settings on or off.
            string sShowNoSalesContacts = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboShowNoSalesContacts","");

            // Sub-filters for tasks; each one has an effect only when chkUseTasks is also checked.
            bool bUseOpenTasks = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkOpenTasks",""));
            bool bUseDueTasks = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkDueTasks",""));
            bool bUseNoTasks = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkNoTasks",""));
            bool bUseFinishedTasks = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkFinishedTasks",""));

            // Date conditions are collected per table so that each uses its own column:
            // t.TaskDueDate for tasks and tdSalesOrders.OrderDate for orders.
            string sTasksClause = "";
            string sSalesContactClause = "";
            string sOrdersClause = "";
            

            // Text that is not a valid date is ignored, leaving that bound open; the upper bound
            // below is compared with <=.
            if (DataTypeFunctions.IsDate(sTasksSalesContactsDateFrom))
            {
                sTasksClause = DataTools.gsClauseAnd(sTasksClause, "t.TaskDueDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateFrom)));

                sSalesContactClause = DataTools.gsClauseAnd(sSalesContactClause, "sc.ContactDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateFrom)));

                sOrdersClause = DataTools.gsClauseAnd(sOrdersClause, "tdSalesOrders.OrderDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateFrom)));
            }
            if (DataTypeFunctions.IsDate(sTasksSalesContactsDateTo))
            {
                sTasksClause = DataTools.gsClauseAnd(sTasksClause, "t.TaskDueDate<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateTo)));

                sSalesContactClause = DataTools.gsClauseAnd(sSalesContactClause, "sc.ContactDate<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateTo)));

                sOrdersClause = DataTools.gsClauseAnd(sOrdersClause, "tdSalesOrders.OrderDate<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateTo)));
            }

            // Inserts one row per address in tdAddresses for the current user, with no filter; the
            // updates below fill MarkerSymbol and MarkerColor only where they are still NULL.
            string sSQL = "INSERT INTO tsTempMapReportAddressInfos (AddressID,UserInitials) " +
                           " SELECT a.AddressID," + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) +
                           " FROM tdAddresses a ";
            DataMethods2.glDBExecute(oClientInfo, sSQL);

            //Berechtigung für Aufträge
            string sOrderClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrders", "");

			// Only settings with a marker symbol or colour are read, sorted by Prio. Because the
			// marker update fills only NULL columns, the first matching setting in Prio order
			// decides an address's marker. Example: OpenTasks with Prio 1 in red and DueTasks with
			// Prio 2 in blue give an address with both kinds of task the red marker.
			Recordset orsTaskSettings =  DataMethods.grsGetDBRecordset(oClientInfo, "SettingName,MarkerSymbol,MarkerColor,ConditionValueFrom1,ConditionValueTo1,ConditionValueFrom2,ConditionValueTo2", "tdMapReportMarkerSettings", "MarkerColor IS NOT NULL OR MarkerSymbol IS NOT NULL", "", "Prio");

			// One UPDATE at most per setting row; settings whose category is switched off produce
			// no query.
			while (!orsTaskSettings.EOF)
			{
				// Stays empty for unknown setting names and for switched-off categories, which
				// skips the update for that setting.
				string sSqlQuery = "";
				string sSqlUpdateColumns = "";
				switch (orsTaskSettings["SettingName"].sValue)
				{
					// Open tasks due now or later: not done, linked to an address and TaskDueDate
					// at or after the current server time, plus the dialog's date range.
					case "OpenTasks":
						// The non-short-circuit & gives the same result as && for these two bool
						// values.
						if (bUseTasks & bUseOpenTasks)
						{
							string sWhere = "TaskDone = 0";
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "ReferenceAddressID IS NOT NULL");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "TaskDueDate >= getdate()");
                            sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sTasksClause);
                            // An address with several matching tasks appears several times here;
                            // the join update still sets its flags and marker to the same values.
                            sSqlQuery = " SELECT ReferenceAddressID AS AddressID  FROM tsTasks t  WHERE " + sWhere;
							sSqlUpdateColumns = "HasTaskData=-1";
						}
						break;

					// Overdue tasks: not done and TaskDueDate before the current server time, so a
					// task due earlier today counts as overdue.
					case "DueTasks":
                        if (bUseTasks & bUseDueTasks)
						{
							string sWhere = "TaskDone = 0";
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "ReferenceAddressID IS NOT NULL");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "TaskDueDate < getdate()");
                            sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sTasksClause);
                            sSqlQuery = " SELECT ReferenceAddressID AS AddressID  FROM tsTasks t  WHERE " + sWhere;
							sSqlUpdateColumns = "HasTaskData=-1";
						}
						break;

					// Addresses with no linked task in the date range, whatever the done state;
					// the NOT IN subquery lists every address referenced by such a task.
					case "NoTasks":
                        if (bUseTasks & bUseNoTasks)
						{
							string sWhere = "";
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "ReferenceAddressID IS NOT NULL");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sTasksClause);
                            sSqlQuery = " SELECT AddressID FROM tdAddresses WHERE AddressID NOT IN ( SELECT ReferenceAddressID  FROM tsTasks t  WHERE  " + sWhere + ")";
							sSqlUpdateColumns = "HasTaskData=-1";
						}
						break;
					// Finished tasks are those with TaskDone = -1, limited only by the dialog's
					// date range.
					case "FinishedTasks":
                        if (bUseTasks & bUseFinishedTasks)
						{
							string sWhere = "TaskDone = -1";
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "ReferenceAddressID IS NOT NULL");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sTasksClause);
                            sSqlQuery = " SELECT ReferenceAddressID AS AddressID  FROM tsTasks t  WHERE " + sWhere;
							sSqlUpdateColumns = "HasTaskData=-1";
						}
						break;

					// Addresses with at least one sales contact that matches the contact filter;
					// skipped when the dialog asks only for addresses without contacts.
					case "SalesContacts":
                        if (bUseSalesContacts && sShowNoSalesContacts != "OnlyWithoutContacts")
                        {
                            // Empty when the dialog sets no contact filters, in which case every
                            // sales contact counts.
                            string sContactClause = gsGetContactClause(oClientInfo, oDlgNode);
                            if (sContactClause.Length > 0)
                                sContactClause = " WHERE " + sContactClause;

                            sSqlQuery = " SELECT tdSalesContacts.AddressID  FROM tdSalesContacts  " + sContactClause;
                            sSqlUpdateColumns = "HasSalesContactsData=-1";
						}
						break;

                    // Addresses with no sales contact that matches the filter; skipped when the
                    // dialog hides them. For any other value of sShowNoSalesContacts both settings
                    // run, and both set HasSalesContactsData.
                    case "NoSalesContacts":
                        if (bUseSalesContacts && sShowNoSalesContacts != "Hide")
                        {
                            string sContactClause = gsGetContactClause(oClientInfo, oDlgNode);

                            if (sContactClause.Length > 0)
                                sContactClause = " WHERE " + sContactClause;
            
                            sSqlQuery = " SELECT tdAddresses.AddressID  FROM tdAddresses  WHERE AddressID NOT IN (SELECT tdSalesContacts.AddressID  FROM tdSalesContacts  " + sContactClause + ")";
                            sSqlUpdateColumns = "HasSalesContactsData=-1";
                        }
                    break;

					// Open offers: order and offer not completed, order type marked as an offer,
					// and no position of the order referenced by another position through
					// ReferencePosID.
					case "SalesOrdersOpenOffers":
						if (bUseOpenOffers)
						{
							string sWhere = "";
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.Completed = 0");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderCompleted = 0");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrderTypes.IsOffer <> 0");
							// sop are the positions of this order, and sop2 any position that
							// refers back to one of them; one such reference excludes the offer.
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "NOT EXISTS(SELECT sop2.OrderPosID FROM tdSalesOrderPos sop2 INNER JOIN tdSalesOrderPos sop ON sop.OrderPosID = sop2.ReferencePosID WHERE sop.OrderID = tdSalesOrders.OrderID)");
                            sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sOrderClause);
                            sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sOrdersClause);

							// Value 1 bounds are day offsets from the client's booking date;
							// example: From1 = -30 and To1 = 0 keep orders dated from 30 days
							// before the booking date up to the booking date.
							if (orsTaskSettings["ConditionValueFrom1"].sValue != "")
                                sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderDate >= " + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate.AddDays(orsTaskSettings["ConditionValueFrom1"].lValue)));
							if (orsTaskSettings["ConditionValueTo1"].sValue != "")
								sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderDate <= " + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate.AddDays(orsTaskSettings["ConditionValueTo1"].lValue)));
							// Value 2 bounds apply to the gross sum times the currency rate, or
							// times 1 when the rate is not positive; example: 1000 at rate 1.1
							// compares as 1100.
							if (orsTaskSettings["ConditionValueFrom2"].sValue != "")
                                sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderSumGross * (CASE WHEN tdSalesOrders.CurrRate> 0 THEN tdSalesOrders.CurrRate ELSE 1 END) >= " + orsTaskSettings["ConditionValueFrom2"].lValue.ToString());
							if (orsTaskSettings["ConditionValueTo2"].sValue != "")
								sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderSumGross * (CASE WHEN tdSalesOrders.CurrRate> 0 THEN tdSalesOrders.CurrRate ELSE 1 END) <= " + orsTaskSettings["ConditionValueTo2"].lValue.ToString());

							// The join to tdSalesOrderTypes supplies the IsOffer flag used in the
							// condition.
							sSqlQuery = " SELECT tdSalesOrders.AddressID  FROM tdSalesOrders   INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType = tdSalesOrderTypes.OrderType  WHERE  " + sWhere;
							sSqlUpdateColumns = "HasOpenOffersData=-1";
						}
						break;

					// Open order confirmations: order not completed and at least one main position
					// with State1 greater than State2 and Completed1 = 0; the same date and value
					// bounds as for offers follow.
					case "SalesOrdersOpenOrderConfirmations":
                        if (bUseOrderConfirmations)
						{
							string sWhere = "";
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.Completed = 0");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderCompleted = 0");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrderMainPos.State1 > tdSalesOrderMainPos.State2");
							sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrderMainPos.Completed1 = 0");
                            sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sOrderClause);
                            sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, sOrdersClause);

							if (orsTaskSettings["ConditionValueFrom1"].sValue != "")
								sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderDate >= " + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate.AddDays(orsTaskSettings["ConditionValueFrom1"].lValue)));
							if (orsTaskSettings["ConditionValueTo1"].sValue != "")
								sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderDate <= " + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate.AddDays(orsTaskSettings["ConditionValueTo1"].lValue)));
							if (orsTaskSettings["ConditionValueFrom2"].sValue != "")
								sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderSumGross * (CASE WHEN tdSalesOrders.CurrRate> 0 THEN tdSalesOrders.CurrRate ELSE 1 END) >= " + orsTaskSettings["ConditionValueFrom2"].lValue.ToString());
							if (orsTaskSettings["ConditionValueTo2"].sValue != "")
								sWhere = dorrador.Sys.Data.Extensions.gsClauseAnd(sWhere, "tdSalesOrders.OrderSumGross * (CASE WHEN tdSalesOrders.CurrRate> 0 THEN tdSalesOrders.CurrRate ELSE 1 END) <= " + orsTaskSettings["ConditionValueTo2"].lValue.ToString());

							// Main positions are joined through InitialOrderID, so an order
							// appears once for each matching main position.
							sSqlQuery = " SELECT tdSalesOrders.AddressID  FROM tdSalesOrders  INNER JOIN tdSalesOrderMainPos on tdSalesOrders.OrderID = tdSalesOrderMainPos.InitialOrderID  WHERE  " + sWhere;
							sSqlUpdateColumns = "HasOrderConfirmationsData=-1";
						}
						break;
				}

				// Nothing runs for a setting whose category is off or whose name is unknown.
				if (sSqlQuery != "")
				{
					//HasData-Felder updaten
					string strSQLJoin = "tsTempMapReportAddressInfos mrai  INNER JOIN( " + sSqlQuery + " ) as tAddressIDs on mrai.AddressID = tAddressIDs.AddressID AND mrai.UserInitials = " + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser);

					// The settings were filtered for IS NOT NULL, but a symbol and colour that are
					// both empty strings skip the update, and with it the HasXxxData flag as well.
					if (orsTaskSettings["MarkerSymbol"].sValue.Length > 0 || orsTaskSettings["MarkerColor"].sValue.Length > 0)
					{
						if (sSqlUpdateColumns.Length > 0)
							sSqlUpdateColumns += ",";
						// Each CASE keeps a value set by a setting that came earlier in Prio order
						// and fills only columns that are still NULL.
						sSqlUpdateColumns += "MarkerSymbol= CASE WHEN MarkerSymbol IS NULL THEN " + dorrador.Sys.Data.Extensions.gs2Sql(orsTaskSettings["MarkerSymbol"].sValue) + " ELSE MarkerSymbol END, "
							+ "MarkerColor= CASE WHEN MarkerColor IS NULL THEN " + dorrador.Sys.Data.Extensions.gs2Sql(orsTaskSettings["MarkerColor"].sValue) + " ELSE MarkerColor END ";

						// UPDATE with FROM and a join, in the SQL Server dialect, using the alias
						// mrai as target.
						string sUpdateSQL = "UPDATE mrai "
								+ " SET " + sSqlUpdateColumns + " FROM " + strSQLJoin;
						DataMethods2.glDBExecute(oClientInfo, sUpdateSQL);
					}
				}
				// Moves to the next setting; the loop ends at EOF and the method then returns
				// true.
				orsTaskSettings.MoveNext();
			}

			return true;
		}

        /// <summary>
        /// Builds the WHERE condition on tdSalesContacts from the dialog's contact type, topic and
        /// result, each converted with glCInt, and from the date range; it returns "" when no
        /// filter is given. The upper date bound becomes 'less than the following day', so a To
        /// date includes contacts at any time on that day.
        /// </summary>
        private static string gsGetContactClause(ClientInfo oClientInfo, XmlNode oDlgNode)
        {

            string sTasksSalesContactsDateFrom = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtTasksSalesContactsDateFrom","");
            string sTasksSalesContactsDateTo = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtTasksSalesContactsDateTo","");

            string sTaskType = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboContactType","");
            string sTaskTopic = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboContactTopic","");
            string sTaskResult = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboContactResult","");

            string sShowNoSalesContacts = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboShowNoSalesContacts","");

            string strWhere = "";
            // The non-short-circuit | only tests whether any filter field is filled; date fields
            // that are not valid dates add no condition, so the result can still be empty.
            if (!String.IsNullOrEmpty(sTasksSalesContactsDateFrom) | !String.IsNullOrEmpty(sTasksSalesContactsDateTo) | !String.IsNullOrEmpty(sTaskType) | !String.IsNullOrEmpty(sTaskTopic) | !String.IsNullOrEmpty(sTaskResult))
            {
                if (!String.IsNullOrEmpty(sTaskType))
                    strWhere = DataTools.gsClauseAnd(strWhere, "ContactType=" + DataTypeFunctions.glCInt(sTaskType));

                if (!String.IsNullOrEmpty(sTaskTopic))
                    strWhere = DataTools.gsClauseAnd(strWhere, "ContactTopic=" + DataTypeFunctions.glCInt(sTaskTopic));

                if (!String.IsNullOrEmpty(sTaskResult))
                    strWhere = DataTools.gsClauseAnd(strWhere, "ContactResult=" + DataTypeFunctions.glCInt(sTaskResult));

                if (DataTypeFunctions.IsDate(sTasksSalesContactsDateFrom))
                    strWhere = DataTools.gsClauseAnd(strWhere, "ContactDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateFrom)));
                if (DataTypeFunctions.IsDate(sTasksSalesContactsDateTo))
                    strWhere = DataTools.gsClauseAnd(strWhere, "ContactDate<" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sTasksSalesContactsDateTo).AddDays(1)));
            }
            return strWhere;
        }

		/// <summary>
		/// Ermittelt die Daten für den Karten-Report
		/// </summary>
		public static Recordset goRSGetReportData(ClientInfo oClientInfo, XmlNode oDlgNode)
		{
			// Builds one SELECT over active addresses from the dialog's role, group,
			// representative, tour, district, target group and map-bounds filters, and optionally
			// joins the marker data prepared by gbFillTempMapReportData. Conditions are ANDed
			// together with gsClauseAnd as they are collected in sWhere.
			string sWhere = "";
			string sFrom = "";
			// Role selector: 0 all addresses, 1 customers, 2 suppliers, 3 prospects, 4
			// representatives, 5 employees, 6 competitors, 7 partners; each role adds a join in
			// the switch below.
			int lUse = DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboUse"));
            
            bool bUseTasks = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseTasks", ""));
			bool bUseSalesContacts = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseSalesContacts", ""));
			bool bUseOpenOffers = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseOpenOffers", ""));
			bool bUseOrderConfirmations = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "chkUseOrderConfirmations",""));

			// Inactive addresses are always left out, whatever role is chosen.
			sWhere = DataTools.gsClauseAnd(sWhere, "a.InActive=0");

			// The address permission clause is written for tdAddresses, so its prefix is changed
			// to the alias a used in this query.
			string sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
			if (!string.IsNullOrEmpty(sSQLClause))
				sWhere = DataTools.gsClauseAnd(sWhere, sSQLClause.Replace("tdAddresses.", "a.")); 

			// Normales Suchfeld
			string sSearchText = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtAttributeFilter");

			// Each case joins the role table under a short alias and rewrites that table's prefix
			// in the free filter text to the alias; example: in case 1 'tdCustomers.CustomerGroup'
			// becomes 'c.CustomerGroup'.
			switch (lUse)
			{
				case 0:
					sFrom = "tdAddresses a ";
					sSearchText = sSearchText.Replace("tdAddresses.", "a.");
					break;
				case 1:
					sFrom = "tdAddresses a INNER JOIN tdCustomers c ON a.AddressID=c.AddressID ";
					sSearchText = sSearchText.Replace("tdCustomers.", "c.");
					// Only customers, suppliers and prospects get their own InActive condition;
					// the roles in cases 4 to 7 do not.
					sWhere = DataTools.gsClauseAnd(sWhere, "c.InActive=0");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
					// The role permission clause uses the full table name, so it is applied inside
					// an EXISTS on the unaliased table rather than on the join alias.
					if (!string.IsNullOrEmpty(sSQLClause)) sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdCustomers WHERE tdCustomers.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
				case 2:
					sFrom = "tdAddresses a INNER JOIN tdSuppliers s ON a.AddressID=s.AddressID ";
					sSearchText = sSearchText.Replace("tdSuppliers.", "s.");
					sWhere = DataTools.gsClauseAnd(sWhere, "s.InActive=0");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
					if (!string.IsNullOrEmpty(sSQLClause)) sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdSuppliers WHERE tdSuppliers.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
				case 3:
					sFrom = "tdAddresses a INNER JOIN tdProspects p ON a.AddressID=p.AddressID ";
					sSearchText = sSearchText.Replace("tdProspects.", "p.");
					sWhere = DataTools.gsClauseAnd(sWhere, "p.InActive=0");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Prospects", "");
					if (!string.IsNullOrEmpty(sSQLClause)) sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdProspects WHERE tdProspects.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
				case 4:
					sFrom = "tdAddresses a INNER JOIN tdRepresentatives r ON a.AddressID=r.AddressID ";
					sSearchText = sSearchText.Replace("tdRepresentatives.", "r.");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", "");
					if (!string.IsNullOrEmpty(sSQLClause))
						sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdRepresentatives WHERE tdRepresentatives.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
				case 5:
					sFrom = "tdAddresses a INNER JOIN tdEmployees e ON a.AddressID=e.AddressID ";
					sSearchText = sSearchText.Replace("tdEmployees.", "e.");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Employees", "");
					if (!string.IsNullOrEmpty(sSQLClause))
						sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdEmployees WHERE tdEmployees.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
				case 6:
					sFrom = "tdAddresses a INNER JOIN tdCompetitors c ON a.AddressID=c.AddressID ";
					sSearchText = sSearchText.Replace("tdCompetitors.", "c.");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Competitors", "");
					if (!string.IsNullOrEmpty(sSQLClause))
						sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdCompetitors WHERE tdCompetitors.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
				case 7:
					sFrom = "tdAddresses a INNER JOIN tdPartners p ON a.AddressID=p.AddressID ";
					sSearchText = sSearchText.Replace("tdPartners.", "p.");
					sSQLClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Partners", "");
					if (!string.IsNullOrEmpty(sSQLClause)) sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdPartners WHERE tdPartners.AddressID=a.AddressID "+ " AND " + sSQLClause + ")");
					break;
			}
            
			//Attributfilter
			sWhere = DataTools.gsClauseAnd(sWhere, sSearchText);

			//Marketingmerkmal
			string sMarketingAttribute = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboMarketingAttribute");
			// Marketing attribute, address group and source are matched as quoted strings against
			// columns of the aliased address table.
			if (!string.IsNullOrEmpty(sMarketingAttribute)) sWhere = DataTools.gsClauseAnd(sWhere, "a.MarketingAttribute=" + DataTools.gsStr2Sql(sMarketingAttribute));

			//Zielgruppe
			string sMarketingTargetGroup = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboMarketingTargetGroup");
			string sTargetQBEStr; string sTargetTableDef; string sTargetClause;
			// gGetTargetClause fills the table definition and the QBE text for the chosen target
			// group; the QBE text goes into FROM and the table definition into WHERE.
			if (!string.IsNullOrEmpty(sMarketingTargetGroup))
			{
				sTargetClause = "";
				sTargetTableDef = "";
				sTargetQBEStr = "";
				if (!string.IsNullOrEmpty(sMarketingTargetGroup))
					dorrador.BusinessTasks.CRM.Marketing.TargetsAssignments.gGetTargetClause(oClientInfo, sMarketingTargetGroup, ref sTargetTableDef, ref sTargetQBEStr, false, false, ref sTargetClause);


				// A second, unaliased join of tdAddresses makes names qualified with tdAddresses
				// resolvable for the target-group text appended after it.
				sFrom = sFrom + " INNER JOIN tdAddresses ON a.AddressID=tdAddresses.Addressid " + sTargetQBEStr;
				sWhere = DataTools.gsClauseAnd(sWhere, sTargetTableDef);
			}

			//Adressenart
			string sAddressGroup = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboAddressGroup");
			if (!string.IsNullOrEmpty(sAddressGroup))
				sWhere = DataTools.gsClauseAnd(sWhere, "a.AddressGroup=" + DataTools.gsStr2Sql(sAddressGroup));

			//Adressenquelle
			string sAdressSource = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboAdressSource");
			if (!string.IsNullOrEmpty(sAdressSource))
				sWhere = DataTools.gsClauseAnd(sWhere, "a.AdressSource=" + DataTools.gsStr2Sql(sAdressSource));

			//Kundengruppe
			string sCustomerGroup = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboCustomerGroup");
			// Customer group, prospect group and prospect source are checked through EXISTS, so
			// they work with any role selection, including 0.
			if (!string.IsNullOrEmpty(sCustomerGroup))
				sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdCustomers WHERE tdCustomers.AddressID=a.AddressID "+ " AND CustomerGroup=" + DataTools.gsStr2Sql(sCustomerGroup) + ")");

			//Interessentengruppe
			string sProspectGroup = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboProspectGroup");
			if (!string.IsNullOrEmpty(sProspectGroup))
				sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdProspects WHERE tdProspects.AddressID=a.AddressID "+ " AND ProspectGroup=" + DataTools.gsStr2Sql(sProspectGroup) + ")");

			//Interessentenquelle
			string sProspectSource = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboProspectSource");
			if (!string.IsNullOrEmpty(sProspectSource))
				sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdProspects WHERE tdProspects.AddressID=a.AddressID "+ " AND ProspectSource=" + DataTools.gsStr2Sql(sProspectSource) + ")");

			//Kunde/Lieferant/Interessent
			string sRepresentativeID = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboRepresentative");
			// For customers, suppliers and prospects the join alias is used directly; every other
			// role matches an address that has a customer, supplier or prospect record with this
			// representative.
			if (!string.IsNullOrEmpty(sRepresentativeID))
			{
				int lRepresentativeID = DataTypeFunctions.glCInt(sRepresentativeID);
				switch (lUse)
				{
					case 1:
						sWhere = DataTools.gsClauseAnd(sWhere, "c.Representative=" + lRepresentativeID.ToString());
						break;
					case 2:
						sWhere = DataTools.gsClauseAnd(sWhere, "s.Representative=" + lRepresentativeID.ToString());
						break;
					case 3:
						sWhere = DataTools.gsClauseAnd(sWhere, "p.Representative=" + lRepresentativeID.ToString());
						break;
					default:
                        sWhere = DataTools.gsClauseAnd(sWhere, "(EXISTS (SELECT AddressID FROM tdCustomers WHERE tdCustomers.AddressID=a.AddressID"
                                                                                    + " AND Representative=" + lRepresentativeID.ToString()
                                                                                    + ") "
                                                                            + " OR EXISTS (SELECT AddressID FROM tdSuppliers WHERE tdSuppliers.AddressID=a.AddressID "
                                                                                    + " AND Representative=" + lRepresentativeID.ToString()
                                                                                    + ") "
                                                                            + " OR EXISTS (SELECT AddressID FROM tdProspects WHERE tdProspects.AddressID=a.AddressID "
                                                                                    + " AND Representative=" + lRepresentativeID.ToString()
                                                                                    + ") ) ");
						break;
				}
			}

			//Adressbetreuer
			string sAddrRepresentativeID = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboAddrRepresentativeID");
			// The address's own representative, converted with glCInt before it enters the
			// condition.
			if (!string.IsNullOrEmpty(sAddrRepresentativeID))
				sWhere = DataTools.gsClauseAnd(sWhere, "a.AddrRepresentativeID=" + DataTypeFunctions.glCInt(sAddrRepresentativeID).ToString());

			string sTourID = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboTourID");
			// A tour matches if a customer or a supplier record of the address has it.
			if (!string.IsNullOrEmpty(sTourID))
                sWhere = DataTools.gsClauseAnd(sWhere, "(EXISTS (SELECT AddressID FROM tdCustomers WHERE tdCustomers.AddressID=a.AddressID "
                                                                                    + " AND TourID=" + DataTypeFunctions.glCInt(sTourID).ToString()
                                                                                        + ") "
                                                                            + " OR "
                                                                            + " EXISTS (SELECT AddressID FROM tdSuppliers WHERE tdSuppliers.AddressID=a.AddressID "
                                                                                    + " AND TourID=" + DataTypeFunctions.glCInt(sTourID).ToString()
                                                                                    + "))");

			//Gebiet
            string sSalesDistrictID = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "cboSalesDistrictID");
            // Sales districts are checked on customer records only.
            if (!string.IsNullOrEmpty(sSalesDistrictID))
                sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS (SELECT AddressID FROM tdCustomers WHERE tdCustomers.AddressID=a.AddressID "
                                                                                 + " AND SalesDistrictID=" + DataTypeFunctions.glCInt(sSalesDistrictID).ToString()
                                                                                + ")");

            //Sichtbereich
            string[] sarrUpperLeft = null;
            // Each map corner arrives as 'lat,lng' text and is split on the comma.
            string[] sarrLowerRight = null;
            string sMapBoundUpperLeft = "";
            string sMapBoundLowerRight = "";
            sMapBoundUpperLeft = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtMapBoundUpperLeft");
            sMapBoundLowerRight = Xml.XmlFunctions.gsGetXMLSubNodeText(oDlgNode, "txtMapBoundLowerRight");

			if (sMapBoundUpperLeft.Length > 0)
				sarrUpperLeft = sMapBoundUpperLeft.Split(',');
			if (sMapBoundLowerRight.Length > 0)
				sarrLowerRight = sMapBoundLowerRight.Split(',');

			// Both corners need at least two parts; otherwise no viewport condition is added.
			if (sarrLowerRight != null && sarrUpperLeft != null && sarrLowerRight.Length > 1 && sarrUpperLeft.Length > 1)
			{
				// Each value is parsed in invariant culture; if any of the four fails, all four
				// are dropped and the whole viewport filter is skipped.
				string sUpperLat = sCoordinate2Sql(sarrUpperLeft[0]);
				string sUpperLng = sCoordinate2Sql(sarrUpperLeft[1]);
				string sLowerLat = sCoordinate2Sql(sarrLowerRight[0]);
				string sLowerLng = sCoordinate2Sql(sarrLowerRight[1]);
				// Keeps points strictly inside the box. Example: upper left '52.6,13.1' and lower
				// right '52.3,13.7' give MapLng > 13.1 and < 13.7, MapLat < 52.6 and > 52.3. A box
				// whose left longitude is greater than its right longitude matches no rows.
				if (sUpperLat != null && sUpperLng != null && sLowerLat != null && sLowerLng != null)
					sWhere = DataTools.gsClauseAnd(sWhere, "a.MapLng>" + sUpperLng + " AND a.MapLng<" + sLowerLng
												+ " AND a.MapLat<" + sUpperLat + " AND a.MapLat>" + sLowerLat);
			}

            //Task-Filter
            string sSQL = "DISTINCT a.Matchcode,a.AddressID,a.Street,a.PostalCode,a.Country,a.City,a.MapLat,a.MapLng";
            // The marker join requires gbFillTempMapReportData to have run for the same user. Each
            // enabled category adds its flag with AND, so enabling tasks and offers keeps only
            // addresses flagged for both.
            if ((bUseTasks | bUseSalesContacts | bUseOrderConfirmations | bUseOpenOffers))
			{
                sWhere = DataTools.gsClauseAnd(sWhere, "(rai.MarkerColor IS NOT NULL AND rai.MarkerSymbol IS NOT NULL)");

                if (bUseTasks)
					sWhere = DataTools.gsClauseAnd(sWhere, "HasTaskData=-1");
				if (bUseSalesContacts)
					sWhere = DataTools.gsClauseAnd(sWhere, "HasSalesContactsData=-1");
				if (bUseOrderConfirmations)
					sWhere = DataTools.gsClauseAnd(sWhere, "HasOrderConfirmationsData=-1");
				if (bUseOpenOffers)
					sWhere = DataTools.gsClauseAnd(sWhere, "HasOpenOffersData=-1");

				// Marker colour and symbol are added to the select list so the report can draw
				// each address with its marker.
				sSQL += ",rai.MarkerColor,rai.MarkerSymbol";
				// The join is restricted to the current user's temp rows, since the table holds
				// rows for several users.
				sFrom = sFrom + " LEFT JOIN tsTempMapReportAddressInfos rai ON a.AddressID = rai.AddressID AND UserInitials = " + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser);
                sWhere = DataTools.gsClauseAnd(sWhere, "(rai.MarkerColor IS NOT NULL OR rai.MarkerSymbol IS NOT NULL)");
			}

            // sSQL already starts with DISTINCT, so an address joined more than once, for example
            // through the target-group join, is returned once per distinct set of selected values.
            Recordset orsData =  DataMethods.grsGetDBRecordset(oClientInfo, sSQL, sFrom, sWhere);

            return orsData;
		}

		/// <summary>
		/// Parses with the invariant culture, which allows a dot decimal point, a sign, an exponent
		/// and surrounding spaces, and formats the value again in invariant form. Example: ' 13.4 '
		/// gives '13.4', while '13,4' fails and gives null.
		/// </summary>
		private static string sCoordinate2Sql(string sValue)
		{
			decimal cValue;
			if (!decimal.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, out cValue))
				return null;
			return cValue.ToString(CultureInfo.InvariantCulture);
		}

    }
}
