/*
 * Builds and sends order e-mails with generated PDF attachments. The goMailTemplateData overloads
 * supply sender, subject, body text and contact defaults, either from a mail template found for
 * the order or from translated standard texts. glSendOrderAsMailWithPdf walks the '$'-separated
 * order IDs, renders each order's forms into one PDF, stores it as a private document and collects
 * the document IDs, optionally adding an e-invoice XML, linked order documents and template
 * documents. Recipients, subject and body are then resolved, and the mail goes to gbSaveMail with
 * the send flag set. System events let handlers change the data at several points along the way.
 */
using System;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Document;
using Microsoft.VisualBasic.CompilerServices;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using System.Text;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.MailTools {
	/// <summary>
	/// Zusammenfassung für MailTools.
	/// </summary>
	public partial class MailTools {
	#region goMailTemplateData

		/// <summary>
		///     Vorbelegung für das Senden von Belegen per Mail
		/// </summary>
		/// <param name="oClientInfo">Client-Objekt</param>
		/// <param name="sEntity">Entity</param>
		/// <param name="lOrderID">Beleg ID</param>
		public static DynamicObject goMailTemplateData(ClientInfo oClientInfo, string sEntity, int lOrderID) {
			string							sLanguage;
			string							sOrderNumber;

			// Only "SalesOrders" reads from the sales table; any other entity, including
			// reminders, reads language and order number from tdPurchaseOrders.
			if(sEntity == "SalesOrders") {
				sLanguage							= DataMethods.gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				sOrderNumber						= DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			else {
				sLanguage							= DataMethods.gsGetDBValue(oClientInfo, "Language", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				sOrderNumber						= DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			}

			// Hands over to the five-argument overload with the real order ID, so the template
			// lookup can depend on this specific order.
			return goMailTemplateData(oClientInfo, sEntity, sLanguage, sOrderNumber, lOrderID);
		}

		/// <summary>
		///     Vorbelegung für das Senden von Belegen per Mail
		/// </summary>
		/// <param name="oClientInfo">Client-Objekt</param>
		/// <param name="sEntity">Entity</param>
		/// <param name="sLanguage">Sprache</param>
		/// <param name="sOrderNumber">Belegnummer</param>
		public static DynamicObject goMailTemplateData(ClientInfo oClientInfo, string sEntity, string sLanguage, string sOrderNumber) {
			// Passes order ID 0, so glGetOrderMailTemplateID gets no specific order to resolve the
			// template from.
			return goMailTemplateData(oClientInfo, sEntity, sLanguage, sOrderNumber, 0);
		}

		/// <summary>
		///     Vorbelegung für das Senden von Belegen per Mail
		/// </summary>
		/// <param name="oClientInfo">Client-Objekt</param>
		/// <param name="sEntity">Entity</param>
		/// <param name="sLanguage">Sprache</param>
		/// <param name="sOrderNumber">Belegnummer</param>
		public static DynamicObject goMailTemplateData(ClientInfo oClientInfo, string sEntity, string sLanguage, string sOrderNumber, int lOrderID) {
			// When no template applies, the fallback path builds the whole result from the default
			// sender and translated texts.
			string							sFromAddress;
			int								lTemplateID;
			DynamicObject					oResult									= new DynamicObject();

			// An empty language falls back to the session's current language, so the translations
			// below always have a target language.
			if(sLanguage.bIsNullOrEmpty()) sLanguage			= oClientInfo.oClientProperties.sCurrentLanguage;

			// The template lookup uses 1 for purchase orders and 0 for everything else. This
			// differs from the 1/2 order types used for printing in glSendOrderAsMailWithPdf.
			int lOrderType = sEntity == "PurchaseOrders" ? 1 : 0;
			lTemplateID = glGetOrderMailTemplateID(oClientInfo, lOrderType, lOrderID);
			// Template ID 0 means no template is configured for this order type or order, so
			// standard texts are used instead.
			if(lTemplateID == 0) {
				// Auslesen der Standard-Absenderadresse
				sFromAddress					= EMailAddress.GetDefaultAddress(oClientInfo);
				// Without a default sender address there is nothing to prefill, and callers get
				// null rather than a partial object.
				if(sFromAddress.bIsNullOrEmpty()) return null;

				string sText;

				if(sEntity == "SalesOrders") sText = Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Kunde, Ihnen wurde ein Beleg als E-Mail-Anhang gesendet.", sLanguage);
				else if(sEntity == "PurchaseOrders") sText = Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Lieferant, Ihnen wurde ein Beleg als E-Mail-Anhang gesendet.", sLanguage);
				else sText = Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Damen und Herren, Ihnen wurde eine E-Mail mit Anhang gesendet.", sLanguage);

				string sSubject;
				// With an order number the subject is the translated word plus the number, e.g.
				// "Beleg" and "A1001" give "Beleg A1001" before translation. An empty number gives
				// the generic plural subject.
				if(sOrderNumber.Length > 0) sSubject = Dictionary.gsTranslate(oClientInfo, "Beleg", sLanguage) + " " + sOrderNumber;
				else sSubject = Dictionary.gsTranslate(oClientInfo, "Ihre Belege", sLanguage);

				// These property names are what the callers read back. The contact fields are
				// returned as strings, not numbers.
				oResult.set_Prop("FromAddress", sFromAddress);
				oResult.set_Prop("MailTemplateSubject", sSubject);
				oResult.set_Prop("TemplateText", sText);
				oResult.set_Prop("CreateContact", "-1");
				oResult.set_Prop("ContactType", "0");
				oResult.set_Prop("ContactTopic", "0");
				oResult.set_Prop("ContactResult", "0");

				return oResult;
			}
			else return goMailTemplateData(oClientInfo, lTemplateID, sLanguage);
		}

		/// <summary>
		///     Vorbelegung für das Senden von Formularen per Mail
		/// </summary>
		/// <param name="oClientInfo">Client-Objekt</param>
		/// <param name="lTemplateID">Vorlagen-ID</param>
		/// <param name="sLanguage">Sprache</param>
		public static DynamicObject goMailTemplateData(ClientInfo oClientInfo, int lTemplateID, string sLanguage)  {
			// Forwards with false as the fourth argument; that overload does the actual template
			// reading.
			return goMailTemplateData(oClientInfo, lTemplateID, sLanguage, false);
		}

	#endregion // goMailTemplateData

		/// <summary>
		/// Sends one mail for all orders in oParams.sOrderIDs. Each order gets its own PDF (and
		/// optionally XML) attachment, and the call returns the mail ID that gbSaveMail leaves in
		/// the save parameters. Address, contact, language, subject and body start from oParams and
		/// may be overwritten per order, so after the loop they hold the values set by the last
		/// order that changed them.
		/// </summary>
		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo, SendOrderAsMailWithPdfParams oParams) {
			#region Variablendeklaration

			int lAddressID = oParams.lAddressID;
			int lContactID = oParams.lContactID;
			int lCustomerID = oParams.lCustomerID;
			int lTemplateID = oParams.lTemplateID;

			string sFrom = oParams.sFrom;
			string sInfoBody = oParams.sInfoBody;
			string sLanguage = oParams.sLanguage;
			string sMailBCC = oParams.sMailBCC;
			string sMailCC = oParams.sMailCC;
			string sOrderNumber = oParams.sOrderNumber;
			string sSubject = oParams.sSubject;
			string sTo = oParams.sTo;

			// Receives the HTML of a classic form. It is released right after use so the large
			// string is not held through the PDF step.
			FastString						oString				= new FastString();
			string							sHTML				= "";
			int								lPos				= 0;
			int								lMailID				= 0;
			int								lFolderID			= 0;
			string							sToComplete			= "";
			string							sDocIDs				= "";
			string							sCCComplete			= "";
			string							sBCCComplete		= "";

			// Druckmodus auf PDF setzen
			oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1);

			// Stays 0 for every entity except sales orders, which disables the e-invoice branch
			// for purchase orders and reminders.
			int lUseXInvoice = 0;
			int lCustomerIDOrder = 0;

			if(oParams.sEntity == "SalesOrders") {
				// Only the first order decides the customer and whether e-invoicing is used. For
				// "10$11" the customer of order 10 applies to order 11 as well.
				int lFirstOrderID = oParams.sOrderIDs.Split('$')[0].glCInt();
				lCustomerIDOrder = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lFirstOrderID.ToString(), 0);
				lUseXInvoice = DataMethods.glGetDBValue(oClientInfo, "UseXInvoice", "tdCustomers", "CustomerID=" + lCustomerIDOrder.ToString(), 0);
			}

			// Orders are separated by '$' and their form lists match by position. sFormIDs2
			// "3;SR7$3" gives order 10 form 3 plus smart report 7, and order 11 form 3.
			string[] sArOrderID = oParams.sOrderIDs.Split('$');
			string[] sArFormID = oParams.sFormIDs2.Split('$');

			int lProjectID = 0;
			int lidx;
			// Highest valid index. An empty sOrderIDs still gives one element, so the loop runs
			// once with order ID from an empty string.
			int lTo = sArOrderID.Length - 1;
			string sPrevDocDesc = "";
			int lDocDescCount = 0;
			SaveMailParams oSaveParams;
			DynamicObject oEventData;
			#endregion Variablendeklaration
			#region Mit Mailprogramm senden, Mailfelder abfragen

			// Für jeden Beleg
			for(lidx = 0 ; lidx <= lTo ; lidx++) {
				// Angeforderter Beleg per Index ermitteln
				int lOrderID = sArOrderID[lidx].glCInt();
				// Per-order copy, so switching e-invoicing off for one order type below does not
				// affect the next order.
				int lUseXInvoiceOrder = lUseXInvoice;
				int lOrderType = 0;

				// The print functions receive 1 for sales and 2 for purchase orders; other
				// entities keep 0. lProjectID is overwritten per order, so the saved mail gets the
				// project of the last sales or purchase order.
				switch (oParams.sEntity) {
					case "SalesOrders":
						lProjectID						= DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), 0);
						lOrderType						= 1;
						break;
					case "PurchaseOrders":
						lProjectID						= DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), 0);
						lOrderType						= 2;
						break;
				} // switch

				//-------------------------------------------------------------
				// Versand an eine fixe Mailadresse
				//-------------------------------------------------------------
				if(oParams.bFixMailReceiver) {
					// With a fixed receiver only the order number is refreshed per order; address,
					// contact, recipient and language stay as passed in.
					switch (oParams.sEntity) {
						case "SalesOrders":
							sOrderNumber			= DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
							break;
						case "PurchaseOrders":
							sOrderNumber			= DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
							break;
						default:
							sOrderNumber			= "";
							break;
					}
				}
				else if(oParams.sEntity == "SalesOrders") {
					// Auftrag
					sLanguage							= DataMethods.gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

					// Adress-ID, Kontakt-ID und E-Mail-Adresse des Empfängers ermitteln
					gbGetSalesOrderReceiverEMail(oClientInfo, lOrderID, ref lAddressID, ref lContactID, ref sTo);

					// The general property is only a default: the event below may change
					// MailToRepresentative in repObj, and that value wins.
					int mailToRepresentative;
					mailToRepresentative = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOrderMailToRepresentative");

					DynamicObject repObj = new DynamicObject();
					repObj.set_Prop("MailToRepresentative", mailToRepresentative);
					repObj.set_Prop("OrderID", lOrderID);

					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MailToolsSendOrderAsMailWithPDF", "SalesOrderMailToRepresentative", "", repObj);

					mailToRepresentative = repObj.get_lProp("MailToRepresentative", 0);
					
					// A value of 1 puts the representative into CC, and any other nonzero value
					// into BCC. The entry uses the same "address$,$AddressID$,$ContactID" form as
					// the To field, with ContactID 0. A later order replaces the entry set by an
					// earlier one.
					if(mailToRepresentative != 0) {
						int repID = DataMethods.glGetDBValuePQ(oClientInfo, "RepresentativeID", "tdSalesOrders", "OrderID = @OrderID",new QueryParams("OrderID", lOrderID), 0);
						int lngRepresentativeAddressID = 0;
						QueryParams qp = new QueryParams("RepID", repID);
						// Inactive representatives are skipped, leaving the address ID at 0 so no
						// CC/BCC entry is made.
						if(repID != 0  && !DataMethods.gbGetDBValuePQ(oClientInfo, "InActive", "tdRepresentatives", "RepresentativeID = @RepID", qp, false)) lngRepresentativeAddressID = DataMethods.glGetDBValuePQ(oClientInfo, "AddressID", "tdRepresentatives", "RepresentativeID = @RepID", qp, 0);

						if(lngRepresentativeAddressID > 0) {
							string sTempTo;
							sTempTo = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID = " + lngRepresentativeAddressID,"", PublicEnums.wfEnumDataSources.wfDataSourceData);
							if(sTempTo.bIsNotNullOrEmpty()) {
								if(mailToRepresentative == 1) sCCComplete = sTempTo + "$,$" + lngRepresentativeAddressID + "$,$" + 0.ToString();
								else sBCCComplete = sTempTo + "$,$" + lngRepresentativeAddressID + "$,$" + 0.ToString();
							}
						}
					}

					// XInvoice nur, wenn die Belegart sie vorsieht
					if(lUseXInvoice != 0) {
						// Even for an e-invoicing customer, the XML is only produced when the
						// sales order type has AddXInvoice set. Otherwise this order falls back to
						// PDF only.
						if(!DataMethods.gbGetDBValue(oClientInfo, "sot.AddXInvoice", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType ", "so.OrderID = " + lOrderID.ToString(), false)) {
							lUseXInvoiceOrder = 0;
						}
					}
				}
				else if(oParams.sEntity == "PurchaseOrders") {
					// Einkaufsauftrag
					if(sLanguage.bIsNullOrEmpty()) sLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

					// The address is only looked up when none is known yet. After the first order
					// sets it, later purchase orders keep that address and contact.
					if(lAddressID == 0) {
						lAddressID					= DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
						lContactID					= DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					}
				}
				else if(oParams.sEntity == "Reminder") {
					// Mahnungen
					if(lAddressID == 0) lAddressID		= DataMethods.glGetDBValue(oClientInfo, "c.AddressID", "tdReminderResults r INNER JOIN tdCustomers c ON r.CustomerID=c.CustomerID", "r.ReminderID=" + lOrderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				}
				else {
					// Other entities start with no address, contact or language, so later steps
					// treat the recipient as unknown.
					lAddressID = 0;
					lContactID = 0;
					sLanguage = "";
				}

				// The PDF part is skipped only when the per-order value is exactly 1 or no form
				// list exists at this index. Value 2, for example, produces both the PDF and the
				// XML below.
				if(lUseXInvoiceOrder != 1 && (lidx < sArFormID.Length)) {
					//Für jedes PDF
					#region Belege werden in PDF Dateien umgewandelt

					string[] sArOrder = sArFormID[lidx].Split(';');
					// The first rendered form becomes the document and each further form is
					// appended, so each order yields a single PDF file.
					object oPDF = null;
					//Pro PDF mehrere HTML-Seiten hinzufügen
					foreach(string sForm in sArOrder) {
						// A "SR" prefix marks a smart report; every other entry is treated as a
						// numeric form ID.
						if(sForm.Left(2) == "SR") {
							object oReport = LateCall.goNew(LateCall.sAspReports, LateCall.sAspReports + ".SmartReport");
							// Kennung des Smart-Reports wird aus der FormID (SR...) extrahiert
							int lReportID = sForm.Mid(3).glCInt();
							// If the report cannot be initialised, this form is left out silently
							// and the remaining forms are still processed.
							if((bool)LateCall.goCall(oReport, "bInitReport", oClientInfo, lReportID, false)) {
								// Beleg-ID als Parameter für alle Bereiche setzen
								LateCall.goStatic(LateCall.sAspReports, LateCall.sAspReports + ".SmartReportFunctions", "gbSetFixParamForAllSections", oClientInfo, oReport, "txtOrderID", lOrderID.ToString());
								NewLateBinding.LateSet(oReport, null, "sPrintLanguage", new object[] { LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".ToolFunctions", "gsGetLanguage", oClientInfo, lOrderType, lOrderID) }, null, null);

								object oTempPDF = LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".ToolFunctions", "goGetSmartReportPDF", oClientInfo, LateCall.goCall(oReport, "gsGetHTML"), lReportID, lOrderType, lOrderID);
								if(oPDF == null) oPDF = oTempPDF;
								else LateCall.goCall(oPDF, "Append", oTempPDF);
							}
						}
						else {
							// Beleg/Bericht HTML String für Mail erzeugen
							oString = (FastString)LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".DataFunctions", "gfsGetOrderHTML", oClientInfo, lOrderID, sForm.glCInt(), oParams.sEntity, false, 100);
							sHTML = oString.sString;
							oString = null;

							// Everything from the first "<OBJECT" onward is cut off. If the tag
							// starts at position 120, the first 119 characters are kept and a
							// closing body tag is appended so the HTML ends cleanly.
							lPos							= StringFunctions.InStr(1, sHTML, "<OBJECT", true);
							if(lPos != 0) {
								sHTML						= sHTML.Left(lPos - 1);
								sHTML						= sHTML + "</body id=OBJECT1>";
							}

							// pdf-Document erzeugen & anhängen
							try {	
								object oTempPdf = null;
								oTempPdf = LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".ToolFunctions", "goCreatePDFDocument", oClientInfo, sForm.glCInt(), sHTML, 0, 0, false, lOrderType, lOrderID);
								if(oPDF == null) oPDF = oTempPdf;
								else LateCall.goCall(oPDF, "Append", oTempPdf);
							}
							catch(Exception) {}

						}
						#endregion // Belege werden in PDF Dateien umgewandelt
					}
					#region Mail-Pfad festlegen, ggf. Pfad ohne Webpage-Root setzen wenn nicht existent
					string sMailPath = "";
					// MapPath needs a running web request. Without one, the catch falls back to
					// the document path plus the database name.
					try {
						sMailPath = HttpContext.Current.Server.MapPath(oClientInfo.sWebPageRoot + "/CustomUpload/" + oClientInfo.oClientProperties.get_sCurrentDatabase(true));
					}
					catch {
						sMailPath = oClientInfo.sDocPath + "\\" + oClientInfo.oClientProperties.get_sCurrentDatabase(true);
					}
					// Order numbers are made usable as file names first. Spaces are also removed
					// when the path is built, so "A 1001" ends up as "A1001.pdf".
					if (sOrderNumber.bIsNotNullOrEmpty()) {
						sOrderNumber					= (string)LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".ToolFunctions", "gsReplaceDocFileNameChars", oClientInfo, sOrderNumber);
					}

					if(sOrderNumber.bIsNotNullOrEmpty()) sMailPath = sMailPath + "\\" + sOrderNumber.Replace(" ", "") + ".pdf";
					else if(oParams.sEntity == "Reminder") {
						// Reminders take their file name from the reminder text title for the
						// reminder's level and language, and they also overwrite address and
						// language here.
						int lReminderCustomerID			= DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdReminderResults", "ReminderID=" + lOrderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

						lAddressID						= DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lReminderCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

						int lLevelID					= DataMethods.glGetDBValue(oClientInfo, "LevelID", "tdReminderResults", "ReminderID=" + lOrderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

						sLanguage						= DataMethods.gsGetDBValue(oClientInfo, "Language", "tdReminderResults", "ReminderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

						sOrderNumber					= DataMethods.gsGetDBValue(oClientInfo, "Title", "tdReminderTexts", "LevelID=" + lLevelID.ToString() + " AND Language=" + DataTools.gsStr2Sql(sLanguage), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

						// Backslash, dot and slash are stripped so the title cannot add folders or
						// extensions; an empty result becomes "Reminder".
						sOrderNumber					= sOrderNumber.Replace("\\", "");
						sOrderNumber					= sOrderNumber.Replace(".", "");
						sOrderNumber					= sOrderNumber.Replace("/", "");

						if(sOrderNumber.bIsNullOrEmpty()) sOrderNumber = "Reminder";

						sMailPath						= sMailPath + "\\" + sOrderNumber + ".pdf";
					}
					else {
						// Without any number the file is called Order.pdf. Because sOrderNumber
						// keeps this value, later orders reuse it unless they set their own
						// number.
						sOrderNumber					= "Order";
						sMailPath						= sMailPath + "\\Order.pdf";
					}
					#endregion
					#region PDF speichern
					DynamicObject oPDFData					= new DynamicObject();

					oPDFData.set_Prop("PDF", oPDF);

					// Handlers receive the PDF object before it is written, so they can still
					// change its content.
					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MailAsPdf", "OnPDFCreated", "", oPDFData);

					// The file on disk is only an intermediate copy; it is stored as a document
					// below and then deleted.
					LateCall.goCall(oPDF, "bSaveToFile", sMailPath);
					LateCall.goCall(oPDF, "bClear");
					oPDF = null;
					#endregion

					int lDocID = 0;

					string sFileDesc = "";
					// The stored document name comes from the print tools first, with the cleaned
					// order number as fallback.
					sFileDesc = (string)LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".ToolFunctions", "gsGetOrderDocumentDesc", oClientInfo, oParams.sEntity, lOrderID, sFileDesc);

					if(sFileDesc.bIsNullOrEmpty()) sFileDesc = sOrderNumber.Replace(" ", "") + ".pdf";
					// The extension check ignores case: "Invoice" becomes "Invoice.pdf", while
					// "Invoice.PDF" stays unchanged.
					if(StringFunctions.Right(sFileDesc.LCase(), 4) != ".pdf") sFileDesc += ".pdf";

					// Only consecutive equal names are numbered. Three orders named "Invoice.pdf"
					// give "Invoice.pdf", "Invoice_1.pdf" and "Invoice_2.pdf"; "A", "B", "A" keep
					// their names because the counter resets.
					if(sPrevDocDesc == sFileDesc) {
						lDocDescCount++;
						sFileDesc = sFileDesc.Left(sFileDesc.Len() - 4) + "_" + lDocDescCount.ToString() + ".pdf";
					}
					else {
						sPrevDocDesc = sFileDesc;
						lDocDescCount = 0;
					}

					oPDFData = new DynamicObject();
					oPDFData.set_Prop("Entity", oParams.sEntity);
					oPDFData.set_Prop("OrderID", lOrderID);
					oPDFData.set_Prop("DocID", lDocID);
					oPDFData.set_Prop("FileName", sFileDesc);

					// Handlers may rename the attachment or supply an existing document ID. A
					// nonzero ID means the generated file is not stored as a new document.
					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "FormVariantsProcess", "MailAsPdf", "", oPDFData);

					if(oPDFData.get_sProp("FileName", "") != sFileDesc) sFileDesc = oPDFData.get_sProp("FileName", "");
					if(oPDFData.get_lProp("DocID", 0) != lDocID) lDocID = oPDFData.get_lProp("DocID", 0);

					// The default body is chosen only once. Since sInfoBody is not reset, later
					// orders keep the text from the first order.
					if (sInfoBody.bIsNullOrEmpty()) {
						if(oParams.sEntity == "SalesOrders") sInfoBody = Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Kunde, Ihnen wurde ein Beleg als Anhang gesendet." + "Öffnen Sie den Anhang mit einem PDF fähigen Programm.");
						else if(oParams.sEntity == "PurchaseOrders") sInfoBody = Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Lieferant, Ihnen wurde ein Beleg als Anhang gesendet." + "Öffnen Sie den Anhang mit einem PDF fähigen Programm.");
						else sInfoBody = Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Damen und Herren, Ihnen wurde eine E-Mail mit Anhang gesendet." + "Öffnen Sie den Anhang mit einem PDF fähigen Programm.");
					}

					if(lDocID == 0) {
						// Permission group and document group are applied only to documents
						// created here, not to IDs supplied by the event.
						lDocID = DocumentTools.glFile2PrivateDocument(oClientInfo, sFileDesc, sMailPath, sFileDesc, "application/pdf", 0, 0, true);

						//Es wird die DocumentPermission gesetzt, sofern ein Parameter 
						//in den Properties eingestellt worden ist.
						string sPermissionGroup = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderMailDocumentPermissionGroup");
						if (!string.IsNullOrEmpty(sPermissionGroup)) {
							DocPermissions.gbAddDocPermissionGroup(oClientInfo, lDocID, Permissions.wfEnumPermissions.wfPermissionReadOnly, sPermissionGroup);
						}

						string sDocumentGroup = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderMailDocumentGroup");
						if (!string.IsNullOrEmpty(sDocumentGroup)) {
							QueryParams qp = new QueryParams("Group", sDocumentGroup);
							qp.AddParamInt("DocumentID", lDocID);
							DataMethods2.glDBUpdatePQ(oClientInfo, "tdDocuments", "DocumentGroup=@Group", "DocumentID=@DocumentID", qp);
						}
					}
					//Liste der DocIDs erzeugen
					if(sDocIDs.Length > 0) sDocIDs += ",";
					sDocIDs = sDocIDs + DataTypeFunctions.gsCStr(lDocID);

					//Vorbelegte Attachments bearbeiten
					if(oParams.bAddOrderDocuments) {
						// Für die mit diesem Beleg verknüpften Objekte werden die "vorbelegten Attachments"
						// eingefügt.
						string sPrepAttachmentIDs = gsGetOrderDocumentIDs(oClientInfo, oParams.sEntity, lOrderID);
						if(!String.IsNullOrEmpty(sPrepAttachmentIDs)) {
							if(sDocIDs.Length > 0) sDocIDs = sDocIDs + ",";
							sDocIDs = sDocIDs + sPrepAttachmentIDs;
						}
					}

					// The temporary file is removed in every case; a failed delete is ignored.
					try {FileSystem.DeleteFile(sMailPath, true);}
					catch(Exception) {}
				}

				#region ZUGFeRD-Datei generieren
				// XInvoice zusammen bauen
				if(lUseXInvoiceOrder != 0 && lOrderID != 0) {
					int lLevelcode = 5;
					// The customer setting takes precedence; 0 falls back to the general property,
					// and only -1 asks for attachments inside the XML.
					int lAddAttachments = DataMethods.glGetDBValue(oClientInfo, "XInvoiceAddAttachments", "tdCustomers", "CustomerID=" + lCustomerIDOrder.ToString(), 0);
					if(lAddAttachments == 0) lAddAttachments = GeneralProperties.glGetGeneralProperty(oClientInfo, "XInvoice_AddAttachments");

					String sZUGFeRDPDFContent = (string)LateCall.goStatic(LateCall.sOrderTools, LateCall.sOrderTools + ".ZUGFeRDExport", "gsGetZUGFeRDContent", oClientInfo, lOrderID, LateCall.goEnum(LateCall.sOrderTools, LateCall.sOrderTools + ".ZUGFeRDEnums+wfOrderType", "Sales"), lLevelcode, lAddAttachments == -1);

					if(sZUGFeRDPDFContent.bIsNotNullOrEmpty()) {
						// gefunden -> Einfügen in die Mail ...
						String sFileName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "XInvoiceFileName");
						if(String.IsNullOrEmpty(sFileName)) {
							// "$1" stands for the cleaned order number, so order A1001 gives
							// "XRechnung_A1001.xml" with the default pattern.
							sFileName = "XRechnung_$1.xml";
						}
						if(sFileName.Contains("$1")) {
							String sDocOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), "");
							sFileName = sFileName.Replace("$1", (string)LateCall.goStatic(LateCall.sPrint, LateCall.sPrint + ".ToolFunctions", "gsReplaceDocFileNameChars", oClientInfo, sDocOrderNumber));
						}
						if(!sFileName.EndsWith(".xml")) {
							sFileName = sFileName + ".xml";
						}

						// The XML text is stored as UTF-8 bytes in a private document; an ID of 0
						// or less leaves it out of the mail.
						int lDocIDZ = Sys.Document.DocumentTools.glBin2PrivateDocument(oClientInfo, sFileName, System.Text.Encoding.UTF8.GetBytes(sZUGFeRDPDFContent), sFileName, "text/xml", 0, 0, true);
						if(lDocIDZ > 0) {
							//Liste der DocIDs erzeugen
							if(sDocIDs.bIsNotNullOrEmpty()) sDocIDs += ",";
							sDocIDs = sDocIDs + DataTypeFunctions.gsCStr(lDocIDZ);
						}
					}
				}
				#endregion

				int lMailForPurchaseOrder = 0;
				if(oParams.sEntity == "PurchaseOrders") lMailForPurchaseOrder = 1;
				// Subject and body are passed by reference, so replacements made for one order
				// carry into the next order and into the final mail.
				gbReplaceOrderMailPlaceholders(oClientInfo, ref sSubject, ref sInfoBody, lOrderID, lMailForPurchaseOrder);
			} // for

			// Serienmail erzeugen
			sToComplete = sTo;
			// Serial-mail placeholders are resolved only for a known address. Element 4 of the
			// argument array returns the completed recipient.
			if(lAddressID > 0) {
				object[] aPreview = { oClientInfo, "", sInfoBody, lAddressID, sToComplete, lContactID, false, lCustomerID };
				sInfoBody = (string)LateCall.goStaticRef(LateCall.sCRMMarketingAssembly, LateCall.sCRMMarketing + ".Activities", "gsGetNewSerialEMailPreview", new bool[8], aPreview); sToComplete = (string)aPreview[4];
				sSubject = (string)LateCall.goStatic(LateCall.sCRMMarketingAssembly, LateCall.sCRMMarketing + ".Activities", "gsSetPlaceholders", oClientInfo, lAddressID, lContactID, lCustomerID, sSubject, false);
			}

			// An empty sender falls back to the default address, just as goMailTemplateData does.
			if(sFrom.bIsNullOrEmpty()) sFrom = EMailAddress.GetDefaultAddress( oClientInfo );
				
			// Dokumente der Mailvorlage nur bei Belegen anhängen
			if(oParams.sEntity == "SalesOrders" || oParams.sEntity == "PurchaseOrders") {
				// Welche Mailvorlage ist zuständig
				int lOrderType = 0;
				if(oParams.sEntity == "PurchaseOrders") lOrderType = 1;
				// This uses the template order type (0 sales, 1 purchase) and the first order when
				// oParams gives no template.
				if(lTemplateID == 0) lTemplateID = glGetOrderMailTemplateID(oClientInfo, lOrderType, sArOrderID[0].glCInt());

				// Wenn Mailvorlage von Beleg abhängt, dann hier Dokumente anfügen, welche bei z.B.
				// Deutsch/Englisch ausgewählt worden sind.
				if(lTemplateID != 0) {
					// Documents attached to the template are added when their ShowLanguage matches
					// the last determined sLanguage or is empty.
					Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo,
						"tdDocumentReferences.DocumentID,ShowLanguage",
						"tdDocumentReferences inner join tdDocuments on tdDocumentReferences.DocumentID = tdDocuments.DocumentID",
						"TypeID=24 and ReferenceID=" + lTemplateID.ToString(), "");

					while(!rs.EOF) {
						if(sLanguage == rs["ShowLanguage"].sValue || rs["ShowLanguage"].sValue.bIsNullOrEmpty()) {
							//Liste der DocIDs erzeugen
							if(sDocIDs.bIsNotNullOrEmpty()) sDocIDs += ",";
							sDocIDs = sDocIDs + rs["DocumentID"].sValue;
						}

						rs.MoveNext();
					}
				}
			}

			// CC and BCC entries typed in by the user come first, then the representative entry,
			// joined with a semicolon. If either part is empty the other stands alone.
			if(sMailCC.bIsNotNullOrEmpty() && sCCComplete.bIsNotNullOrEmpty()) sMailCC = sMailCC + ";";
			sCCComplete = sMailCC + sCCComplete;

			if(sMailBCC.bIsNotNullOrEmpty() && sBCCComplete.bIsNotNullOrEmpty()) sMailBCC = sMailBCC + ";";
			sBCCComplete = sMailBCC + sBCCComplete;

			// A contact record needs a subject, so a translated default is used when the subject
			// is still empty.
			if(oParams.bMakeContact && sSubject.bIsNullOrEmpty()) sSubject = Dictionary.gsTranslate(oClientInfo, "Beleg gesendet");

				oSaveParams = new SaveMailParams();

				oSaveParams.lMailID			= lMailID;
				oSaveParams.lFolderID		= lFolderID;
				oSaveParams.sFrom			= sFrom;
				// The recipient is encoded as "address$,$AddressID$,$ContactID" using the values
				// left after the loop.
				oSaveParams.sTo				= sTo + "$,$" + lAddressID.ToString() + "$,$" + lContactID.ToString();
				oSaveParams.sCC				= sCCComplete;
				oSaveParams.sBCC			= sBCCComplete;
				oSaveParams.sSubject		= sSubject;
				// The euro sign is written as an HTML entity before the content is saved.
				oSaveParams.sContent		= sInfoBody.Replace("€", "&euro;");
				oSaveParams.lContentType	= 0;
				oSaveParams.bSend			= true;
				oSaveParams.sDocIDs			= sDocIDs;
				oSaveParams.lProjectID		= lProjectID;
				oSaveParams.oDynParams		= oParams.oDynParams;

				// Contact fields are filled only when a contact is requested; the description
				// falls back to the subject.
				if(oParams.bMakeContact) {
					if(String.IsNullOrEmpty(oParams.sContactDesc)) {
						oSaveParams.sContactDesc	= sSubject;
					}
					else {
						oSaveParams.sContactDesc	= oParams.sContactDesc;
					}
					oSaveParams.sContactType	= DataTypeFunctions.gsCStr(oParams.lContactTypeID);
					oSaveParams.sContactTopic	= DataTypeFunctions.gsCStr(oParams.lContactTopic);
					oSaveParams.sContactResult	= DataTypeFunctions.gsCStr(oParams.lContactResult);
				}

				oEventData = new DynamicObject();
				oEventData.set_Prop("SaveParams", oSaveParams);
				oEventData.set_Prop("SendOrderParams", oParams);
				oEventData.set_Prop("AddressID", lAddressID);
				oEventData.set_Prop("ContactID", lContactID);

				// Handlers get the finished save parameters plus the original request and can
				// change them before the mail is saved and sent.
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BaseMailTools", "SendOrderAsMailWithPDF", "", oEventData);

				gbSaveMail(oClientInfo, oSaveParams);

				// gbSaveMail updates lMailID in the parameter object; that value is the method's
				// result.
				lMailID = oSaveParams.lMailID;

			return lMailID;
		}
	}
	#endregion
}
