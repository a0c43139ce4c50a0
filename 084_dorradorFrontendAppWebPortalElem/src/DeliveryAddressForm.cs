/*
 * Shows a form for the cart's delivery or payment address and saves the posted values as a new or
 * updated tdAddresses row. bDraw loads the record through the configured data source. If the
 * element's session cache already holds posted values, it shows those instead. bExecuteCmd checks
 * that the address may be edited and drops server-only columns from the post. It caches the values
 * so a failed check redraws them, and checks required fields and minimum lengths. It then derives
 * Matchcode, phone, fax and language, applies configured defaults and an optional duplicate check,
 * and inserts or updates. Finally it can link the address to the login address, stores its ID in
 * the cart and sets the success page.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Elements.Forms;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.BusinessTasks.Base.General;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	/// <summary>
	/// WebPortal-Element zum Anzeigen und Bearbeiten einer Liefer- oder Rechnungsadresse
	/// </summary>
	public class DeliveryAddressForm : WPElement
	{
		// Spalten, die nur serverseitig gesetzt werden
		private static readonly string[] masProtectedFields = { "AddressID", "AddressNumber", "AccessFlag", "AddrRepresentativeID", "DivisionNr", "AddressGroup", "AdressSource", "MarketingAttribute", "CreationDate", "CreationUser", "ChangeDate", "ChangeUser" };

		/// <summary>
		/// Case-insensitive match against masProtectedFields; a null key is never protected.
		/// Matching keys are skipped when posted values are copied, so they can only be set by the
		/// server code below.
		/// </summary>
		private static bool bIsProtectedField(string sKey)
		{
			return sKey != null && System.Array.Exists(masProtectedFields, s => string.Equals(s, sKey, System.StringComparison.OrdinalIgnoreCase));
		}

		public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
		{
			if (!bReadProps()) return false;

			var oProps = this.oProps;
			string sClass, sClassButton;
			sClass = oProps.get_sProp("WPFormatExt", "");
			if (sClass.bIsNullOrEmpty()) sClass = oProps.get_sProp("Class", "");
			sClassButton = oProps.get_sProp("WPFormatButtonExt", "");
			if (sClassButton.bIsNullOrEmpty()) sClassButton = oProps.get_sProp("ClassButton", "");
			// Type 0 reads the delivery slot and type 1 the payment slot of the cart; any other
			// value leaves the address ID at 0.
			int lAddressType = oProps.get_lProp("AddressType", 0);  // 0 = Anlieferanschrift, 1 = Rechnungsanschrift
			int lAddressID = 0;
			// Values posted earlier to bExecuteCmd are cached per element under
			// CurrentDynValues_<ElementID>.
			DynamicObject oValues = (DynamicObject)moPortalInfo.oClientInfo.oSessionCache.gvntGetValue("WebPortal", "Form", "CurrentDynValues_" + this.lElementID.ToString(), null);
			if (lAddressType == 0) lAddressID = ShoppingCartFunctions.glGetDeliveryAddressID(moPortalInfo);
			else if (lAddressType == 1) lAddressID = ShoppingCartFunctions.glGetPaymentAddressID(moPortalInfo);
			// With nothing cached, the record is read through the configured DataSource filtered
			// by the cart address ID (AddressID=0 for an empty cart).
			if (oValues == null)
			{
				FormTools.gbGetDataSourceRecord(moPortalInfo, moProps.get_sProp("DataSource", ""), this.lElementID, "", "AddressID=" + lAddressID.ToString());
			}
			else
			{
				// Cached posted values are put under the shared CurrentDynValues key, and
				// CurrentRecord is cleared, so the user's last input is shown instead of a
				// database record.
				moPortalInfo.oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentDynValues", oValues);
				moPortalInfo.oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentRecord", null);
			}
			osHTML.bAppend("<div");
			osHTML.bAppend(" id=\"" + sElementName + "\"");
			if (sClass.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClass + "\"");
			osHTML.bAppend(">" + StringFunctions.vbCrLf());
			// Linkziel
			string sLinkTarget = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, oProps.get_bProp("SSL", false));
			osHTML.bAppend("<form id=\"frm" + this.sElementName + "\"  method=\"post\" action=\"" + sLinkTarget + "\">");
			bDrawChildElements(osHTML);
			// Schaltfläche Speichern
			string sCaption = Toolfunctions.gsGetElementText(moPortalInfo, this.mlElementID, "CmdSend", false);
			if (sCaption.bIsNullOrEmpty())
				sCaption = Dictionary.gsTranslate(moPortalInfo.oClientInfo, "Speichern", moPortalInfo.sLanguage);
			osHTML.bAppend("<input type=\"submit\" value=\"" + sCaption + "\"");
			if (sClassButton.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClassButton + "\"");
			osHTML.bAppend(">");
			// The address ID shown is echoed back so bExecuteCmd knows which row to update.
			osHTML.bAppend("<input type=\"hidden\" name=\"txtEditAddressID\" value=\"" + lAddressID.ToString() + "\" >");
			osHTML.bAppend("<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + this.mlElementID.ToString() + "\" >");
			osHTML.bAppend("</form>");
			osHTML.bAppend("</div>" + StringFunctions.vbCrLf());

			return true;
		}

		/// <summary>
		/// New elements of this kind start with the Addresses data source.
		/// </summary>
		public override bool bOnInsertNewElement(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			// Standardwert für DataSource 
			dorrador.FrontendApp.WebPortal.BaseUpdates.EditTools.gbSetElementPropertyValue(oClientInfo, lElementID, "DataSource", "Addresses");
			return true;
		}

		/// <summary>
		/// Validation failures add an error and return true, unlike the delete element, which
		/// returns false.
		/// </summary>
		public override bool bExecuteCmd()
		{
			string sMsg = "";
			var oClientInfo = moPortalInfo.oClientInfo;

			if (!bReadProps()) return false;

			DynamicObject oValues = new DynamicObject();
			int lAddressID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(moPortalInfo.oRequest.Form["txtEditAddressID"]);

			// EditType 1 always creates a new address, even if an ID was posted.
			if (this.moProps.get_lProp("EditType", 0) == 1)
				lAddressID = 0;

			// EditType 2 only edits existing addresses, so an ID of 0 stops here with a
			// configurable message.
			if (lAddressID == 0 && this.moProps.get_lProp("EditType", 0) == 2)
			{
				sMsg = Toolfunctions.gsGetElementText(moPortalInfo, this.mlElementID, "EditTypeText", false);
				if (sMsg.bIsNullOrEmpty())
					sMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Bitte wählen Sie die zu bearbeitende Adresse aus");
				moPortalInfo.oClientInfo.oErrors.bAdd(sMsg);
				return true;
			}

			// Nur die Adresse aus dem Warenkorb oder eine dem angemeldeten Kunden zugeordnete Adresse darf bearbeitet werden
			if (lAddressID != 0)
			{
				int lCartAddressID = 0;
				int lEditAddressType = this.moProps.get_lProp("AddressType", 0);
				if (lEditAddressType == 0) lCartAddressID = ShoppingCartFunctions.glGetDeliveryAddressID(moPortalInfo);
				else if (lEditAddressType == 1) lCartAddressID = ShoppingCartFunctions.glGetPaymentAddressID(moPortalInfo);

				// The address counts as linked only if a login address exists and
				// tdDeliveryAddresses holds the pair (login address, posted address).
				bool bLinked = moPortalInfo.oLogInInfo.lAddressID != 0 &&
					DataMethods.gbDBExists(oClientInfo, "AddressID", "tdDeliveryAddresses",
						"AddressID=" + moPortalInfo.oLogInInfo.lAddressID.ToString() + " AND DeliveryAddressID=" + lAddressID.ToString(),
						wfEnumDataSources.wfDataSourceData);

				// Editing is allowed when the posted ID equals the cart address of the configured
				// type, or when the address is linked.
				if (lAddressID != lCartAddressID && !bLinked)
				{
					sMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Diese Adresse ist nicht zugeordnet", moPortalInfo.sLanguage);
					moPortalInfo.oClientInfo.oErrors.bAdd(sMsg);
					return true;
				}
			}


			int NumberOfFields = moPortalInfo.oRequest.Form.Count - 2; // txtEditAddressID und txtWebPortalCmd muss man abziehen. 
			for (int i = 0; i <= NumberOfFields; i++)
				if (!bIsProtectedField(moPortalInfo.oRequest.Form.Keys[i]))
					oValues.set_Prop(moPortalInfo.oRequest.Form.Keys[i], moPortalInfo.oRequest.Form[i]);

			// The values are cached before validation, so a redraw after a failed check shows what
			// the user typed.
			moPortalInfo.oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentDynValues_" + this.lElementID.ToString(), oValues);


			// Pflichtfelder prüfen
			for (int i = 0; i <= oValues.lPropertyCount - 1; i++)
			{
				DynamicObjectProperty oProp = oValues.get_oProperty(i);
				string sField = oProp.sName;
				// A field is required when the property Check_<Field> contains the field name
				// itself, e.g. Check_City = "City".
				if (sField == oProps.get_sProp("Check_" + sField, ""))
				{
					string sValue = dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oProp.vntValue);
					if (sValue.bIsNullOrEmpty())
					{
						// A per-field text CheckField_<Field> overrides the generic message, in
						// which $1 becomes the translated field description from
						// tdWPDataSourceFields.
						sMsg = Toolfunctions.gsGetElementText(moPortalInfo, this.mlElementID, "CheckField_" + sField, false);
						if (sMsg.bIsNullOrEmpty())
						{
							sMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Bitte geben Sie einen Wert für das Feld $1 an.", moPortalInfo.sLanguage);
							string sDBFieldDesc = DataMethods.gsGetDBValue(oClientInfo, "FieldDesc", "tdWPDataSourceFields", "DataSourceName='Addresses' AND FieldName=" + DataTools.gsStr2Sql(sField), "", wfEnumDataSources.wfDataSourceData);
							sDBFieldDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, sDBFieldDesc, moPortalInfo.sLanguage);
							sMsg = dorrador.Sys.Tools.StringFunctions.Replace(sMsg, "$1", sDBFieldDesc, true);
						}
						moPortalInfo.oClientInfo.oErrors.bAdd(sMsg);
						return true;
					}

					// CheckLen_<Field> gives a minimum length; 0 or a missing value disables the
					// check. Example: CheckLen_ZIP = 5 and the value "123" gives length 3 < 5, so
					// the error is raised.
					int nMinLen = oProps.get_lProp("CheckLen_" + sField, 0);
					if (nMinLen > 0)
					{
						if ((dorrador.Sys.Tools.StringFunctions.Len(sValue)) < nMinLen)
						{
							sMsg = Toolfunctions.gsGetElementText(moPortalInfo, this.mlElementID, "CheckFieldLen_" + sField, false);
							if (sMsg.bIsNullOrEmpty())
							{
								sMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Bitte geben Sie im Feld $1 mindestens $2 Zeichen an.", moPortalInfo.sLanguage);
								string sDBFieldDesc = DataMethods.gsGetDBValue(oClientInfo, "FieldDesc", "tdWPDataSourceFields", "DataSourceName='Addresses' AND FieldName=" + DataTools.gsStr2Sql(sField), "", wfEnumDataSources.wfDataSourceData);
								sDBFieldDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, sDBFieldDesc, moPortalInfo.sLanguage);
								sMsg = dorrador.Sys.Tools.StringFunctions.Replace(sMsg, "$1", sDBFieldDesc, true);
								sMsg = dorrador.Sys.Tools.StringFunctions.Replace(sMsg, "$2", nMinLen, true);
							}
							moPortalInfo.oClientInfo.oErrors.bAdd(sMsg);
							return true;
						}
					}
				}
			}

			// Matchcode und Fax und Telefon erstellen 
			oValues.set_Prop("Matchcode", oValues.get_sProp("Name1", ""));
			if (oValues.get_sProp("City", "").bIsNotNullOrEmpty())
				oValues.set_Prop("Matchcode", oValues.get_sProp("Matchcode", "") + ", " + oValues.get_sProp("City", ""));
			// FaxNr and PhoneNr copy the posted AddressFax and AddressPhone fields.
			oValues.set_Prop("FaxNr", oValues.get_sProp("AddressFax", ""));
			oValues.set_Prop("PhoneNr", oValues.get_sProp("AddressPhone", ""));




			//Default -  Werte für neuen Datensatz setzen

			if (oProps.get_lProp("DivisionNr", 0) != 0) oValues.set_Prop("DivisionNr", oProps.get_lProp("DivisionNr", 0));
			if (oProps.get_lProp("AddrRepresentativeID", 0) != 0)
				oValues.set_Prop("AddrRepresentativeID", oProps.get_lProp("AddrRepresentativeID", 0));

			if (oProps.get_sProp("AccessFlag", "").bIsNotNullOrEmpty()) oValues.set_Prop("AccessFlag", oProps.get_sProp("AccessFlag", ""));
			if (oProps.get_sProp("AddressGroup", "").bIsNotNullOrEmpty()) oValues.set_Prop("AddressGroup", oProps.get_sProp("AddressGroup", ""));
			if (oProps.get_sProp("AdressSource", "").bIsNotNullOrEmpty()) oValues.set_Prop("AdressSource", oProps.get_sProp("AdressSource", ""));
			if (oProps.get_sProp("MarketingAttribute", "").bIsNotNullOrEmpty()) oValues.set_Prop("MarketingAttribute", oProps.get_sProp("MarketingAttribute", ""));
			// Language comes from the posted AddressLanguage, falling back to the portal language
			// when that is empty.
			oValues.set_Prop("Language", oValues.get_sProp("AddressLanguage", ""));
			if (oValues.get_sProp("Language", "").bIsNullOrEmpty()) oValues.set_Prop("Language", moPortalInfo.sLanguage);

			// Because this runs after the DivisionNr and AddrRepresentativeID defaults, a
			// logged-in user's nonzero representative ID overrides the configured
			// AddrRepresentativeID.
			if (oProps.get_bProp("SetRepresentativeID", false))
				if (moPortalInfo.oLogInInfo.bLoggedIn && moPortalInfo.oLogInInfo.lRepresentativeID != 0)
					oValues.set_Prop("AddrRepresentativeID", moPortalInfo.oLogInInfo.lRepresentativeID);

			// Überprüfen ob die Adressdaten schon vohanden sind                            
			int lDoubleCheck = moProps.get_lProp("DoubleCheck", 0);

			bool bDoubleCheck = false;
			// Mode 1 flags a duplicate when the posted EMail already exists in tdAddresses or
			// tdContacts.
			if (lDoubleCheck == 1)
			{
				// definierte Tabellenspalten prüfen
				string sFieldValue = oValues.get_sProp("EMail", "");
				if (DataMethods.gbDBExists(oClientInfo, "AddressID", "tdAddresses", "EMail=" + sFieldValue.gs2Sql(), wfEnumDataSources.wfDataSourceData))
					bDoubleCheck = true;
				else if (DataMethods.gbDBExists(oClientInfo, "ContactID", "tdContacts", "EMail=" + sFieldValue.gs2Sql(), wfEnumDataSources.wfDataSourceData))
					bDoubleCheck = true;
			}
			else if (lDoubleCheck == 2)
			{
				// Doppelt-Check-Methode ausführen
				string sNew = "";
				bDoubleCheck = DoubleCheck.gbDoubleCheck(oClientInfo, 1000,
							   oValues, ref sNew);
			}

			// A duplicate only prevents saving when TargetPageDoubleCheck is set; the user is sent
			// there and nothing is written. Without a target page, saving continues.
			if (bDoubleCheck)
			{
				int TargetPageDoubleCheck = moProps.get_lProp("TargetPageDoubleCheck", 0);
				if (TargetPageDoubleCheck != 0)
				{
					moPortalInfo.lTargetPage = TargetPageDoubleCheck;
					return true;
				}
			}

			// Daten in die Datenbank schreiben
			string sFields = "";
			string sValues = "";
			string sNumber = "";
			bool bSaved = false;

			if (lAddressID == 0)
			{
				// Insert
				Recordset rsInsert = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "1=2", "", "", wfEnumDataSources.wfDataSourceData);

				bSaved = DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oValues, rsInsert, "AddressID", ref sFields, ref sValues);
				if (bSaved)
				{
					if (sFields.bIsNotNullOrEmpty())
					{
						// The new ID and an AddressNumber are assigned here, outside the posted
						// values. The number template falls back to "*" when the general property
						// is empty.
						lAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
						sNumber = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Template_WebshopAddressNumber");
						if (sNumber.bIsNullOrEmpty()) sNumber = "*";
						sNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, sNumber, "Addresses");

						sFields = sFields + ",AddressID,AddressNumber";
						sValues = sValues + "," + lAddressID.ToString() + ", " + DataTools.gsStr2Sql(sNumber);

						if (sFields.bIsNotNullOrEmpty())
						{
							// InStr returns 0 when the column is absent, so creation date and user
							// are only added if the insert list does not already name them.
							if (dorrador.Sys.Tools.StringFunctions.InStr(1, sFields, "CreationDate", true) == 0)
							{
								sFields = sFields + ",CreationDate";
								sValues = sValues + "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
							}
							if (dorrador.Sys.Tools.StringFunctions.InStr(1, sFields, "CreationUser", true) == 0)
							{
								sFields = sFields + ",CreationUser";
								sValues = sValues + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
							}
						}

						// The ID is written back into oValues so that the later steps see the
						// saved record.
						DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses(" + sFields + ") VALUES(" + sValues + ")");
						oValues.set_Prop("AddressID", lAddressID);
					}
				}
			}
			else
			{
				// Update
				string sWhere = "";
				// The current row is loaded so the update expression can be built against it.
				Recordset rsEdit = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + lAddressID.ToString(),
										 "", "", wfEnumDataSources.wfDataSourceData);

				// sWhere here receives the assignment list that glDBUpdate applies to the row with
				// this AddressID. If the list is empty, no update is run.
				bSaved = DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oValues, rsEdit, "AddressID", ref sWhere);
				if (bSaved && sWhere.bIsNotNullOrEmpty())
				{
					sFields = sFields + ",AddressID,AddressNumber";
					sValues = sValues + "," + lAddressID.ToString() + ", " + DataTools.gsStr2Sql(sNumber);

					if (sWhere.bIsNotNullOrEmpty())
					{
						if (dorrador.Sys.Tools.StringFunctions.InStr(1, sFields, "ChangeDate", true) == 0)
						{
							sFields = sFields + ",ChangeDate";
							sValues = sValues + "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
						}
						if (dorrador.Sys.Tools.StringFunctions.InStr(1, sFields, "ChangeUser", true) == 0)
						{
							sFields = sFields + ",ChangeUser";
							sValues = sValues + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
						}
					}


					// The update is limited to the single row with this AddressID.
					DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sWhere, "AddressID=" + lAddressID.ToString());
					oValues.set_Prop("AddressID", lAddressID);
				}
			}


			// ** Addresse und Delivery-Addresse zuordnen falls gewünscht...
			if (lAddressID != 0 &&
				dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(base.oProps.get_sProp("CreateDeliveryAddressType", "")) &&
				moPortalInfo.oLogInInfo.bLoggedIn && moPortalInfo.oLogInInfo.lAddressID != 0)
			{
				// define where domain
				string sWhere, sSql;
				// hole addressid from login
				int lAddressId = moPortalInfo.oLogInInfo.lAddressID;

				// Get SysEvent before
				dorrador.Sys.Tools.DynamicObject oObject = new DynamicObject();

				oObject.set_Prop("AddressID", lAddressID);
				oObject.set_Prop("ReferenceAddressID", lAddressId);
				oObject.set_Prop("PortalInfo", this.moPortalInfo);
				oObject.set_Prop("Props", this.moProps);

				// Handlers of the before event get the IDs, portal info and properties, and may
				// change ReferenceAddressID, which is read back on the next line.
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WPElementDeliveryAddressForm", "AddReference", "", oObject);
				// hole ggf. addressid wenn geändert wurde
				lAddressId = oObject.get_lProp("ReferenceAddressID", 0);

				// Where
				sWhere = "AddressID=" + lAddressId.ToString() +
						 " AND DeliveryAddressID=" + lAddressID.ToString() +
						 " AND LinkType=" + base.oProps.get_lProp("CreateDeliveryAddressType", 0).ToString();

				// Prüfe ob es schon einen Link gibt
				if (!DataMethods.gbDBExists(oClientInfo, "AddressID", "tdDeliveryAddresses", sWhere, wfEnumDataSources.wfDataSourceData))
				{
					sSql = "INSERT INTO tdDeliveryAddresses(AddressID,DeliveryAddressID,LinkType) VALUES (" +
						   lAddressId.ToString() + ", " +
						   lAddressID.ToString() + ", " +
						   base.oProps.get_lProp("CreateDeliveryAddressType", 0).ToString() + ")";

					DataMethods2.glDBExecute(oClientInfo, sSql);
				}
			}


			// Adressen-ID im Warenkorb ablegen
			if (lAddressID != 0)
			{
				// The saved ID goes into the delivery or payment slot of the cart, matching
				// AddressType; this is the slot bDraw reads from.
				if (base.oProps.get_lProp("AddressType", 0) == 0)
					dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetDeliveryAddressID(moPortalInfo, lAddressID);
				else if (base.oProps.get_lProp("AddressType", 0) == 1)
					dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetPaymentAddressID(moPortalInfo, lAddressID);
			}

			//Erfolgsmeldung
			if (lAddressID != 0)
			{
				// A success message is only shown when an InfoTextSuccess text is configured.
				sMsg = dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InfoTextSuccess", false);
				if (sMsg.bIsNotNullOrEmpty())
					dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gbSetInfoText(moPortalInfo, sMsg);
			}

			// Zielseite
			if (bSaved)
			{
				// When the build step succeeded, lTargetPage is set to TargetPageSuccess, which
				// may be 0. A redirect link is only built when that page is nonzero and
				// RedirectToTargetPage is set.
				moPortalInfo.lTargetPage = base.oProps.get_lProp("TargetPageSuccess", 0);
				if (base.oProps.get_lProp("TargetPageSuccess", 0) != 0
					&& base.oProps.get_bProp("RedirectToTargetPage", false))
					moPortalInfo.sRedirectLink = dorrador.FrontendApp.WebPortal.Base.Links.gsGetPageLink(
													 moPortalInfo, base.oProps.get_lProp("TargetPageSuccess", 0));
			}

			return true;
		}
	}
}
